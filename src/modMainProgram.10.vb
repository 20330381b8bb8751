' Polls PLC tags on a timer tick and turns value changes into actions: sniffer-test updates, a
' customer-specific subzero sniffer pass/fail write, manual operations, video capture start and
' stop, and leak prompts. Leak prompts and operation prompts are serialized into a Response
' DataSet, wrapped again as a base64 GET /SendDirect message, and queued as requests to HMI
' clients. IssueOperationRequest also builds an on-the-fly sequence whose follow-up operation
' writes the prompt's answer back through a PROMPTREQUEST tag. Edge detection depends on
' LastTriggerValue fields kept on each operation and leak prompt between ticks, so the same
' objects must persist across calls.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Threading.Thread
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Reflection
Imports BeltadorComponents.IDeviceController
Imports DataservPLC.Device
Imports BeltadorPLC.SLC500
Imports DataservCycle
Imports AlveZa.Components.Communications.HTTP.Protocol
Imports AlveZa.[Global].Functions
Imports BeltadorCycle.Cycle
Imports BeltadorCommunications.TetraCOMM
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Communications.HTTP
Imports DataservComponents
Imports AlveZa.Components.Communications
Imports BeltadorEngerineerTools.BeltadorAdministration
Imports BeltadorEngerineerTools.BeltadorScheduledTasks
Imports System.ServiceProcess
Imports DataservPLC
Imports System.Threading
Imports System.Security.Principal
Imports System.Net.Mail
Imports Oracle.ManagedDataAccess.Client
Imports Newtonsoft.Json
Imports DocumentFormat.OpenXml.Drawing
Imports System.IO.Compression
Imports BeltadorEngerineerTools.BeltadorDataTransfer.Directory
Imports DataservWatchdog
Imports DataservOptionCodes
Imports BeltadorTranslation.TranslationHandler


Imports Timer = System.Timers.Timer
Imports InputSimulatorEx
Imports BeltadorEngerineerTools.BeltadorDataTransfer
Imports DataservLookup
Imports BeltadorEngerineerTools.BeltadorDataTransfer.Components
Imports DataservCommandLine
Imports DataservKeyComponent
Imports SerialPort = System.IO.Ports.SerialPort
Imports DataservSecurity

Imports BeltadorEngerineerTools.BeltadorDataTransfer.Transports.Ipc
Imports Autodiscovery = BeltadorAutoDiscovery
Imports DataservAutoDiscovery
Imports DataservComponents.SnifferTests
Imports BeltadorComponents.SnifferTests.Protocol.Data
Imports DataservComponents.SnifferTests.Data
Imports DataservAnalytics

#End Region

Partial Public Module modMainProgram
    ''' <summary>
    ''' These aliases return the AllDataserv collections themselves, so reads and writes through
    ''' either name affect the same data.
    ''' </summary>
    Public ReadOnly Property AllBeltadorClients As Components.Communications.ClientCollection
        Get
            Return AllDataservClients
        End Get
    End Property
    Public ReadOnly Property AllBeltadorRequests As Components.Communications.RequestCollection
        Get
            Return AllDataservRequests
        End Get
    End Property
    Public ReadOnly Property AllBeltadorSnifferTests As DataservComponents.SnifferTests.Data.SnifferTestDiskRepo
        Get
            Return AllDataservSnifferTests
        End Get
    End Property
    Public ReadOnly Property AllBeltadorLeakPrompts As DataservCycle.LeakPromptCollection
        Get
            Return AllDataservLeakPrompts
        End Get
    End Property
    Public ReadOnly Property AllBeltadorPromptRequests As DataservCycle.PromptRequestCollection
        Get
            Return AllDataservPromptRequests
        End Get
    End Property

    ''' <summary>
    ''' Timer handler. It runs each trigger family in a fixed order. Any exception is caught once
    ''' for the whole tick, so a failure in an earlier section skips the later sections until the
    ''' next tick.
    ''' </summary>
    Private Sub CheckManualOperationTriggers(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Stopping the timer prevents overlapping ticks while this pass runs. The Finally block
        ' restarts it on every exit path, including the Exit Sub below.
        BeltadorManualOperationTimer.Stop()

        Dim TriggerTagValue As Object
        Dim LeakPromptBurndown As Boolean
        Dim LpTrigger As Tag
        Dim LpTriggerTagValue As String

        Try
            ' The null check guards against a missing environment entry before its Value is read.
            If AllBeltadorEnvironmentItems("SnifferTestEnabled") IsNot Nothing AndAlso
               AllBeltadorEnvironmentItems("SnifferTestEnabled").Value = True Then
                For Each runningCycle As Cycle In AllRunningCycles
                    For Each runningCircuit As Circuit In runningCycle.RunningCircuits
                        ' Each running circuit's active recipe names its sniffer test through the
                        ' "SnifferTest" recipe table value. Only the first stored test whose
                        ' Recipe equals that value is refreshed from the tag list.
                        Dim recipeTableValue = runningCircuit.ActiveRecipe.RecipeTableValues.Item("SnifferTest")
                        Dim matchingTest = AllBeltadorSnifferTests.Values.FirstOrDefault(Function(x) x.Recipe = recipeTableValue)
                        If matchingTest IsNot Nothing Then
                            matchingTest.SetActualValues(AllBeltadorTaglist)
                            matchingTest.SetCurrentIndex(AllBeltadorTaglist)
                        End If
                    Next
                Next
            End If

            ' The BrinenexRecipeTest customization runs only when the first GBIP device reports
            ' InCycle and the retest tag reads 0.
            If CustomizationHandler.GetInstance().IsEnabled("BrinenexRecipeTest") Then
                Dim target_DoneTesting As Object = RegularExpression.Parse(BrineNexInficon_RetestTag, Nothing).Value
                If GbipDeviceCollection.Item(0).InCycle AndAlso target_DoneTesting = 0 Then
                    Dim target_SubzeroStepNumber As Object = RegularExpression.Parse(BrineNexInficon_StepNumberTag, Nothing).Value
                    Dim tag_CurrentPoint As Tag = RegularExpression.Parse("TAGGROUP::Inficon_Inficon 1::TAG::InficonIGuideCurrentPoint_Numeric", Nothing)
                    Dim tag_PassFail As Tag = RegularExpression.Parse(BrineNexInficon_PassFailTag, Nothing)
                    Dim target_NumberOfSniffs As Object = RegularExpression.Parse("TAGGROUP::Inficon_Inficon 1::TAG::InficonIGuideSniffPoints_Numeric", Nothing).Value
                    If tag_CurrentPoint IsNot Nothing AndAlso tag_PassFail IsNot Nothing Then
                        ' The pass/fail result is written only at a defined starting point. That
                        ' means the current point and the pass/fail tag are both 0, at least one
                        ' sniff point is configured, and the step number equals
                        ' BrineNexInficon_StepToBegin.
                        If tag_CurrentPoint.Value = 0 AndAlso tag_PassFail.Value = 0 AndAlso target_NumberOfSniffs > 0 AndAlso
        target_SubzeroStepNumber = BrineNexInficon_StepToBegin Then
                            Dim whatIsPassFail As Integer = modEngineCustomizations.IsSubzeroSnifferPass()
                            WriteSpecificTag(BrineNexInficon_PassFailTag, whatIsPassFail)
                            BrineNexInficon_TestPerformed = True
                        End If
                    End If
                ElseIf target_DoneTesting = 1 Then
                    ' This branch is reached when the retest tag reads 1, whether or not the
                    ' device is in cycle.
                    modEngineCustomizations.AppendTestToSubzeroXml()
                End If


            End If


            ' Only operations whose TriggerType is PLCValue are evaluated here. Other trigger
            ' types leave their LastTriggerValue untouched.
            For Each op As Sequence In AllBeltadorManualOperations
                For Each manualOperation As Operation In op.Operations
                    If manualOperation.TriggerType = Operation.TriggerTypes.PLCValue Then
                        'The trigger is a plc tag.  Get the tag
                        TriggerTagValue = RegularExpression.Parse(manualOperation.Trigger, Nothing)
                        ' If the trigger resolves to a Tag, its Value is compared. Any other
                        ' non-null result is compared as it is. A null result is logged and can
                        ' never fire.
                        If TypeOf TriggerTagValue Is Tag = True Then
                            TriggerTagValue = CType(TriggerTagValue, Tag).Value
                        Else
                            If TriggerTagValue IsNot Nothing Then
                            Else
                                'The trigger is not a tag and cannot be resolved
                                AllBeltadorLog.AddLogItem("The trigger '" & manualOperation.Trigger & "' in manual operation '" & manualOperation.Display & "does not resolve to a valid tag or value.", LogItem.DataservEvents.ManualOperationTriggerInvalid, LogLevel.Info)
                            End If
                        End If

                        ' A TriggerValue containing "::" is treated as an expression and resolved,
                        ' for example to a RecipeField whose Value is used. Otherwise it is
                        ' compared as a literal string.
                        Dim expectedPLCValue = If(manualOperation.TriggerValue.Contains("::"), RegularExpression.Parse(manualOperation.TriggerValue, Nothing), manualOperation.TriggerValue)
                        If expectedPLCValue IsNot Nothing Then
                            If TypeOf (expectedPLCValue) Is RecipeField Then expectedPLCValue = expectedPLCValue.Value


                            ' This is edge detection on string forms. With an expected value "1",
                            ' a last value "0" and a current value "1", the operation fires. On
                            ' the next tick the last value is "1", so it does not fire again until
                            ' the tag leaves "1" and returns.
                            If manualOperation.LastTriggerValue Is Nothing OrElse manualOperation.LastTriggerValue.ToString <> expectedPLCValue.ToString Then
                                'Trigger value changed - do we act on this?
                                If TriggerTagValue IsNot Nothing AndAlso TriggerTagValue.ToString = expectedPLCValue.ToString Then
                                    'Yes we do
                                    AllBeltadorLog.AddLogItem("Performing Manual Operation '" & manualOperation.Name & "'", LogItem.DataservEvents.ManualOperationInitiated, LogLevel.Info)

                                    Dim writeSucess As Boolean = False
                                    Dim writeResults As String = ""

                                    ' Parameter filling and prompt setup work on a deep copy, so
                                    ' the configured operation in AllBeltadorManualOperations
                                    ' keeps its original fields.
                                    Dim ops = CType(AlveZa.[Global].Functions.Clone(manualOperation), Operation) ' Make a copy of the operation in question
                                    ' If any plugin returns True, the whole handler exits. Later
                                    ' operations, video triggers and leak prompts are skipped for
                                    ' this tick, and LastTriggerValue of this operation is not
                                    ' updated, so it is evaluated again next tick.
                                    If BeltadorPlugin.PluginManager.Plugins.Any(Function(p) p.ModifyGeneratedManualOperation(ops, TryCast(Nothing, Cycle))) Then
                                        'run plugin at the start of the manual operation
                                        Exit Sub
                                    End If

                                    Select Case manualOperation.Type
                                        Case Operation.OperationType.DatabaseRead
                                            AllBeltadorLog.AddLogItem("The type '" & manualOperation.Type.ToString & "' has not been implemented for this type of usage.",
                                                LogItem.DataservEvents.ManualOperationTypeNotImplemented, LogLevel.Info)
                                        Case Operation.OperationType.DatabaseWrite
                                            AllBeltadorLog.AddLogItem("The type '" & manualOperation.Type.ToString & "' has not been implemented for this type of usage.",
                                                LogItem.DataservEvents.ManualOperationTypeNotImplemented, LogLevel.Info)
                                        Case Operation.OperationType.PLCRead
                                            AllBeltadorLog.AddLogItem("The type '" & manualOperation.Type.ToString & "' has not been implemented for this type of usage.",
                                                LogItem.DataservEvents.ManualOperationTypeNotImplemented, LogLevel.Info)
                                        Case Operation.OperationType.PLCWrite
                                            ' FillManualOperationParameters fills the copy before
                                            ' RunManualOperation_PLCWrite. Failures are reported
                                            ' through writeResults and only logged.
                                            FillManualOperationParameters(Nothing, ops)
                                            writeSucess = RunManualOperation_PLCWrite(writeResults, ops)
                                            If Not writeSucess Then AllBeltadorLog.AddLogItem(writeResults, LogItem.DataservEvents.ManualOperationFailed, LogLevel.Info)
                                        Case Operation.OperationType.Prompt_OK

                                        Case Operation.OperationType.PerformCustomAction
                                            ' The custom action receives the configured operation,
                                            ' not the copy.
                                            PerformCustomAction(manualOperation)
                                        Case Operation.OperationType.AnalogCalibration
                                            ' The copy is passed because IssueOperationRequest
                                            ' adds fields and spawn operations to the object it
                                            ' receives.
                                            IssueOperationRequest(ops)
                                    End Select
                                End If
                            End If
                        End If
                        'Record the last value of the trigger
                        manualOperation.LastTriggerValue = TriggerTagValue
                    End If
                Next
            Next

            'Video recording start trigger
            LeakPromptBurndown = False
            ' VideoTriggerTags and VideoTriggerValues are parallel lists matched by index. Entry i
            ' of one pairs with entry i of the other.
            For i = 0 To VideoTriggerTags.Count - 1
                Dim triggerTagPath = VideoTriggerTags(i)
                ' A path containing "::" is resolved first. The result is then used as the
                ' tag-list key.
                If triggerTagPath.Contains("::") Then triggerTagPath = RegularExpression.Parse(triggerTagPath, Nothing)
                Dim triggerTag As Tag = AllBeltadorTaglist.Tag(triggerTagPath)

                If triggerTag IsNot Nothing Then
                    Dim videoTagValue As Object = triggerTag.Value
                    If videoTagValue IsNot Nothing Then
                        Dim triggerValue As String = VideoTriggerValues(i)
                        If triggerValue.Contains("::") Then triggerValue = RegularExpression.Parse(triggerValue, Nothing)

                        ' String.Equals is ordinal and case-sensitive here, unlike the
                        ' case-insensitive leak prompt comparison below.
                        If videoTagValue.ToString.Equals(triggerValue) Then
                            LeakPromptBurndown = True
                            ' hitTag ends up holding the last matching path. It is only used in
                            ' the start and stop log messages.
                            hitTag = triggerTagPath
                        End If
                    End If
                End If

            Next

            'Video ending.
            If Capture.CaptureTimer Is Nothing Then
                ' Capture starts only when no capture timer exists and at least one video trigger
                ' matched this tick.
                If LeakPromptBurndown Then StartCapture()
            Else
                ' Recording stops only once no trigger matches, the capture is not networked and
                ' at least one frame has been recorded.
                If Not LeakPromptBurndown Then If Not Capture.Networked AndAlso Capture.frameCount > 0 Then EndCapture()
            End If

            LpTrigger = Nothing
            LpTriggerTagValue = ""

            'This is a leak prompt trigger
            For Each LP As LeakPrompt In AllBeltadorLeakPrompts
                For Each Cyc As Cycle In AllRunningCycles
                    For Each RunningCircuit As Circuit In Cyc.RunningCircuits
                        ' A leak prompt bound to a circuit name fires once for each running
                        ' circuit with that name, compared case-insensitively.
                        If RunningCircuit.Name.Equals(LP.Circuit, StringComparison.CurrentCultureIgnoreCase) Then
                            LpTrigger = AllBeltadorTaglist.Tag(LP.TriggerTag)
                            If LpTrigger IsNot Nothing AndAlso LpTrigger.Value IsNot Nothing Then
                                ' The trigger value is resolved with RegularExpression.Parse and
                                ' compared case-insensitively. It fires only when the current
                                ' value equals it and differs from the value seen last time.
                                LpTriggerTagValue = LpTrigger.Value.ToString
                                'Has the trigger tag changed?
                                If LpTriggerTagValue.Equals(RegularExpression.Parse(LP.TriggerValue, Nothing).ToString, StringComparison.CurrentCultureIgnoreCase) AndAlso
                                    Not LpTriggerTagValue.Equals(LP.LastTriggerValue, StringComparison.CurrentCultureIgnoreCase) Then
                                    'Trigger the leak prompt.
                                    Dim LPCopy As LeakPrompt
                                    ' A clone carries the circuit ID so that the shared configured
                                    ' prompt is not changed by the background send.
                                    LPCopy = AlveZa.[Global].Functions.Clone(LP)
                                    LPCopy.CircuitID = RunningCircuit.CircuitID
                                    ' The send runs on a worker task so that serialization and
                                    ' queuing do not hold up the polling tick.
                                    Task.Run(
                                Sub()
                                    IssueLeakPromptRequest(LPCopy)
                                End Sub)
                                End If

                                'Always update the last trigger value
                                LP.LastTriggerValue = LpTriggerTagValue
                            End If
                        End If
                    Next

                    'Check for the 'all other circuit option'
                    If LP.Circuit.Equals("AllCircuits", StringComparison.CurrentCultureIgnoreCase) Then
                        ' For "AllCircuits" the check is repeated once per running cycle. After
                        ' the first cycle records the value, later cycles in the same tick see no
                        ' change.
                        LpTrigger = AllBeltadorTaglist.Tag(LP.TriggerTag)
                        If LpTrigger IsNot Nothing AndAlso LpTrigger.Value IsNot Nothing Then
                            LpTriggerTagValue = LpTrigger.Value.ToString
                            'Has the trigger tag changed?
                            If LpTriggerTagValue.Equals(RegularExpression.Parse(LP.TriggerValue, Nothing).ToString, StringComparison.CurrentCultureIgnoreCase) AndAlso
                                Not LpTriggerTagValue.Equals(LP.LastTriggerValue, StringComparison.CurrentCultureIgnoreCase) Then
                                'Trigger the leak prompt.
                                Dim LPCopy As LeakPrompt
                                LPCopy = AlveZa.[Global].Functions.Clone(LP)
                                ' CircuitID becomes a comma-joined list of the cycle's running
                                ' circuits, using each Circuit's ToString through the CObj
                                ' conversion.
                                LPCopy.CircuitID = String.Join(",", (From c As Circuit In Cyc.RunningCircuits Select CObj(c)).ToArray)
                                Task.Run(
                                Sub()
                                    IssueLeakPromptRequest(LPCopy)
                                End Sub)
                            End If

                            'Always update the last trigger value
                            LP.LastTriggerValue = LpTriggerTagValue
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            ' Only the message and stack trace are logged. The tick simply ends, and the Finally
            ' block resumes polling.
            AllBeltadorLog.AddLogItem("Failure processing Manual Operation and Leak Prompt Triggers", LogItem.DataservEvents.ManualOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        Finally
            BeltadorManualOperationTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Invoke marshals the call onto the thread of BeltadorForm and blocks until it returns. Start
    ''' failures are caught inside the delegate, so they never reach the timer thread.
    ''' </summary>
    Public Sub StartCapture()
        BeltadorForm.Invoke(Sub()
                                Try
                                    Capture.Start(-1)
                                    Log.GetInstance.AddLogItem($"Video recording started for tag = {hitTag}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                Catch ex As Exception
                                    Log.GetInstance.AddLogItem("Video recording could not start.", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)
                                End Try
                            End Sub)
    End Sub

    ''' <summary>
    ''' There is no Try here, so an exception from Capture.Stop passes back through Invoke. When
    ''' called from the timer handler, it is caught by that handler's Catch block.
    ''' </summary>
    Public Sub EndCapture()
        BeltadorForm.Invoke(Sub()
                                Capture.Stop("")
                                Log.GetInstance.AddLogItem($"Video recording finished for tag = {hitTag}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            End Sub)

    End Sub

    ''' <summary>
    ''' Issues a request to the application's HMI
    ''' </summary>
    Public Sub IssueLeakPromptRequest(LP As Object, Optional SpecificClient As Client = Nothing)
        'Make a note that we have requested this data
        AllBeltadorLog.AddLogItem("Issue Prompt Request Hit.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        'Serialize the leak prompt to send
        Dim LPData As String = SerializeToBase64(LP)

        'Prepare the request message (response message, technically)
        Dim Message As System.Data.DataSet = New System.Data.DataSet
        ' The schema defines a single Response table whose columns describe the payload: the
        ' original request, GUID, status, object class and version, base64 object data and a
        ' compressed flag.
        Message.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""BeltaDor_Response"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Response"">          <xs:complexType>            <xs:sequence>              <xs:element name=""OriginalRequest"" type=""xs:string"" />              <xs:element name=""RequestGUID"" type=""xs:string"" />              <xs:element name=""ResponseStatus"" type=""xs:int"" />              <xs:element name=""ObjectClass"" type=""xs:string"" nillable=""true"" />              <xs:element name=""ObjectVersion"" type=""xs:decimal"" nillable=""true"" />              <xs:element name=""ObjectData"" type=""xs:string"" />              <xs:element name=""ObjectCompressed"" type=""xs:boolean"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Dim MsgRow As DataRow = Message.Tables("Response").NewRow
        MsgRow.Item("OriginalRequest") = "N/A"
        MsgRow.Item("RequestGUID") = ""
        ' ResponseStatus 1 and an empty RequestGUID mark this as an unsolicited push rather than a
        ' reply to a client request.
        MsgRow.Item("ResponseStatus") = 1
        MsgRow.Item("ObjectClass") = "AlveZa.BeltadorCycle.LeakPrompt"
        MsgRow.Item("ObjectData") = LPData
        MsgRow.Item("ObjectCompressed") = False
        Message.Tables("Response").Rows.Add(MsgRow)

        'Prepare the response
        Dim Clients As List(Of Client) = New List(Of Client)

        Dim dispositionString As String = "NOTHING"
        ' A client whose socket is already disposed throws when its endpoint is read. It is then
        ' treated as absent, and the prompt is broadcast to all HMI clients instead.
        Try
            If SpecificClient IsNot Nothing Then dispositionString = SpecificClient.Socket.RemoteEndPoint.ToString()
        Catch ex As ObjectDisposedException
            dispositionString = "NOTHING"
        End Try

        If SpecificClient IsNot Nothing AndAlso dispositionString <> "NOTHING" Then
            'We have a single, given client to contact

            'Add it to the list
            Clients.Add(SpecificClient)

        Else
            'Broadcasting to every HMI display

            'Build a list of HMI display clients
            For Each Client As Client In AllBeltadorClients
                If Client.Type = Client.ClientType.HMI Then
                    'Send to the HMI
                    Clients.Add(Client)
                End If
            Next
        End If

        ' The whole DataSet is base64-serialized a second time and sent as the Message query value
        ' of a GET /SendDirect request.
        Dim sData As String = "GET /SendDirect?Message=" & SerializeToBase64(Message)
        Dim bData As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)
        For Each c In Clients
            Try
                AllBeltadorLog.AddLogItem("Sending LeakPrompt Request To '" & c.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ' One Request is queued for each target client, all sharing the same byte array.
                AllBeltadorRequests.Add(New Components.Communications.Request(c, bData, Request.PostContentTypes.IsGetNotPost), True)
            Catch ex As ObjectDisposedException
                ' A client whose socket is already disposed is skipped.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Issues a request to the application's HMI
    ''' </summary>
    Public Sub IssueOperationRequest(op As Operation, Optional SpecificClient As Client = Nothing)
        ' A CommandGUID means the HMI's answer must be captured. The GUID must parse with
        ' Guid.Parse, otherwise a FormatException leaves this method before anything is sent.
        If Not op.CommandGUID.Equals(String.Empty) Then

            ' The PromptRequest is registered under the command GUID, so an answer arriving for
            ' that GUID can be matched to this prompt.
            Dim newPromptRequest As New PromptRequest(Nothing, Nothing, DateTime.Now, Guid.Parse(op.CommandGUID))
            Dim seq As Sequence = New Sequence("Prompt " & Now.Ticks.ToString & " for original request " & op.CommandGUID)
            ' The Result and User output fields are added to the operation before it is
            ' serialized, so the HMI receives a form that asks for both.
            Dim operationFieldResult = New OperationField("Result", "Result", OperationField.OperationFieldDirection.Output, "", "Result", True, "Result", GetType(Integer))
            op.OperationFields.Add(operationFieldResult)
            Dim operationFieldUser = New OperationField("User", "User", OperationField.OperationFieldDirection.Output, "", "User", True, "User", GetType(String))
            op.OperationFields.Add(operationFieldUser)

            ' Both operations are marked OnTheFly. The answer operation has the ParentOperation
            ' trigger type, and the SpawnOperation with the same name appears to link it to op.
            op.OnTheFly = True
            Dim answerSpawn = New SpawnOperation("Answer " & op.CommandGUID, "", "", "")
            op.SpawnOperations.Add(answerSpawn)
            Dim resultOperation As New Operation("Answer " & op.CommandGUID, Operation.OperationType.PLCWrite, op.Display, Operation.TriggerTypes.ParentOperation, "", Nothing, "", Prompt.PromptTypes.Information, "")
            resultOperation.OnTheFly = True
            ' The answer is written to the PROMPTREQUEST tag for this GUID. Its User and Result
            ' input fields read from that same path.
            resultOperation.WriteTags = {"PROMPTREQUEST::" & op.CommandGUID}
            Dim OperationFieldUser2 = New OperationField("User", "PROMPTREQUEST::" & op.CommandGUID, OperationField.OperationFieldDirection.Input, "", "The Prompt User", True, "User", GetType(String))
            resultOperation.OperationFields.Add(OperationFieldUser2)
            Dim OperationFieldValue = New OperationField("Result", "PROMPTREQUEST::" & op.CommandGUID, OperationField.OperationFieldDirection.Input, "", "The Prompt Result", True, "Result", GetType(Integer))
            resultOperation.OperationFields.Add(OperationFieldValue)
            ' The generated sequence is added to AllBeltadorManualOperations. The timer handler
            ' then iterates it too, but the handler only acts on PLCValue triggers.
            seq.Operations.Add(op)
            seq.Operations.Add(resultOperation)
            AllBeltadorPromptRequests.Add(newPromptRequest)
            AllBeltadorManualOperations.Add(seq)
            ' The operation runs in the background, so this method continues straight on to
            ' broadcasting the prompt.
            Task.Run(Function() Ultimate_Run_BeltadorOperation(op, Nothing, seq))
        End If

        'Make a note that we have requested this data
        AllBeltadorLog.AddLogItem("Issue Prompt Request Hit.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        'Serialize the operation to send
        Dim OpData As String = SerializeToBase64(op)

        'Prepare the request message (response message, technically)
        Dim Message As System.Data.DataSet = New System.Data.DataSet
        Message.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""BeltaDor_Response"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Response"">          <xs:complexType>            <xs:sequence>              <xs:element name=""OriginalRequest"" type=""xs:string"" />              <xs:element name=""RequestGUID"" type=""xs:string"" />              <xs:element name=""ResponseStatus"" type=""xs:int"" />              <xs:element name=""ObjectClass"" type=""xs:string"" nillable=""true"" />              <xs:element name=""ObjectVersion"" type=""xs:decimal"" nillable=""true"" />              <xs:element name=""ObjectData"" type=""xs:string"" />              <xs:element name=""ObjectCompressed"" type=""xs:boolean"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Dim MsgRow As DataRow = Message.Tables("Response").NewRow
        MsgRow.Item("OriginalRequest") = "N/A"
        MsgRow.Item("RequestGUID") = ""
        MsgRow.Item("ResponseStatus") = 1
        MsgRow.Item("ObjectClass") = "AlveZa.Operation"
        MsgRow.Item("ObjectData") = OpData
        MsgRow.Item("ObjectCompressed") = False
        Message.Tables("Response").Rows.Add(MsgRow)

        'Prepare the response
        Dim Clients As List(Of Client) = New List(Of Client)

        ' Unlike IssueLeakPromptRequest, a given client is used here without first checking its
        ' socket. A disposed socket is caught per client in the send loop.
        If SpecificClient IsNot Nothing Then
            'We have a single, given client to contact

            'Add it to the list
            Clients.Add(SpecificClient)

        Else
            'Broadcasting to every HMI display

            'Build a list of HMI display clients
            For Each Client As Client In AllBeltadorClients
                If Client.Type = Client.ClientType.HMI Then
                    'Send to the HMI
                    Clients.Add(Client)
                End If
            Next
        End If

        Dim sData As String = "GET /SendDirect?Message=" & SerializeToBase64(Message)
        Dim bData As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)

        ' A client whose socket is disposed is skipped without falling back to a broadcast, so a
        ' single given client may receive nothing.
        For Each c In Clients
            Try
                AllBeltadorLog.AddLogItem("Sending Operation Prompt Request To '" & c.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                AllBeltadorRequests.Add(New Components.Communications.Request(c, bData, Request.PostContentTypes.IsGetNotPost), True)
            Catch ex As ObjectDisposedException
                ' A client whose socket is already disposed is skipped.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends the operation by name as a bare GET request through RequestController, using
    ''' DummyClient as the sender.
    ''' </summary>
    Public Sub IssueOperationPromptRequest(op As Operation, Optional SpecificClient As Client = Nothing)

        Dim Clients As List(Of Client) = New List(Of Client)

        If SpecificClient IsNot Nothing Then
            'We have a single, given client to contact

            'Add it to the list
            Clients.Add(SpecificClient)

        Else
            'Broadcasting to every HMI display

            'Build a list of HMI display clients
            For Each Client As Client In AllBeltadorClients
                If Client.Type = Client.ClientType.HMI Then
                    'Send to the HMI
                    Clients.Add(Client)
                End If
            Next
        End If
        ' The request path is just the operation name with an empty query, for example "GET
        ' /Calibrate?" for an operation named Calibrate.
        Dim sData As String = String.Format("GET /{0}?", op.Name)
        Dim bdata As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)
        Dim req = New Request(DummyClient, bdata, Request.PostContentTypes.IsGetNotPost)

        ' Only DummyClient and this request are handed to RequestController. The Clients list
        ' built above is not passed to it.
        RequestController.AddRequest(DummyClient, req)
    End Sub

End Module
