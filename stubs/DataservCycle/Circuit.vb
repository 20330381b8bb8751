' Stand-in for the maker's DataservCycle library (not available): circuits, their spawn, print and file template links.
Namespace Global.DataservCycle

    ''' <summary>
    ''' One circuit of a cycle: a CIRCUIT entry of Circuit.xml (Name, Cycle, StartOn,
    ''' FinalDataTrigger, FinalDataWriteback, StepNumberTag, ErrorStepNumberTag,
    ''' CaptureManualCircuits, SkipConditional, Recipe, SerialScanItem, CircuitIDTag and the nested
    ''' OUTPUTMAPPING, PRINTLINK, FILETEMPLATE and SPAWNEDCIRCUIT rows). A circuit with a non-empty
    ''' StartOn starts when its cycle is scanned; the others are only spawned by another circuit.
    ''' The engine steps a running copy of it: it gets a recipe, a Circuit table id and a start
    ''' time, is marked Started and ExpectingOutput by its step number, and FinalDataWritten once
    ''' its final data trigger has been handled.
    ''' </summary>
    <Serializable>
    Public Class Circuit

        Public Enum PassFailState
            Unknown = 0
            Pass = 1
            Fail = 2
        End Enum

        Public Property Name As String = ""
        ''' <summary>The name of the cycle the circuit belongs to.</summary>
        Public Property Cycle As String = ""
        Public Property StartOn As String = ""
        Public Property FinalDataTrigger As String = ""
        Public Property FinalDataWriteback As String = ""
        Public Property StepNumberTag As String = ""
        Public Property ErrorStepNumberTag As String = ""
        Public Property CaptureManualCircuits As Boolean
        Public Property SkipConditional As String = ""
        ''' <summary>The recipe statement, e.g. "RECIPE::Standard".</summary>
        Public Property Recipe As String = ""
        Public Property SerialScanItem As String = ""
        Public Property CircuitIDTag As String = ""
        Public Property OutputMappings As New List(Of DataservData.OutputMapping)
        Public Property PrintLinks As New List(Of CircuitPrintLink)
        Public Property FileTemplates As New List(Of CircuitFileTemplate)
        Public Property SpawnedCircuits As New List(Of SpawnedCircuit)
        ''' <summary>A sound file played when the circuit completes (see PlaySystemSound).</summary>
        Public Property SoundFilename As String = ""
        ''' <summary>Play the completion sound after every circuit, not only after a failed one.</summary>
        Public Property SoundPlayEvery As Boolean

        ' Run state.
        Public Property ActiveRecipe As Global.DataservCycle.Recipe
        Public Property CircuitID As Long
        Public Property CircuitRecipeWriteTime As Date
        Public Property Started As Boolean
        Public Property ExpectingOutput As Boolean
        Public Property PassFail As PassFailState = PassFailState.Unknown
        Public Property KeyComponentsVerified As Boolean = True
        ''' <summary>The final data trigger tag as last resolved.</summary>
        Public Property FinalDataTriggerTag As Global.AlveZa.Components.Tags.Tag
        Public Property LastFinalDataTriggerValue As Integer = -999

        Private _CircuitStartTime As Date
        Private _FinalDataWritten As Boolean
        Private _CompletedTime As Date
        <NonSerialized> Private _ElapsedUpdateTimer As System.Timers.Timer

        Public Sub New()
        End Sub

        ''' <summary>Builds the circuit from its Circuit.xml row. Its output mappings are the
        ''' OUTPUTMAPPING entries of mappingData with the listed names, each writing to its table
        ''' from tables; a name mappingData does not define gives a mapping without a table.</summary>
        Public Sub New(row As DataRow, mappingData As DataSet, tables As DataservData.TableCollection)
            Name = ConfigRow.Text(row, "Name")
            Cycle = ConfigRow.Text(row, "Cycle")
            StartOn = ConfigRow.Text(row, "StartOn")
            FinalDataTrigger = ConfigRow.Text(row, "FinalDataTrigger")
            FinalDataWriteback = ConfigRow.Text(row, "FinalDataWriteback")
            StepNumberTag = ConfigRow.Text(row, "StepNumberTag")
            ErrorStepNumberTag = ConfigRow.Text(row, "ErrorStepNumberTag")
            CaptureManualCircuits = ConfigRow.Bool(row, "CaptureManualCircuits")
            SkipConditional = ConfigRow.Text(row, "SkipConditional")
            Recipe = ConfigRow.Text(row, "Recipe")
            SerialScanItem = ConfigRow.Text(row, "SerialScanItem")
            CircuitIDTag = ConfigRow.Text(row, "CircuitIDTag")

            For Each mappingName As DataRow In ConfigRow.Children(row, "OUTPUTMAPPING")
                Dim wanted As String = ConfigRow.Text(mappingName, "Name")
                Dim definition As DataRow = Nothing
                If mappingData IsNot Nothing AndAlso mappingData.Tables.Contains("OUTPUTMAPPING") Then
                    For Each candidate As DataRow In mappingData.Tables("OUTPUTMAPPING").Rows
                        If String.Equals(ConfigRow.Text(candidate, "Name"), wanted, StringComparison.OrdinalIgnoreCase) Then
                            definition = candidate
                            Exit For
                        End If
                    Next
                End If
                If definition Is Nothing Then
                    OutputMappings.Add(New DataservData.OutputMapping(Nothing, wanted, Nothing))
                Else
                    Dim destination As DataservData.Table = Nothing
                    If tables IsNot Nothing Then destination = tables(ConfigRow.Text(definition, "Table"))
                    OutputMappings.Add(New DataservData.OutputMapping(destination, wanted, ConfigRow.Children(definition, "Mapping")))
                End If
            Next
            For Each linkRow As DataRow In ConfigRow.Children(row, "PRINTLINK")
                PrintLinks.Add(New CircuitPrintLink(ConfigRow.Text(linkRow, "name"), Conditions(linkRow, "PRINTCONDITION")))
            Next
            For Each templateRow As DataRow In ConfigRow.Children(row, "FILETEMPLATE")
                FileTemplates.Add(New CircuitFileTemplate(ConfigRow.Text(templateRow, "name"), Conditions(templateRow, "FILESAVECONDITION")))
            Next
            For Each spawnRow As DataRow In ConfigRow.Children(row, "SPAWNEDCIRCUIT")
                SpawnedCircuits.Add(New SpawnedCircuit(ConfigRow.Text(spawnRow, "Name"), CType(ConfigRow.Int(spawnRow, "SpawnStyle"), SpawnedCircuit.SpawnStyles)))
            Next
        End Sub

        Private Shared Function Conditions(row As DataRow, childTable As String) As List(Of String)
            Dim list As New List(Of String)
            For Each conditionRow As DataRow In ConfigRow.Children(row, childTable)
                If ConfigRow.Text(conditionRow, "condition") <> "" Then list.Add(ConfigRow.Text(conditionRow, "condition"))
            Next
            Return list
        End Function

        ''' <summary>"YES" when the circuit starts on a scan of its cycle.</summary>
        Public ReadOnly Property ScanActivation As String
            Get
                Return If(String.IsNullOrWhiteSpace(StartOn), "NO", "YES")
            End Get
        End Property

        ''' <summary>The circuit's StartOn setting; empty for circuits that are only spawned.</summary>
        Public ReadOnly Property StartOnScanTag As String
            Get
                Return If(StartOn, "").Trim
            End Get
        End Property

        Public Property CircuitStartTime As Date
            Get
                Return _CircuitStartTime
            End Get
            Set(value As Date)
                _CircuitStartTime = value
                _CompletedTime = Nothing
            End Set
        End Property

        ''' <summary>True once the circuit's final data was written (or it was skipped); fixes MillisElapsed.</summary>
        Public Property FinalDataWritten As Boolean
            Get
                Return _FinalDataWritten
            End Get
            Set(value As Boolean)
                If value AndAlso Not _FinalDataWritten Then _CompletedTime = Now
                If Not value Then _CompletedTime = Nothing
                _FinalDataWritten = value
            End Set
        End Property

        ''' <summary>Milliseconds from the start time to now, or to the moment the final data was written.</summary>
        Public ReadOnly Property MillisElapsed As Double
            Get
                If _CircuitStartTime = Nothing Then Return 0
                Dim until As Date = If(_CompletedTime = Nothing, Now, _CompletedTime)
                Return Math.Max(0, (until - _CircuitStartTime).TotalMilliseconds)
            End Get
        End Property

        ''' <summary>A timer someone runs while the circuit is active; stopped when the circuit completes.</summary>
        Public Property ElapsedUpdateTimer As System.Timers.Timer
            Get
                Return _ElapsedUpdateTimer
            End Get
            Set(value As System.Timers.Timer)
                _ElapsedUpdateTimer = value
            End Set
        End Property

        ''' <summary>False only when the circuit's result was judged a failure.</summary>
        Public ReadOnly Property CircuitSuccess As Boolean
            Get
                Return PassFail <> PassFailState.Fail
            End Get
        End Property

        ''' <summary>What the plugins are told when the circuit completes.</summary>
        Public ReadOnly Property CircuitActivation As DataservData.CircuitActivationEventArgs
            Get
                Return New DataservData.CircuitActivationEventArgs(Me)
            End Get
        End Property

        ''' <summary>
        ''' The completion sound: after a failed circuit, or after every circuit when playEvery is
        ''' set, the sound file when there is one, else the system's sound for the outcome.
        ''' </summary>
        Public Shared Sub PlaySystemSound(success As Boolean, playEvery As Boolean, soundFile As String)
            If success AndAlso Not playEvery Then Return
            If Not String.IsNullOrEmpty(soundFile) AndAlso IO.File.Exists(soundFile) Then
                Using player As New System.Media.SoundPlayer(soundFile)
                    player.PlaySync()
                End Using
            ElseIf success Then
                System.Media.SystemSounds.Asterisk.Play()
            Else
                System.Media.SystemSounds.Hand.Play()
            End If
        End Sub

        ''' <summary>The circuit's Circuit table id (leak prompts list a cycle's circuits by it).</summary>
        Public Overrides Function ToString() As String
            Return CircuitID.ToString
        End Function
    End Class

    ''' <summary>The circuits of a cycle; found by index or by circuit name.</summary>
    <Serializable>
    Public Class CircuitCollection
        Inherits NamedItemCollection(Of Circuit)

        Protected Overrides Function KeyOf(item As Circuit) As String
            Return item.Name
        End Function
    End Class

    ''' <summary>A circuit started by another circuit, and when (SpawnStyle, the number in Circuit.xml).</summary>
    <Serializable>
    Public Class SpawnedCircuit

        Public Enum SpawnStyles
            OnFinal = 0
            OnAbort = 1
            OnAnyFinish = 2
            OnSkip = 3
            OnSkipAndAnyFinish = 4
            OnPass = 5
            OnSkipAndAnyFinishExceptFail = 6
            OnCompletionOfCycle = 7
        End Enum

        Public Property Name As String = ""
        Public Property SpawnStyle As SpawnStyles

        Public Sub New(name As String, spawnStyle As SpawnStyles)
            Me.Name = If(name, "")
            Me.SpawnStyle = spawnStyle
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>A print link a circuit prints when it completes and all terms of any one condition hold.</summary>
    <Serializable>
    Public Class CircuitPrintLink
        Public Property PrintLinkName As String = ""
        Public Property Conditions As New List(Of String)

        Public Sub New(printLinkName As String, conditions As List(Of String))
            Me.PrintLinkName = If(printLinkName, "")
            If conditions IsNot Nothing Then Me.Conditions = conditions
        End Sub

        Public Overrides Function ToString() As String
            Return PrintLinkName
        End Function
    End Class

    ''' <summary>A file template a circuit fills when it completes and all terms of any one condition hold.</summary>
    <Serializable>
    Public Class CircuitFileTemplate
        Public Property FileTemplateName As String = ""
        Public Property Conditions As New List(Of String)

        Public Sub New(fileTemplateName As String, conditions As List(Of String))
            Me.FileTemplateName = If(fileTemplateName, "")
            If conditions IsNot Nothing Then Me.Conditions = conditions
        End Sub

        Public Overrides Function ToString() As String
            Return FileTemplateName
        End Function
    End Class

End Namespace
