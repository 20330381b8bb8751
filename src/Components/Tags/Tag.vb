Namespace Components.Tags

    ''' <summary>
    ''' A named value of a tag group: read from its source (a PLC, device, or the engine itself)
    ''' or set by the engine. Its full name is "TAGGROUP::group::TAG::name". Setting Value converts
    ''' the value to the tag's type (an impossible conversion throws InvalidCastException) and
    ''' raises the shared ValueChanged event when the value changes.
    ''' </summary>
    <Serializable>
    Public Class Tag

        ''' <summary>
        ''' The tag's type; the numbers are the TagType values of Tag.xml.
        ''' </summary>
        Public Enum Tag_Type
            ''' <summary>Any value, kept as it is given.</summary>
            Raw = 0
            Bool = 1
            ''' <summary>16-bit integer.</summary>
            Int = 2
            ''' <summary>Single-precision floating point.</summary>
            Real = 3
            STR = 4
            ''' <summary>32-bit integer.</summary>
            DInt = 5
            ''' <summary>8-bit integer.</summary>
            SInt = 6
            ''' <summary>64-bit integer.</summary>
            LInt = 7
            ''' <summary>One bit (BitPosition) of the integer tag named by Source.</summary>
            BitPos = 8
            ''' <summary>A value taken from what Source names (a scan item, ...).</summary>
            Special = 9
            ''' <summary>Text looked up from the value of what Source names.</summary>
            Lookup = 10
        End Enum

        ''' <summary>
        ''' Raised by any tag whose value changed: sender is the tag, the arguments a TagEventArgs.
        ''' </summary>
        Public Shared Event ValueChanged As EventHandler

        Private _value As Object

        Public Property Name As String
        Public Property GroupName As String
        Public Property Source As String
        Public Property Type As Tag_Type
        Public Property BitPosition As Integer
        Public Property [Alias] As String

        Public Sub New(name As String, groupName As String, source As String, Optional type As Tag_Type = Tag_Type.Raw,
                       Optional bitPosition As Integer = 0, Optional [alias] As String = "", Optional initialValue As Object = Nothing)
            Me.Name = name
            Me.GroupName = groupName
            Me.Source = source
            Me.Type = type
            Me.BitPosition = bitPosition
            Me.Alias = If([alias], "")
            If initialValue Is Nothing OrElse TypeOf initialValue Is DBNull Then
                _value = GetDefaultValue(type)
            Else
                _value = ConvertToType(initialValue, type)
            End If
        End Sub

        ''' <summary>
        ''' A tag from a TAG row of Tag.xml (Name, GroupName, Source, TagType, BitPos, and the
        ''' optional Alias and InitialValue).
        ''' </summary>
        Public Sub New(row As DataRow)
            Me.New(row("Name").ToString, row("GroupName").ToString, row("Source").ToString, CType(CInt(row("TagType")), Tag_Type),
                   CInt(row("BitPos")), OptionalText(row, "Alias"), If(OptionalText(row, "InitialValue") = "", Nothing, OptionalText(row, "InitialValue")))
        End Sub

        Private Shared Function OptionalText(row As DataRow, column As String) As String
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ""
            Return row(column).ToString
        End Function

        Public ReadOnly Property FullName As String
            Get
                Return "TAGGROUP::" & GroupName & "::TAG::" & Name
            End Get
        End Property

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(newValue As Object)
                Dim converted As Object = ConvertToType(newValue, Type)
                Dim changed As Boolean = Not Object.Equals(_value, converted)
                _value = converted
                If changed Then RaiseEvent ValueChanged(Me, New TagEventArgs(Me))
            End Set
        End Property

        ''' <summary>
        ''' The value converted to the .NET type of the tag type; Nothing stays Nothing, and Raw,
        ''' BitPos, Special and Lookup tags keep what they are given.
        ''' </summary>
        Public Shared Function ConvertToType(value As Object, type As Tag_Type) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            Select Case type
                Case Tag_Type.Bool : Return CBool(value)
                Case Tag_Type.SInt : Return CByte(value)
                Case Tag_Type.Int : Return CShort(value)
                Case Tag_Type.DInt : Return CInt(value)
                Case Tag_Type.LInt : Return CLng(value)
                Case Tag_Type.Real : Return CSng(value)
                Case Tag_Type.STR : Return CStr(value)
                Case Else : Return value
            End Select
        End Function

        ''' <summary>
        ''' The .NET type a tag of this type holds (Object for the types that hold any value).
        ''' </summary>
        Public Shared Function GetSystemTypeFromTagType(type As Tag_Type) As System.Type
            Select Case type
                Case Tag_Type.Bool : Return GetType(Boolean)
                Case Tag_Type.SInt : Return GetType(Byte)
                Case Tag_Type.Int : Return GetType(Short)
                Case Tag_Type.DInt : Return GetType(Integer)
                Case Tag_Type.LInt : Return GetType(Long)
                Case Tag_Type.Real : Return GetType(Single)
                Case Tag_Type.STR : Return GetType(String)
                Case Else : Return GetType(Object)
            End Select
        End Function

        ''' <summary>
        ''' The value of a fresh tag of this type: False, zero or "" (Nothing for the types that
        ''' hold any value).
        ''' </summary>
        Public Shared Function GetDefaultValue(type As Tag_Type) As Object
            Select Case type
                Case Tag_Type.STR : Return ""
                Case Tag_Type.Bool, Tag_Type.SInt, Tag_Type.Int, Tag_Type.DInt, Tag_Type.LInt, Tag_Type.Real
                    Return Activator.CreateInstance(GetSystemTypeFromTagType(type))
                Case Else : Return Nothing
            End Select
        End Function

        Public Overrides Function ToString() As String
            Return FullName
        End Function

    End Class

    ''' <summary>
    ''' Arguments of Tag.ValueChanged: the tag whose value changed.
    ''' </summary>
    Public Class TagEventArgs
        Inherits EventArgs

        Public ReadOnly Property Tag As Tag

        Public Sub New(tag As Tag)
            Me.Tag = tag
        End Sub

    End Class

End Namespace
