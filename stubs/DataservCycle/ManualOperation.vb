' Stand-in for the maker's DataservCycle library (not available): manual operation sequences, operations, their fields, spawns and prompts.
Namespace Global.DataservCycle

    ''' <summary>
    ''' A sequence of manual operations: one SEQUENCE entry of ManualOperation.xml (Name,
    ''' EntryPoint, OPERATION rows), or one the engine builds on the fly (prompts, customizations).
    ''' </summary>
    <Serializable>
    Public Class Sequence
        Public Property Name As String = ""
        ''' <summary>The operation the sequence is started with.</summary>
        Public Property EntryPoint As String = ""
        Public ReadOnly Property Operations As OperationCollection

        Public Sub New(name As String)
            Me.Name = If(name, "")
            Operations = New OperationCollection(Me.Name)
        End Sub

        Public Sub New(row As DataRow)
            Me.New(ConfigRow.Text(row, "Name"))
            EntryPoint = ConfigRow.Text(row, "EntryPoint")
            For Each operationRow As DataRow In ConfigRow.Children(row, "OPERATION")
                Operations.Add(New Operation(operationRow))
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Sequences; found by index or by sequence name.</summary>
    <Serializable>
    Public Class SequenceCollection
        Inherits NamedItemCollection(Of Sequence)

        Protected Overrides Function KeyOf(item As Sequence) As String
            Return item.Name
        End Function
    End Class

    ''' <summary>The operations of one sequence; adding an operation makes it part of that sequence.</summary>
    <Serializable>
    Public Class OperationCollection
        Inherits NamedItemCollection(Of Operation)

        Private ReadOnly _SequenceName As String

        Public Sub New(sequenceName As String)
            _SequenceName = sequenceName
        End Sub

        Public Shadows Function Add(item As Operation) As Integer
            If item IsNot Nothing Then item.Sequence = _SequenceName
            Return MyBase.Add(item)
        End Function

        Protected Overrides Function KeyOf(item As Operation) As String
            Return item.Name
        End Function
    End Class

    ''' <summary>
    ''' One manual operation: an OPERATION entry (Name, Type, Display, TriggerType, Trigger,
    ''' TriggerValue, SpecificScreen, Table / ReadTag / ReadTagGroup / WriteTag / WriteTagGroup
    ''' names, OperationField, SpawnOperation and Prompt rows). It runs when a client requests it
    ''' by name or, with TriggerType PLCValue, when its Trigger changes to TriggerValue.
    ''' </summary>
    <Serializable>
    Public Class Operation

        ''' <summary>The Type column.</summary>
        Public Enum OperationType
            PLCRead = 0
            PLCWrite = 1
            DatabaseRead = 2
            DatabaseWrite = 3
            Prompt_OK = 4
            Delay = 5
            PerformCustomAction = 6
            AnalogCalibration = 7
        End Enum

        ''' <summary>The TriggerType column.</summary>
        Public Enum TriggerTypes
            PLCValue = 0
            ParentOperation = 1
        End Enum

        Public Delegate Sub RequiredFieldNotSuppliedEventHandler(sender As Object, field As OperationField)

        Public Property Name As String = ""
        Public Property Type As OperationType
        Public Property Display As String = ""
        Public Property TriggerType As TriggerTypes
        Public Property Trigger As String = ""
        Public Property TriggerValue As String = ""
        Public Property SpecificScreen As String = ""
        ''' <summary>The name of the sequence the operation belongs to.</summary>
        Public Property Sequence As String = ""
        Public Property Tables As String() = New String() {}
        ''' <summary>Tag and tag group names; Nothing when the operation lists none.</summary>
        Public Property ReadTags As String()
        Public Property ReadTagGroups As String()
        Public Property WriteTags As String()
        Public Property WriteTagGroups As String()
        Public Property OperationFields As New OperationFieldCollection
        Public Property SpawnOperations As New List(Of SpawnOperation)
        Public Property Prompt As Global.DataservCycle.Prompt
        ''' <summary>Built by the engine at run time rather than read from the configuration.</summary>
        Public Property OnTheFly As Boolean
        ''' <summary>The GUID of the prompt request the operation answers ("" for none).</summary>
        Public Property CommandGUID As String = ""
        ''' <summary>The trigger's value seen on the last check.</summary>
        Public Property LastTriggerValue As Object

        <NonSerialized> Private _RequiredFieldNotSupplied As RequiredFieldNotSuppliedEventHandler

        ''' <summary>Raised by RequiredFieldsSatisfied for each required input field without a value.</summary>
        Public Custom Event RequiredFieldNotSupplied As RequiredFieldNotSuppliedEventHandler
            AddHandler(value As RequiredFieldNotSuppliedEventHandler)
                _RequiredFieldNotSupplied = CType([Delegate].Combine(_RequiredFieldNotSupplied, value), RequiredFieldNotSuppliedEventHandler)
            End AddHandler
            RemoveHandler(value As RequiredFieldNotSuppliedEventHandler)
                _RequiredFieldNotSupplied = CType([Delegate].Remove(_RequiredFieldNotSupplied, value), RequiredFieldNotSuppliedEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, field As OperationField)
                If _RequiredFieldNotSupplied IsNot Nothing Then _RequiredFieldNotSupplied(sender, field)
            End RaiseEvent
        End Event

        Public Sub New(name As String, type As OperationType, display As String, triggerType As TriggerTypes, trigger As String, triggerValue As String, promptDisplay As String, promptType As Global.DataservCycle.Prompt.PromptTypes, specificScreen As String)
            Me.Name = If(name, "")
            Me.Type = type
            Me.Display = If(display, "")
            Me.TriggerType = triggerType
            Me.Trigger = If(trigger, "")
            Me.TriggerValue = If(triggerValue, "")
            Me.Prompt = New Global.DataservCycle.Prompt(promptDisplay, promptType)
            Me.SpecificScreen = If(specificScreen, "")
        End Sub

        Public Sub New(row As DataRow)
            Name = ConfigRow.Text(row, "Name")
            Type = CType(ConfigRow.Int(row, "Type"), OperationType)
            Display = ConfigRow.Text(row, "Display")
            TriggerType = CType(ConfigRow.Int(row, "TriggerType"), TriggerTypes)
            Trigger = ConfigRow.Text(row, "Trigger")
            TriggerValue = ConfigRow.Text(row, "TriggerValue")
            SpecificScreen = ConfigRow.Text(row, "SpecificScreen")
            Tables = Names(row, "Table")
            ReadTags = NamesOrNothing(row, "ReadTag")
            ReadTagGroups = NamesOrNothing(row, "ReadTagGroup")
            WriteTags = NamesOrNothing(row, "WriteTag")
            WriteTagGroups = NamesOrNothing(row, "WriteTagGroup")
            For Each fieldRow As DataRow In ConfigRow.Children(row, "OperationField")
                OperationFields.Add(New OperationField(fieldRow))
            Next
            For Each spawnRow As DataRow In ConfigRow.Children(row, "SpawnOperation")
                SpawnOperations.Add(New SpawnOperation(ConfigRow.Text(spawnRow, "Name"), ConfigRow.Text(spawnRow, "TriggerType"), ConfigRow.Text(spawnRow, "Trigger"), ConfigRow.Text(spawnRow, "TriggerValue")))
            Next
            Dim promptRow As DataRow = ConfigRow.Children(row, "Prompt").FirstOrDefault
            If promptRow Is Nothing Then
                Prompt = New Global.DataservCycle.Prompt(Display, Global.DataservCycle.Prompt.PromptTypes.Information)
            Else
                Prompt = New Global.DataservCycle.Prompt(promptRow)
            End If
        End Sub

        Private Shared Function Names(row As DataRow, childTable As String) As String()
            Return ConfigRow.Children(row, childTable).Select(Function(r) ConfigRow.Text(r, "Name")).Where(Function(n) n <> "").ToArray
        End Function

        Private Shared Function NamesOrNothing(row As DataRow, childTable As String) As String()
            Dim list As String() = Names(row, childTable)
            Return If(list.Length = 0, Nothing, list)
        End Function

        ''' <summary>
        ''' True when every required input field has a value. Each one that has none raises
        ''' RequiredFieldNotSupplied.
        ''' </summary>
        Public ReadOnly Property RequiredFieldsSatisfied As Boolean
            Get
                Dim satisfied As Boolean = True
                For Each field As OperationField In OperationFields
                    If field.Required AndAlso field.Direction = OperationField.OperationFieldDirection.Input AndAlso
                       (field.Value Is Nothing OrElse IsDBNull(field.Value) OrElse field.Value.ToString = "") Then
                        satisfied = False
                        RaiseEvent RequiredFieldNotSupplied(Me, field)
                    End If
                Next
                Return satisfied
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' A parameter of an operation: an Input field takes its value from the request (the query
    ''' string item named Source, or the parse statement Source); an Output field is written to
    ''' Destination, or passed on to a spawned operation as Destination.
    ''' </summary>
    <Serializable>
    Public Class OperationField

        ''' <summary>The Direction column.</summary>
        Public Enum OperationFieldDirection
            Input = 0
            Output = 1
        End Enum

        Public Property Name As String = ""
        Public Property Display As String = ""
        Public Property DataType As Type = GetType(String)
        Public Property LookupList As String = ""
        Public Property Required As Boolean
        Public Property Direction As OperationFieldDirection
        Public Property Source As String = ""
        Public Property Destination As String = ""
        Public Property Value As Object

        Public Sub New(name As String, destination As String, direction As OperationFieldDirection, lookupList As String, display As String, required As Boolean, source As String, dataType As Type)
            Me.Name = If(name, "")
            Me.Destination = If(destination, "")
            Me.Direction = direction
            Me.LookupList = If(lookupList, "")
            Me.Display = If(display, "")
            Me.Required = required
            Me.Source = If(source, "")
            Me.DataType = If(dataType, GetType(String))
        End Sub

        Public Sub New(row As DataRow)
            Name = ConfigRow.Text(row, "Name")
            Display = ConfigRow.Text(row, "Display")
            DataType = TypeNamed(ConfigRow.Text(row, "DataType"))
            LookupList = ConfigRow.Text(row, "LookupList")
            Required = ConfigRow.Bool(row, "Required")
            Direction = CType(ConfigRow.Int(row, "Direction"), OperationFieldDirection)
            Source = ConfigRow.Text(row, "Source")
            Destination = ConfigRow.Text(row, "Destination")
        End Sub

        ''' <summary>A .NET type by its name ("System.Int32", "Int32", "Integer"...); String when unknown.</summary>
        Private Shared Function TypeNamed(typeName As String) As Type
            If String.IsNullOrWhiteSpace(typeName) Then Return GetType(String)
            Select Case typeName.Trim.ToUpperInvariant
                Case "INTEGER", "INT" : Return GetType(Integer)
                Case "LONG" : Return GetType(Long)
                Case "SHORT" : Return GetType(Short)
                Case "BOOL" : Return GetType(Boolean)
                Case "DATE" : Return GetType(Date)
                Case "FLOAT" : Return GetType(Single)
            End Select
            Dim found As Type = System.Type.GetType(typeName.Trim, False, True)
            If found Is Nothing Then found = System.Type.GetType("System." & typeName.Trim, False, True)
            Return If(found, GetType(String))
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The fields of an operation; found by index or by field name.</summary>
    <Serializable>
    Public Class OperationFieldCollection
        Inherits NamedItemCollection(Of OperationField)

        Protected Overrides Function KeyOf(item As OperationField) As String
            Return item.Name
        End Function
    End Class

    ''' <summary>An operation requested after another completes, with the first one's output fields.</summary>
    <Serializable>
    Public Class SpawnOperation
        Public Property Name As String = ""
        Public Property TriggerType As String = ""
        Public Property Trigger As String = ""
        Public Property TriggerValue As String = ""

        Public Sub New(name As String, triggerType As String, trigger As String, triggerValue As String)
            Me.Name = If(name, "")
            Me.TriggerType = If(triggerType, "")
            Me.Trigger = If(trigger, "")
            Me.TriggerValue = If(triggerValue, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>What an operation shows the operator: the text and the kind of prompt (the Prompt row).</summary>
    <Serializable>
    Public Class Prompt

        ''' <summary>The PromptType column.</summary>
        Public Enum PromptTypes
            Information = 0
            YesNo = 1
            PasswordYes_No = 2
            Critical = 3
            Operation = 4
        End Enum

        Public Property Display As String = ""
        Public Property PromptType As PromptTypes

        Public Sub New(display As String, promptType As PromptTypes)
            Me.Display = If(display, "")
            Me.PromptType = promptType
        End Sub

        Public Sub New(row As DataRow)
            Display = ConfigRow.Text(row, "Display")
            PromptType = CType(ConfigRow.Int(row, "PromptType"), PromptTypes)
        End Sub

        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

End Namespace
