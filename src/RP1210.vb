''' <summary>
''' Builds in-memory message definitions from DataRows: an RP1210_Message per message row holds
''' RP1210_Data field definitions and RP1210_Filter entries, and each filter holds its
''' RP1210_Filter_Value rows. Every constructor copies only the columns that exist and are not
''' DBNull, so a missing column leaves the field's initializer as its default. The message
''' constructor loads field definitions first and then filters, pairing value rows with their filter
''' through the RP1210_Filter_Id column. After construction, only OneShotLatch, the time set by
''' UpdateLastSendTime, and the Data and Filters lists, which are handed out directly, can change.
''' </summary>
Public Class RP1210_Message
    Private _Name As String
    Private _TriggerParseStatement As String
    Private _AckTag As String = String.Empty
    Private _ConditionParseStatement As String
    Private _Direction As Integer
    Private _PGN As Long
    Private _Priority As String = "0x06"
    Private _Source As String
    Private _Destination As String
    Private _DataDefs As New List(Of RP1210_Data)
    ''' <summary>
    ''' Stays 64 unless the DataLength column holds a value, and a column value outside the Int16
    ''' range throws when it is assigned.
    ''' </summary>
    Private _DataLength As Int16 = 64
    Private _Filters As New List(Of RP1210_Filter)
    Private _Channel As Integer = 0
    Private _Delay As Integer = 0
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, so LastSendTime reads as the earliest possible date
    ''' until UpdateLastSendTime runs.
    ''' </summary>
    Private _LastSendTime As Date = Nothing
    Private _OneShot As Integer = 0
    ''' <summary>
    ''' Runtime state that is never read from a row, and the only field with a public setter.
    ''' </summary>
    Private _OneShotLatch As Boolean = False
    Private _Multibyte As Boolean = False


    ''' <summary>
    ''' Each column is copied only when present and non-null, so a row without Priority keeps "0x06"
    ''' and one without Channel keeps 0. Values are converted implicitly from Object, so a column
    ''' whose content can't convert to the field's type throws during construction.
    ''' </summary>
    Public Sub New(dr As DataRow, data() As DataRow, filters() As DataRow, filtervalues() As DataRow)
        If dr.Table.Columns.Contains("Name") AndAlso Not IsDBNull(dr.Item("Name")) Then _Name = dr.Item("Name")
        If dr.Table.Columns.Contains("TriggerTag") AndAlso Not IsDBNull(dr.Item("TriggerTag")) Then _TriggerParseStatement = dr.Item("TriggerTag")
        If dr.Table.Columns.Contains("AckTag") AndAlso Not IsDBNull(dr.Item("AckTag")) Then _AckTag = dr.Item("AckTag")
        If dr.Table.Columns.Contains("Condition") AndAlso Not IsDBNull(dr.Item("Condition")) Then _ConditionParseStatement = dr.Item("Condition")
        If dr.Table.Columns.Contains("Direction") AndAlso Not IsDBNull(dr.Item("Direction")) Then _Direction = dr.Item("Direction")
        If dr.Table.Columns.Contains("Source") AndAlso Not IsDBNull(dr.Item("Source")) Then _Source = dr.Item("Source")
        If dr.Table.Columns.Contains("Destination") AndAlso Not IsDBNull(dr.Item("Destination")) Then _Destination = dr.Item("Destination")
        If dr.Table.Columns.Contains("PGN") AndAlso Not IsDBNull(dr.Item("PGN")) Then _PGN = dr.Item("PGN")
        If dr.Table.Columns.Contains("DataLength") AndAlso Not IsDBNull(dr.Item("DataLength")) Then _DataLength = dr.Item("DataLength")
        If dr.Table.Columns.Contains("Priority") AndAlso Not IsDBNull(dr.Item("Priority")) Then _Priority = dr.Item("Priority")
        If dr.Table.Columns.Contains("Channel") AndAlso Not IsDBNull(dr.Item("Channel")) Then _Channel = dr.Item("Channel")
        If dr.Table.Columns.Contains("Delay") AndAlso Not IsDBNull(dr.Item("Delay")) Then _Delay = dr.Item("Delay")
        If dr.Table.Columns.Contains("OneShot") AndAlso Not IsDBNull(dr.Item("OneShot")) Then _OneShot = dr.Item("OneShot")
        If dr.Table.Columns.Contains("Multibyte") AndAlso Not IsDBNull(dr.Item("Multibyte")) Then _Multibyte = dr.Item("Multibyte")

        ' Unlike filters, data is not checked, so passing Nothing throws inside LoadData, while an
        ' empty array just leaves Data empty.
        LoadData(data)
        ' filtervalues is passed on even when it is Nothing, and each filter then ends up with no
        ' values.
        If Not filters Is Nothing Then LoadFilters(filters, filtervalues)

    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property TriggerTag() As String
        Get
            Return _TriggerParseStatement
        End Get
    End Property
    Public ReadOnly Property AckTag() As String
        Get
            Return _AckTag
        End Get
    End Property
    Public ReadOnly Property ConditionParseStatement() As String
        Get
            Return _ConditionParseStatement
        End Get
    End Property
    Public ReadOnly Property Direction() As Integer
        Get
            Return _Direction
        End Get
    End Property
    Public ReadOnly Property PGN() As Long
        Get
            Return _PGN
        End Get
    End Property
    ''' <summary>
    ''' The identifier a received frame is matched on: the message's PGN.
    ''' </summary>
    Public ReadOnly Property ID() As Long
        Get
            Return _PGN
        End Get
    End Property
    ''' <summary>
    ''' True when the message arrives as a multi-packet transfer, whose packets are gathered in a
    ''' J1939MultiPacket before the fields are parsed (Multibyte column, default False).
    ''' </summary>
    Public ReadOnly Property Multibyte() As Boolean
        Get
            Return _Multibyte
        End Get
    End Property
    Public ReadOnly Property Priority() As String
        Get
            Return _Priority
        End Get
    End Property
    Public ReadOnly Property Source() As String
        Get
            Return _Source
        End Get
    End Property
    Public ReadOnly Property Destination() As String
        Get
            Return _Destination
        End Get
    End Property
    ''' <summary>
    ''' Returns the list object itself, so a caller that adds or removes items changes this
    ''' message's definitions.
    ''' </summary>
    Public ReadOnly Property Data() As List(Of RP1210_Data)
        Get
            Return _DataDefs
        End Get
    End Property
    Public ReadOnly Property DataLength() As Int16
        Get
            Return _DataLength
        End Get
    End Property
    Public ReadOnly Property Filters() As List(Of RP1210_Filter)
        Get
            Return _Filters
        End Get
    End Property
    Public ReadOnly Property Channel() As Integer
        Get
            Return _Channel
        End Get
    End Property
    Public ReadOnly Property Delay() As Integer
        Get
            Return _Delay
        End Get
    End Property
    Public ReadOnly Property LastSendTime() As Date
        Get
            Return _LastSendTime
        End Get
    End Property
    Public ReadOnly Property OneShot() As Integer
        Get
            Return _OneShot
        End Get
    End Property
    Public Property OneShotLatch() As Boolean
        Get
            Return _OneShotLatch
        End Get
        Set(value As Boolean)
            _OneShotLatch = value
        End Set
    End Property
    ''' <summary>
    ''' Adds one RP1210_Data per row in array order, so Data keeps the order of the caller's rows.
    ''' </summary>
    Private Sub LoadData(dr() As DataRow)
        For Each datadr In dr
            _DataDefs.Add(New RP1210_Data(datadr))
        Next
    End Sub
    ''' <summary>
    ''' For each filter row, picks the value rows whose RP1210_Filter_Id equals the filter's, so a
    ''' filter with Id 3 receives only value rows with Id 3. The comparison is late-bound on the two
    ''' Object values, and when filtervalues is not Nothing both tables need that column or the
    ''' lookup throws.
    ''' </summary>
    Private Sub LoadFilters(filters() As DataRow, filtervalues() As DataRow)
        For Each fdr In filters
            Dim fvals() As DataRow = Nothing
            ' The Select returns each row unchanged, and ToArray gives a new array that is empty
            ' when nothing matches, which RP1210_Filter loads as zero values.
            If Not filtervalues Is Nothing Then fvals = filtervalues.Where(Function(datadr) datadr("RP1210_Filter_Id") = fdr("RP1210_Filter_Id")).Select(Function(datadr) datadr).ToArray
            _Filters.Add(New RP1210_Filter(fdr, fvals))
        Next
    End Sub

    ''' <summary>
    ''' Stamps local time from Now, and nothing in this class reads the value back.
    ''' </summary>
    Public Sub UpdateLastSendTime()
        _LastSendTime = Now
    End Sub
End Class
Public Class RP1210_Data
    Private _Name As String
    Private _StartBit As Integer
    Private _Length As Integer
    Private _Offset As Integer = 0 '-40 for temperature, etc
    Private _Min As Double
    Private _Max As Double
    Private _Value As String
    ''' <summary>
    ''' Defaults to 1 when the Factor column is absent or null, while Min and Max default to 0 and
    ''' Value to Nothing.
    ''' </summary>
    Private _Factor As Double = 1
    ''' <summary>
    ''' Uses the same copy-if-present pattern as RP1210_Message, reading only this row's columns.
    ''' </summary>
    Public Sub New(dr As DataRow)
        If dr.Table.Columns.Contains("Name") AndAlso Not IsDBNull(dr.Item("Name")) Then _Name = dr.Item("Name")
        If dr.Table.Columns.Contains("Length") AndAlso Not IsDBNull(dr.Item("Length")) Then _Length = dr.Item("Length")
        If dr.Table.Columns.Contains("StartBit") AndAlso Not IsDBNull(dr.Item("StartBit")) Then _StartBit = dr.Item("StartBit")
        If dr.Table.Columns.Contains("Offset") AndAlso Not IsDBNull(dr.Item("Offset")) Then _Offset = dr.Item("Offset")
        If dr.Table.Columns.Contains("Min") AndAlso Not IsDBNull(dr.Item("Min")) Then _Min = dr.Item("Min")
        If dr.Table.Columns.Contains("Max") AndAlso Not IsDBNull(dr.Item("Max")) Then _Max = dr.Item("Max")
        If dr.Table.Columns.Contains("Value") AndAlso Not IsDBNull(dr.Item("Value")) Then _Value = dr.Item("Value")
        If dr.Table.Columns.Contains("Factor") AndAlso Not IsDBNull(dr.Item("Factor")) Then _Factor = dr.Item("Factor")
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property StartBit() As Integer
        Get
            Return _StartBit
        End Get
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            Return _Length
        End Get
    End Property
    Public ReadOnly Property Offset() As Integer
        Get
            Return _Offset
        End Get
    End Property
    Public ReadOnly Property Min() As Double
        Get
            Return _Min
        End Get
    End Property
    Public ReadOnly Property Max() As Double
        Get
            Return _Max
        End Get
    End Property
    Public ReadOnly Property Value() As String
        Get
            Return _Value
        End Get
    End Property
    Public ReadOnly Property Factor() As Double
        Get
            Return _Factor
        End Get
    End Property
End Class
''' <summary>
''' Represents a named filter with an integer type and the values loaded from its matching value
''' rows.
''' </summary>
Public Class RP1210_Filter
    Private _FilterName As String
    Private _FilterType As Integer
    Private _FilterValues As New List(Of RP1210_Filter_Value)
    Public ReadOnly Property FilterName() As String
        Get
            Return _FilterName
        End Get
    End Property
    ''' <summary>
    ''' The name of the message field the filter applies to (the same as FilterName).
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _FilterName
        End Get
    End Property
    Public ReadOnly Property FilterType() As Integer
        Get
            Return _FilterType
        End Get
    End Property
    Public ReadOnly Property FilterValues() As List(Of RP1210_Filter_Value)
        Get
            Return _FilterValues
        End Get
    End Property
    ''' <summary>
    ''' fv may be Nothing, and LoadValues then leaves FilterValues empty. FilterType stays 0 when
    ''' the Type column is missing or null.
    ''' </summary>
    Public Sub New(dr As DataRow, fv As DataRow())
        If dr.Table.Columns.Contains("Name") AndAlso Not IsDBNull(dr.Item("Name")) Then _FilterName = dr.Item("Name")
        If dr.Table.Columns.Contains("Type") AndAlso Not IsDBNull(dr.Item("Type")) Then _FilterType = dr.Item("Type")
        LoadValues(fv)
    End Sub

    Private Sub LoadValues(dr() As DataRow)
        If dr Is Nothing Then Exit Sub
        For Each datadr In dr
            _FilterValues.Add(New RP1210_Filter_Value(datadr))
        Next
    End Sub
End Class
''' <summary>
''' Holds one filter value as a string, and Value stays Nothing when the row lacks a Value column or
''' the column is null.
''' </summary>
Public Class RP1210_Filter_Value
    Private _Value As String
    Public ReadOnly Property Value() As String
        Get
            Return _Value
        End Get
    End Property
    Public Sub New(dr As DataRow)
        If dr.Table.Columns.Contains("Value") AndAlso Not IsDBNull(dr.Item("Value")) Then _Value = dr.Item("Value")
    End Sub
End Class
