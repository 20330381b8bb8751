' Stand-in for the maker's DataservCycle library (not available): leak prompts, prompt requests and notifications.
Namespace Global.DataservCycle

    ''' <summary>
    ''' A leak location prompt: one LEAKPROMPT entry of the leak prompt file (PROMPTNAME, CIRCUIT
    ''' or "AllCircuits", TRIGGERTAG, TRIGGERVALUE, RESPONSETAG, RESPONSEVALUE,
    ''' LOCATION_LOOKUPLIST, DESCRIPTION_LOOKUPLIST, BASE64IMAGE). It is sent to the HMI clients
    ''' when its trigger tag changes to the trigger value while its circuit runs.
    ''' </summary>
    <Serializable>
    Public Class LeakPrompt
        Public Property PromptName As String = ""
        ''' <summary>The circuit name the prompt watches.</summary>
        Public Property Circuit As String = ""
        Public Property TriggerTag As String = ""
        Public Property TriggerValue As String = ""
        Public Property ResponseTag As String = ""
        Public Property ResponseValue As String = ""
        Public Property LocationLookupList As String = ""
        Public Property DescriptionLookupList As String = ""
        Public Property Base64Image As String = ""
        ''' <summary>The Circuit table id(s), comma separated, of the circuit(s) a sent prompt is for.</summary>
        Public Property CircuitID As String = ""
        Public Property LastTriggerValue As String = ""

        Public Sub New(row As DataRow)
            PromptName = ConfigRow.Text(row, "PROMPTNAME")
            Circuit = ConfigRow.Text(row, "CIRCUIT")
            TriggerTag = ConfigRow.Text(row, "TRIGGERTAG")
            TriggerValue = ConfigRow.Text(row, "TRIGGERVALUE")
            ResponseTag = ConfigRow.Text(row, "RESPONSETAG")
            ResponseValue = ConfigRow.Text(row, "RESPONSEVALUE")
            LocationLookupList = ConfigRow.Text(row, "LOCATION_LOOKUPLIST")
            DescriptionLookupList = ConfigRow.Text(row, "DESCRIPTION_LOOKUPLIST")
            Base64Image = ConfigRow.Text(row, "BASE64IMAGE")
        End Sub

        Public Overrides Function ToString() As String
            Return PromptName
        End Function
    End Class

    ''' <summary>The leak prompts; found by index or by prompt name.</summary>
    <Serializable>
    Public Class LeakPromptCollection
        Inherits NamedItemCollection(Of LeakPrompt)

        Protected Overrides Function KeyOf(item As LeakPrompt) As String
            Return item.PromptName
        End Function
    End Class

    ''' <summary>
    ''' A question put to the operator (through a generated prompt operation); the answer
    ''' operation writes the answer, the user and any named values here. Found by its GUID as
    ''' PROMPTREQUEST::guid, its values as PROMPTREQUEST::guid::DICTIONARY::name.
    ''' </summary>
    <Serializable>
    Public Class PromptRequest
        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property Created As Date
        Public ReadOnly Property Cycle As Global.DataservCycle.Cycle
        Public Property Answer As Object
        Public Property User As String = ""
        Public Property Values As New Dictionary(Of String, PromptRequestDictionaryValue)(StringComparer.OrdinalIgnoreCase)

        <NonSerialized> Private ReadOnly _Request As Global.AlveZa.Components.Communications.Request

        Public Sub New(request As Global.AlveZa.Components.Communications.Request, cycle As Global.DataservCycle.Cycle, created As Date, guid As Guid)
            _Request = request
            Me.Cycle = cycle
            Me.Created = created
            Me.GUID = guid
        End Sub

        ''' <summary>The request the prompt was raised for (Nothing when raised by the engine).</summary>
        Public ReadOnly Property Request As Global.AlveZa.Components.Communications.Request
            Get
                Return _Request
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return GUID.ToString
        End Function
    End Class

    ''' <summary>The open prompt requests; found by index or by GUID text.</summary>
    <Serializable>
    Public Class PromptRequestCollection
        Inherits NamedItemCollection(Of PromptRequest)

        Protected Overrides Function KeyOf(item As PromptRequest) As String
            Return item.GUID.ToString
        End Function
    End Class

    ''' <summary>One named value of a prompt request's answer.</summary>
    <Serializable>
    Public Class PromptRequestDictionaryValue
        Public Property Value As Object

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return If(Value, "").ToString
        End Function
    End Class

    ''' <summary>A message shown on the PLC's notification tags until it is acknowledged.</summary>
    <Serializable>
    Public Class Notification
        Public Property Message As String = ""
        Public Property Started As Boolean
        Public Property DateStarted As Date

        Public Sub New(message As String)
            Me.Message = If(message, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Message
        End Function
    End Class

    ''' <summary>
    ''' A list that other threads may add to and remove from while it is walked: enumeration runs
    ''' over a copy, and items are only added, removed and enumerated.
    ''' </summary>
    <Serializable>
    Public Class RestrictedCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As New List(Of T)

        Public Sub Add(item As T)
            SyncLock _items
                _items.Add(item)
            End SyncLock
        End Sub

        Public Sub Remove(item As T)
            SyncLock _items
                _items.Remove(item)
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _items
                    Return _items.Count
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            SyncLock _items
                Return New List(Of T)(_items).GetEnumerator()
            End SyncLock
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A source that starts a cycle without a scan: one AUTOSTARTSOURCE entry of AutoStart.xml
    ''' (NAME, EVALUATIONTAG, EVALUATIONVALUE, TRIGGERTAG, TRIGGERVALUE, SCANITEMASSIGNMENT and
    ''' SCANITEMSOURCETAG rows). While the evaluation tag holds the evaluation value, a change of
    ''' the trigger tag to the trigger value starts a cycle with the source tags' values as scan
    ''' items (outgoing items when SCANITEMASSIGNMENT is OUTGOING).
    ''' </summary>
    <Serializable>
    Public Class AutoStart
        Public Property Name As String = ""
        Public Property EvaluationTag As String = ""
        Public Property EvaluationValue As String = ""
        Public Property TriggerTag As String = ""
        Public Property TriggerValue As String = ""
        Public Property ScanItemAssignment As String = ""
        Public Property SourceTags As New List(Of AutoStartScanItemSourceTag)
        ''' <summary>The trigger value seen on the last check while the evaluation held.</summary>
        Public Property LastEvaluationValue As String = ""

        Public Sub New(row As DataRow)
            Name = ConfigRow.Text(row, "NAME")
            EvaluationTag = ConfigRow.Text(row, "EVALUATIONTAG")
            EvaluationValue = ConfigRow.Text(row, "EVALUATIONVALUE")
            TriggerTag = ConfigRow.Text(row, "TRIGGERTAG")
            TriggerValue = ConfigRow.Text(row, "TRIGGERVALUE")
            ScanItemAssignment = ConfigRow.Text(row, "SCANITEMASSIGNMENT")
            For Each sourceRow As DataRow In ConfigRow.Children(row, "SCANITEMSOURCETAG")
                SourceTags.Add(New AutoStartScanItemSourceTag(ConfigRow.Text(sourceRow, "SCANITEM"), ConfigRow.Text(sourceRow, "SOURCETAG")))
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>An auto start's scan item and the parse statement its value comes from.</summary>
    <Serializable>
    Public Class AutoStartScanItemSourceTag
        Public Property ScanItem As String = ""
        Public Property SourceTag As String = ""

        Public Sub New(scanItem As String, sourceTag As String)
            Me.ScanItem = If(scanItem, "")
            Me.SourceTag = If(sourceTag, "")
        End Sub
    End Class

    ''' <summary>The auto start sources; found by index or by name.</summary>
    <Serializable>
    Public Class AutoStartCollection
        Inherits NamedItemCollection(Of AutoStart)

        Protected Overrides Function KeyOf(item As AutoStart) As String
            Return item.Name
        End Function
    End Class

End Namespace
