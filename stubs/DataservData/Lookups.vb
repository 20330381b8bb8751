' Stand-in for the maker's DataservData library (not available): ID lookups.
' A LookupList is a LOOKUPLIST entry of IDLookups.xml: the sources it serves (SOURCE path such as
' TABLE::Results::FIELD::Code, TAGGROUP::Line::TAG::Mode or ENV::Name, with two legacy parameters),
' the state shown for an unknown value (UNKNOWNSTATE) and one state per numeric value (ITEM).
Namespace Global.DataservData

    ''' <summary>The text and colours shown for one value.</summary>
    <Serializable>
    Public Class LookupState
        ''' <summary>0 shows the display text, 1 the Spanish text (when the state has one).</summary>
        Public Shared Property LanguageIndex As Integer = 0

        Public Property Value As Decimal
        Public Property Display As String = ""
        Public Property Spanish As String = ""
        Public Property ForegroundColor As Drawing.Color = Drawing.Color.Black
        Public Property BackgroundColor As Drawing.Color = Drawing.Color.White

        ''' <summary>Builds the state from an ITEM or UNKNOWNSTATE row (display, spanish, forecolor,
        ''' backcolor as ARGB integers, and value for items).</summary>
        Public Sub New(dr As DataRow)
            Dim v As Decimal
            If Decimal.TryParse(Table.Text(dr, "value"), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then Value = v
            Display = Table.Text(dr, "display")
            Spanish = Table.Text(dr, "spanish")
            Dim argb As Integer
            If Integer.TryParse(Table.Text(dr, "forecolor"), argb) Then ForegroundColor = Drawing.Color.FromArgb(argb)
            If Integer.TryParse(Table.Text(dr, "backcolor"), argb) Then BackgroundColor = Drawing.Color.FromArgb(argb)
        End Sub

        ''' <summary>The text in the current language.</summary>
        Public ReadOnly Property BaseText As String
            Get
                If LanguageIndex = 1 AndAlso Spanish <> "" Then Return Spanish
                Return Display
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return BaseText
        End Function
    End Class

    ''' <summary>A path a lookup list serves, with its two legacy parameters. Tag is the tag the
    ''' path resolved to when the lookups were loaded.</summary>
    <Serializable>
    Public Class LookupSource
        Public Property Source As String = ""
        Public Property Paramemter1 As String = ""
        Public Property Paramemter2 As String = ""
        <NonSerialized> Private _Tag As Object

        Public Property Tag As Object
            Get
                Return _Tag
            End Get
            Set(value As Object)
                _Tag = value
            End Set
        End Property

        Public Sub New(dr As DataRow)
            Source = Table.Text(dr, "path")
            Paramemter1 = Table.Text(dr, "parameter1")
            Paramemter2 = Table.Text(dr, "parameter2")
        End Sub

        ''' <summary>True when this source is the given path or tag.</summary>
        Friend Function Serves(oSource As Object) As Boolean
            If oSource Is Nothing Then Return False
            If TypeOf oSource Is String Then Return String.Equals(Source, CStr(oSource), StringComparison.OrdinalIgnoreCase)
            If _Tag IsNot Nothing AndAlso ReferenceEquals(_Tag, oSource) Then Return True
            Try
                Return String.Equals(Source, CStr(oSource.FullName), StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    <Serializable>
    Public Class LookupList
        Public Property Description As String = ""
        Public Property LookupSources As New List(Of LookupSource)
        Public Property UnknownState As LookupState
        Public Property States As New List(Of LookupState)

        ''' <summary>Builds the list from a LOOKUPLIST row; its UNKNOWNSTATE, SOURCE and ITEM rows are
        ''' the rows of those tables with the same LOOKUPLIST_Id.</summary>
        Public Sub New(drList As DataRow)
            Description = Table.Text(drList, "description")
            Dim ds As DataSet = drList.Table.DataSet
            Dim filter As String = "LOOKUPLIST_Id=" & CStr(drList("LOOKUPLIST_Id"))
            If ds.Tables.Contains("UNKNOWNSTATE") Then
                For Each dr As DataRow In ds.Tables("UNKNOWNSTATE").Select(filter)
                    UnknownState = New LookupState(dr)
                Next
            End If
            If ds.Tables.Contains("SOURCE") Then
                For Each dr As DataRow In ds.Tables("SOURCE").Select(filter)
                    LookupSources.Add(New LookupSource(dr))
                Next
            End If
            If ds.Tables.Contains("ITEM") Then
                For Each dr As DataRow In ds.Tables("ITEM").Select(filter)
                    States.Add(New LookupState(dr))
                Next
            End If
        End Sub

        ''' <summary>True when one of the list's sources is this path, e.g. TABLE::Results::FIELD::Code.</summary>
        Public Function ServicesField(sField As String) As Boolean
            Return LookupSources.Any(Function(s) s.Serves(sField))
        End Function

        Friend Function Serves(oSource As Object) As Boolean
            Return LookupSources.Any(Function(s) s.Serves(oSource))
        End Function

        ''' <summary>The state of a value: the item with that value, otherwise the unknown state.</summary>
        Public Function CurrentState(oValue As Object) As LookupState
            Dim d As Decimal
            If oValue IsNot Nothing AndAlso Not IsDBNull(oValue) Then
                Try
                    d = Convert.ToDecimal(oValue, Globalization.CultureInfo.InvariantCulture)
                    For Each s As LookupState In States
                        If s.Value = d Then Return s
                    Next
                Catch ex As Exception
                    ' A value that is not a number has no item.
                End Try
            End If
            Return UnknownState
        End Function

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    <Serializable>
    Public Class LookupListCollection
        Inherits List(Of LookupList)

        ''' <summary>The list that serves a path (e.g. TABLE::Results::FIELD::Code), or Nothing.</summary>
        Public Function LookupListFor(sField As String) As LookupList
            Return Me.FirstOrDefault(Function(l) l.ServicesField(sField))
        End Function

        ''' <summary>The state for a tag's current value, from the list that serves the tag; Nothing
        ''' when no list serves it.</summary>
        Public Function LookupValue(oTag As Object) As LookupState
            If oTag Is Nothing Then Return Nothing
            Dim list As LookupList = Me.FirstOrDefault(Function(l) l.Serves(oTag))
            If list Is Nothing Then Return Nothing
            Return list.CurrentState(oTag.Value)
        End Function

        ''' <summary>The state for a value of the list that serves a path; Nothing when no list
        ''' serves the path.</summary>
        Public Function LookupValue(sSource As String, oValue As Object) As LookupState
            Dim list As LookupList = LookupListFor(sSource)
            If list Is Nothing Then Return Nothing
            Return list.CurrentState(oValue)
        End Function

        ''' <summary>The source entry for a tag or a path, or Nothing.</summary>
        Public Function LookupSource(oSource As Object) As Global.DataservData.LookupSource
            For Each l As LookupList In Me
                For Each s As Global.DataservData.LookupSource In l.LookupSources
                    If s.Serves(oSource) Then Return s
                Next
            Next
            Return Nothing
        End Function
    End Class

End Namespace
