Imports System.Collections.Concurrent
Imports DataservComponents
Imports DataservCustomizations
Imports DataservCycle
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Tags.Tag
Imports AlveZa.Global
Imports DataservEnvironment
Imports DataservLog
Imports BeltadorManualOperations
Imports DataservNeighborhood
Imports DataservOptionCodes
Imports DataservPlugin
Imports BeltadorTag
Imports DataservTranslation
Imports DataservWatchdog
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports ParallelExtensionsExtras
Imports System.Reflection
Imports System.Text
Imports System.Threading


Partial Module modResponse

#Region "Watchdog"
    ''' <summary>
    ''' Decides whether any selected row of dtEval satisfies every condition in the criterion text.
    ''' It picks the rows, then turns the text into a list of name/operator/value parameters, then
    ''' returns True at the first row that passes all of them. For example, "NOTEXISTS LAST WHERE
    ''' STATUS=OK VAL(QTY)&gt;5" reduces to "STATUS=OK VAL(QTY)&gt;5" and yields two parameters. The
    ''' NOT form is reduced to the same test, so this function's result is not negated here.
    ''' </summary>
    Function ParseExistsCriterion(ByVal dtEval As DataTable, ByVal watchdogCriterion As WatchdogCriterion, ByVal loc As Location, ByVal myScanItems As ScanItemCollection) As Boolean
        Dim envLog As DataservEnvironmentItem = AllBeltadorEnvironmentItems("WatchdogEvaluationDebugLog")
        ' Debug logging is on only when the environment item exists and its value is True or -1.
        Dim doDebug As Boolean = (envLog IsNot Nothing AndAlso (envLog.Value = True OrElse envLog.Value = -1))
        Dim drEvals() As DataRow
        ' FIRST and LAST look at a single row, so dtEval must hold at least one row for these
        ' forms. Any other prefix, such as ANY, evaluates every row in table order.
        If watchdogCriterion.Criterion.ToUpper.StartsWith("EXISTS FIRST") OrElse watchdogCriterion.Criterion.ToUpper.StartsWith("NOTEXISTS FIRST") Then
            ReDim drEvals(0)
            drEvals(0) = dtEval.Rows(0)
        ElseIf watchdogCriterion.Criterion.ToUpper.StartsWith("EXISTS LAST") OrElse watchdogCriterion.Criterion.ToUpper.StartsWith("NOTEXISTS LAST") Then
            ReDim drEvals(0)
            drEvals(0) = dtEval.Rows(dtEval.Rows.Count - 1)
        Else
            drEvals = dtEval.Select()
        End If
        ' Everything after this point works on upper-cased text, so parameter names and values are
        ' upper-cased too. The prefix removals run from the most specific to the bare "EXISTS ",
        ' so "EXISTS FIRST " is stripped whole rather than leaving "FIRST " behind.
        Dim sCriterion As String = watchdogCriterion.Criterion.ToUpper()
        sCriterion = Replace(sCriterion, "NOTEXISTS", "EXISTS")
        sCriterion = Replace(sCriterion, "EXISTS ANY ", "")
        sCriterion = Replace(sCriterion, "EXISTS FIRST ", "")
        sCriterion = Replace(sCriterion, "EXISTS LAST ", "")
        sCriterion = Replace(sCriterion, "EXISTS ", "")
        sCriterion = Replace(sCriterion, "WHERE ", "")
        ' Each space-separated token becomes one parameter, and the parameters are combined as
        ' AND. Every token must contain an operator, because element 1 of the split is read
        ' unconditionally.
        Dim sParameterSplit() As String = Split(sCriterion, " ")
        Dim sThesePs As New ParameterCollection
        For j As Integer = 0 To sParameterSplit.Length - 1
            Dim sPSplit() As String = New String() {sParameterSplit(j)}
            Dim sEvalOperator As String = ""
            ' The operator is the first of =, !, < or > found in this order. A token such as
            ' "A<=5" therefore splits on "=" into "A<" and "5".
            If sParameterSplit(j).Contains("=") Then
                sEvalOperator = "="
                sPSplit = Split(sParameterSplit(j), "=")
            ElseIf sParameterSplit(j).Contains("!") Then
                sEvalOperator = "!"
                sPSplit = Split(sParameterSplit(j), "!")
            ElseIf sParameterSplit(j).Contains("<") Then
                sEvalOperator = "<"
                sPSplit = Split(sParameterSplit(j), "<")
            ElseIf sParameterSplit(j).Contains(">") Then
                sEvalOperator = ">"
                sPSplit = Split(sParameterSplit(j), ">")
            End If
            Dim sPName As String = sPSplit(0)
            Dim sPValue As String = sPSplit(1)
            ' Mid removes the leading "VAL(" and the closing parenthesis. For example, "VAL(QTY)"
            ' has 8 characters, and Mid(…, 5, 3) gives "QTY". This stripped name is used only for
            ' the parameter description; the stored name keeps the VAL( prefix so that the row
            ' loop can detect it.
            If sPName.ToUpper.StartsWith("VAL(") Then
                sPName = Mid(sPName, 5, sPName.Length - 5)
            End If
            ' A VAL( wrapper on the value side is removed the same way, and the stripped value is
            ' what gets stored.
            If sPValue.ToUpper.StartsWith("VAL(") Then
                sPValue = Mid(sPValue, 5, sPValue.Length - 5)
            End If
            If doDebug = True Then
                AllBeltadorLog.AddLogItem("Evaluating " & sPSplit(0) & ", " & sPSplit(1), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            End If

            ' Placeholders of the form %%NAME%% are replaced with the matching scan item's current
            ' value. Once a replacement happens, the whole value is upper-cased first, including
            ' text outside the placeholder.
            For Each item As ScanItem In myScanItems
                If sPValue.ToUpper.Contains("%%" & item.Name.ToUpper & "%%") Then
                    sPValue = Replace(sPValue.ToUpper, "%%" & item.Name.ToUpper & "%%", item.Value)
                End If
            Next
            ' The raw left-hand text is used as the parameter name, so VAL( survives here; the
            ' operator travels in EvalOperator for the row loop.
            sThesePs.Add(New Parameter(sPSplit(0), "Parameter " & sPName, sPValue, sEvalOperator, ParameterDirection.Input, GetType(String)))
        Next
        ' A row passes only when no parameter sets tempFail. An empty row set, which is possible
        ' under ANY, falls straight through to False.
        For Each row As DataRow In drEvals
            ' The second we find one that doses not match, we are done. 
            Dim tempFail As Boolean = False
            For Each Parameter As Parameter In sThesePs
                ' For a VAL( parameter, the column is looked up by the stripped name and compared
                ' numerically. The criterion value is the first argument and the row value the
                ' second. For example, VAL(QTY)>5 on a row with QTY=3 calls
                ' StringNumericCompare("5","3",">"), which gives True, so the row passes.
                Dim isValParameter As Boolean = Parameter.Name.ToUpper.StartsWith("VAL(")
                Dim sPName As String = If(isValParameter, Mid(Parameter.Name, 5, Parameter.Name.Length - 5), Parameter.Name)
                Dim sThisP As String = row(sPName).ToString
                If isValParameter Then
                    If StringNumericCompare(Parameter.Value.ToString, sThisP, Parameter.EvalOperator) = False Then
                        tempFail = True
                        Exit For
                    End If
                Else
                    ' Plain parameters compare trimmed text for = and !. For < and >, tempFail
                    ' takes the numeric comparison result directly. An unknown operator never
                    ' fails the row.
                    Select Case Parameter.EvalOperator
                        Case "="
                            tempFail = (Trim(Parameter.Value.ToString) <> Trim(sThisP))
                        Case "!"
                            tempFail = (Trim(Parameter.Value.ToString) = Trim(sThisP))
                        Case "<", ">"
                            tempFail = StringNumericCompare(Parameter.Value.ToString, sThisP, Parameter.EvalOperator)
                        Case Else
                            tempFail = False
                    End Select
                    If tempFail = False Then
                        If doDebug = True Then
                            AllBeltadorLog.AddLogItem("Failed Evaluating " & Parameter.Value.ToString & " " & Parameter.EvalOperator & " " & sThisP, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        End If
                    End If
                    If tempFail = True Then
                        Exit For
                    End If
                End If
            Next
            If tempFail = False Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Compares two strings as Doubles using the given operator. It returns False when either
    ''' string is not numeric, when parsing throws, or when the operator is none of =, !, &lt; or
    ''' &gt;.
    ''' </summary>
    Private Function StringNumericCompare(ByVal sString1 As String, ByVal sString2 As String, Optional evalOperator As String = "=") As Boolean

        ' IsNumeric accepts some forms that Double.Parse can reject, so the Try below still guards
        ' the parse.
        If Not IsNumeric(sString1) OrElse Not IsNumeric(sString2) Then
            Return False
        End If
        Try
            Select Case evalOperator
                Case "="
                    Return (Double.Parse(sString1) = Double.Parse(sString2))
                Case "!"
                    Return Not (Double.Parse(sString1) = Double.Parse(sString2))
                Case "<"
                    Return (Double.Parse(sString1) < Double.Parse(sString2))
                Case ">"
                    Return (Double.Parse(sString1) > Double.Parse(sString2))
            End Select
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Could not parse " & sString1 & " or " & sString2, LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
            Return False
        End Try
        Return False
    End Function
#End Region

#Region "Prompt For User Input"
    ''' <summary>
    ''' Builds and registers a two-step manual operation for a user prompt, then sends the prompt
    ''' operation to a client. The returned task yields the PromptRequest at once; it does not wait
    ''' for the user's answer, which arrives later through the PROMPTREQUEST tag written by the
    ''' answer step.
    ''' </summary>
    Public Function PromptForUserInput(ByVal myRequest As AlveZa.Components.Communications.Request, ByVal myCycle As BeltadorCycle.Cycle, ByVal sMessage As String, Optional ByVal promptType As Prompt.PromptTypes = Prompt.PromptTypes.YesNo) As Task(Of BeltadorCycle.PromptRequest)
        ' The new GUID ties together the prompt, the answer operation, its write tag and the
        ' registered PromptRequest.
        Dim prRequest As New PromptRequest(myRequest, myCycle, DateTime.Now, Guid.NewGuid)
        Dim sequence As New Sequence("Prompt " & Now.Ticks.ToString & " for original request " & myRequest.GUID.ToString)
        ' The prompt is triggered by the literal 1, so it fires as soon as it is run. Its Result
        ' and User output fields carry the user's choice and identity to the spawned answer step.
        Dim mo As New Operation("Prompt " & prRequest.GUID.ToString, Operation.OperationType.Prompt_OK, sMessage, Operation.TriggerTypes.PLCValue, "LITERAL::1", "1", sMessage, promptType, "")
        Dim ofResult As New OperationField("Result", "Result", OperationField.OperationFieldDirection.Output, "", "Result", True, "Result", GetType(Integer))
        Dim ofUser As New OperationField("User", "User", OperationField.OperationFieldDirection.Output, "", "User", True, "User", GetType(String))
        mo.OperationFields.Add(ofResult)
        mo.OperationFields.Add(ofUser)
        mo.OnTheFly = True
        ' The spawn name must equal the answer operation's name below, because that is how the
        ' prompt's completion starts the answer.
        mo.SpawnOperations.Add(New SpawnOperation("Answer " & prRequest.GUID.ToString, "", "", ""))
        ' The answer step writes the User and Result inputs to the PROMPTREQUEST::<guid> tag,
        ' which is the link back to the PromptRequest registered below.
        Dim moAnswer As New Operation("Answer " & prRequest.GUID.ToString, Operation.OperationType.PLCWrite, sMessage, Operation.TriggerTypes.ParentOperation, "", Nothing, "", Prompt.PromptTypes.Information, "")
        moAnswer.OnTheFly = True
        moAnswer.WriteTags = {"PROMPTREQUEST::" & prRequest.GUID.ToString}
        Dim ofUserAnswer As New OperationField("User", "PROMPTREQUEST::" & prRequest.GUID.ToString, OperationField.OperationFieldDirection.Input, "", "The Prompt User", True, "User", GetType(String))
        moAnswer.OperationFields.Add(ofUserAnswer)
        Dim ofResultAnswer As New OperationField("Result", "PROMPTREQUEST::" & prRequest.GUID.ToString, OperationField.OperationFieldDirection.Input, "", "The Prompt Result", True, "Result", GetType(Integer))
        moAnswer.OperationFields.Add(ofResultAnswer)
        sequence.Operations.Add(mo)
        sequence.Operations.Add(moAnswer)
        ' Both the request and the sequence are registered before anything is sent, so an answer
        ' cannot arrive for an unknown GUID.
        AllBeltadorPromptRequests.Add(prRequest)
        AllBeltadorManualOperations.Add(sequence)
        ' An internally raised request from DummyClient has no client to answer. The operation is
        ' therefore wrapped in a Response dataset row and pushed to HMI clients instead.
        If myRequest.Client Is DummyClient Then
            Dim sObjectData As String = AlveZa.Global.Functions.SerializeToBase64(mo)
            Dim dsReturn As DataSet = CreateResponseDataSet()
            Dim drNew As DataRow = dsReturn.Tables("Response").NewRow
            drNew.Item("OriginalRequest") = "N/A"
            drNew.Item("RequestGUID") = ""
            drNew.Item("ResponseStatus") = 1
            drNew.Item("ObjectClass") = "AlveZa.Operation"
            drNew.Item("ObjectData") = sObjectData
            drNew.Item("ObjectCompressed") = False
            dsReturn.Tables("Response").Rows.Add(drNew)
            Dim lClients As New List(Of Components.Communications.Client)
            ' This polls every 50 ms and blocks the calling thread until at least one HMI client
            ' is connected. The list is built from a snapshot, so clients that connect afterwards
            ' are not included.
            While lClients.Count = 0
                For Each client As Components.Communications.Client In AllBeltadorClients.Snapshot
                    If client.Type = Components.Communications.Client.ClientType.HMI Then
                        lClients.Add(client)
                    End If
                Next
                Threading.Thread.Sleep(50)
            End While
            ' The serialized dataset is carried as a GET SendDirect message and queued as a new
            ' request once per HMI client, all sharing the same bytes.
            Dim sRequest As String = "GET /SendDirect?Message=" & AlveZa.Global.Functions.SerializeToBase64(dsReturn)
            Dim postAsBytes() As Byte = Encoding.UTF8.GetBytes(sRequest)
            For Each hmiClient As Components.Communications.Client In lClients
                Try
                    AllBeltadorLog.AddLogItem("Sending Operation Prompt Request To '" & hmiClient.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    AllBeltadorRequests.Add(New AlveZa.Components.Communications.Request(hmiClient, postAsBytes, AlveZa.Components.Communications.Request.PostContentTypes.IsGetNotPost), True)
                Catch ex As ObjectDisposedException
                    ' A client whose socket is already disposed is skipped.
                End Try
            Next
        Else
            ' A real client receives the serialized operation as the direct response to its own
            ' request.
            RespondSerializedObject(myRequest, AlveZa.Global.Functions.SerializeToBase64(mo), mo.GetType.ToString, "1.0", False)
        End If
        Return Task.Run(Function() prRequest)
    End Function
#End Region

#Region "Prompt For User Input Scan Items"
    ''' <summary>
    ''' Shifts each scan item's value history through the SpecialStreams tags
    ''' RunningCycle.&lt;cycle&gt;.SCANITEM.&lt;name&gt;_1 to _10, newest first. Any tag that is
    ''' missing is created on demand.
    ''' </summary>
    Private Sub UpdateLast10ScanItems(ByVal sCycleName As String, ByVal myScanItems As ScanItemCollection)
        For Each item As ScanItem In myScanItems
            ' The copy runs from 9 down to 1 so that each slot is copied before it is overwritten.
            ' For example, _9 moves to _10 first, and _1 moves to _2 last. The old _10 value is
            ' dropped.
            For i As Integer = 9 To 1 Step -1
                Dim sTFrom As String = "RunningCycle." & sCycleName & ".SCANITEM." & item.Name & "_" & i.ToString
                Dim tTFrom As Tag = AllBeltadorTagList.Tag("TAGGROUP::SpecialStreams::TAG::" & sTFrom)
                Dim sTTo As String = "RunningCycle." & sCycleName & ".SCANITEM." & item.Name & "_" & (i + 1).ToString
                Dim tTTo As Tag = AllBeltadorTagList.Tag("TAGGROUP::SpecialStreams::TAG::" & sTTo)
                If tTFrom Is Nothing Then
                    ' New history slots start at "N/A". If the SpecialStreams group is absent, the
                    ' tag is not added, but the local object still takes part in the copy.
                    tTFrom = New Tag(sTFrom, "SpecialStreams", "N/A", Tag_Type.Special, "-1", "", Nothing)
                    tTFrom.Value = "N/A"
                    AllBeltadorTagList.TagGroups("SpecialStreams")?.Tags.Add(tTFrom)
                End If
                If tTTo Is Nothing Then
                    tTTo = New Tag(sTTo, "SpecialStreams", "N/A", Tag_Type.Special, "-1", "", Nothing)
                    tTTo.Value = "N/A"
                    AllBeltadorTagList.TagGroups("SpecialStreams")?.Tags.Add(tTTo)
                End If
                tTTo.Value = tTFrom.Value
            Next
            ' Slot _1 then receives the scan item's current value, completing the shift.
            Dim sT_1 As String = "RunningCycle." & sCycleName & ".SCANITEM." & item.Name & "_" & "1"
            Dim tT_1 As Tag = AllBeltadorTagList.Tag("TAGGROUP::SpecialStreams::TAG::" & sT_1)
            If tT_1 Is Nothing Then
                tT_1 = New Tag(sT_1, "SpecialStreams", "N/A", Tag_Type.Special, "-1", "", Nothing)
                AllBeltadorTagList.TagGroups("SpecialStreams")?.Tags.Add(tT_1)
            End If
            tT_1.Value = item.Value
        Next

    End Sub

    ''' <summary>
    ''' Validates each scan item's source as a single VAR command and collects its variable name and
    ''' display text. It then either fires the machine streams or reads the variables
    ''' asynchronously. A task result of False means the early exit was taken or validation failed;
    ''' in either case nothing is fired.
    ''' </summary>
    Private Function GetVariableIncommingScanItems(ByVal myRequest As AlveZa.Components.Communications.Request, ByVal Cycle As BeltadorCycle.Cycle, ByVal ScanItems As ScanItemCollection, ByVal Recipes As BeltadorCycle.RecipeCollection, ByVal cts As System.Threading.CancellationTokenSource, Optional early As Boolean = False) As Task(Of Boolean)
        Return Task.Run(Async Function()
                            If early = True Then
                                Return False
                            End If
                            Dim sVariableSources As New List(Of String)
                            Dim sVariableDisplays As New List(Of String)
                            Dim sMessage As String

                            ' ParseControlStream may return no commands, in which case the item
                            ' adds nothing. More than one command, or a command not starting with
                            ' VAR, aborts the whole task.
                            For Each thisScanItem In ScanItems.ToList
                                Dim sources = parSTRM.ParseControlStream(thisScanItem.Source)
                                For Each scanCommand In sources
                                    ' sources should only have 1 item.
                                    If sources.Count > 1 Then
                                        modMainProgram.AllBeltadorLog.AddLogItem("Invalid number of beltadorSRC provided for runtime variable.", LogItem.DataservEvents.GenericLoggedError, LogLevel.Normal)
                                        Return False
                                    End If
                                    If Not scanCommand.ToUpper.StartsWith("VAR") Then
                                        modMainProgram.AllBeltadorLog.AddLogItem("Invalid beltadorILVCYCLE source for runtime variable.", LogItem.DataservEvents.GenericLoggedError, LogLevel.Normal)
                                        Return False
                                    End If
                                    ' Part 0 is the command itself and part 1 is an optional
                                    ' display name. For example, "VAR,Lot Number" displays "Lot
                                    ' Number", while "VAR," falls back to "VAR".
                                    Dim sParts() As String = scanCommand.Split(",")
                                    If sParts.Length < 2 Then
                                        modMainProgram.AllBeltadorLog.AddLogItem("Invalid beltadorILVCYCLE command for runtime variable.", LogItem.DataservEvents.GenericLoggedError, LogLevel.Normal)
                                        Return False
                                    End If
                                    ' Sources and displays are appended together, so equal indexes
                                    ' describe the same variable.
                                    sVariableSources.Add(thisScanItem.VariableName)
                                    If Not String.IsNullOrEmpty(sParts(1)) Then
                                        sVariableDisplays.Add(sParts(1))
                                    Else
                                        sVariableDisplays.Add(sParts(0))
                                    End If
                                    thisScanItem.SetScanItemOrScanCommand(scanCommand)
                                    sMessage = "Enter New '" & If(Not String.IsNullOrEmpty(thisScanItem.ScanCommand), thisScanItem.ScanCommand.Split(",")(0), thisScanItem.Name) & "' Value"
                                Next
                            Next

                            ' The first cycle after a reset only fires the streams and clears the
                            ' flag. Variables are not read in that pass.
                            If Cycle.AlertReadResult = True Then
                                Cycle.AlertReadResult = False
                                AllBeltadorLog.AddLogItem("Reading Result from first cycle after Reset for cycle: " & Cycle.Name, LogItem.DataservEvents.Checkpoint, Cycle.Machine.Name, Cycle.Name, LogLevel.Info)
                                Cycle.Machine.FireStreams(Cycle)
                            Else
                                ' Variables are read only when at least one was collected; without
                                ' any, the streams fire directly. A failed read empties the
                                ' collected list, but the task still reports True.
                                If sVariableSources.Count > 0 Then
                                    Dim tRead As Task(Of Boolean) = VariableIncommingScanItemsAsync(Cycle, sVariableSources, Recipes, "N/A", cts.Token, Cycle.Machine.Name)
                                    Await tRead
                                    If tRead.Result = False Then
                                        sVariableSources.Clear()
                                    End If
                                Else
                                    Cycle.Machine.FireStreams(Cycle)
                                End If
                            End If
                            AllBeltadorLog.AddLogItem("Finished Continue for: " & Cycle.Name, LogItem.DataservEvents.Checkpoint, Cycle.Machine.Name, Cycle.Name, LogLevel.Info)
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' Builds a prompt whose fields are one input/output pair per variable, for entering additional
    ''' scan items. The answer step writes each entered value to
    ''' PROMPTREQUEST::&lt;guid&gt;::DICTIONARY::&lt;variable&gt;. VariableDisplays must be at least
    ''' as long as VariableSources, because both are read by the same index.
    ''' </summary>
    Private Function PromptForUserInput_ScanItems(ByVal myRequest As AlveZa.Components.Communications.Request, ByVal myCycle As BeltadorCycle.Cycle, ByVal VariableSources As List(Of String), ByVal VariableDisplays As List(Of String), ByVal sMessage As String) As Task(Of BeltadorCycle.PromptRequest)
        Dim prRequest As New PromptRequest(myRequest, myCycle, DateTime.Now, Guid.NewGuid)
        Dim sequence As New Sequence("Prompt " & Now.Ticks.ToString & " for original request " & myRequest.GUID.ToString)
        Dim mo As New Operation("Prompt " & prRequest.GUID.ToString, Operation.OperationType.Prompt_OK, "Enter Additional Scan Items", Operation.TriggerTypes.PLCValue, "LITERAL::1", "1", "Enter Additional Scan Items", Prompt.PromptTypes.Operation, "")
        For i As Integer = 0 To VariableSources.Count - 1
            mo.OperationFields.Add(New OperationField(VariableSources(i), VariableSources(i), OperationField.OperationFieldDirection.Input, "", VariableDisplays(i), True, VariableSources(i), GetType(String)))
            mo.OperationFields.Add(New OperationField(VariableSources(i), VariableSources(i), OperationField.OperationFieldDirection.Output, "", VariableDisplays(i), True, VariableSources(i), GetType(String)))
        Next
        mo.OnTheFly = True
        mo.SpawnOperations.Add(New SpawnOperation("Answer " & prRequest.GUID.ToString, "", "", ""))
        Dim moAnswer As New Operation("Answer " & prRequest.GUID.ToString, Operation.OperationType.PLCWrite, sMessage, Operation.TriggerTypes.ParentOperation, "", Nothing, "", Prompt.PromptTypes.Information, "")
        moAnswer.OnTheFly = True
        moAnswer.WriteTags = {"PROMPTREQUEST::" & prRequest.GUID.ToString}
        ' The overall Result is fed from the literal 1 rather than from a user field.
        Dim ofResultAnswer As New OperationField("LITERAL::1", "PROMPTREQUEST::" & prRequest.GUID.ToString, OperationField.OperationFieldDirection.Input, "", "The Prompt Result", True, "Result", GetType(Integer))
        moAnswer.OperationFields.Add(ofResultAnswer)
        For i As Integer = 0 To VariableSources.Count - 1
            ofResultAnswer = New OperationField(VariableSources(i), "PROMPTREQUEST::" & prRequest.GUID.ToString & "::DICTIONARY::" & VariableSources(i), OperationField.OperationFieldDirection.Input, "", "The Prompt Result", True, VariableSources(i), GetType(String))
            moAnswer.OperationFields.Add(ofResultAnswer)
        Next
        sequence.Operations.Add(mo)
        sequence.Operations.Add(moAnswer)
        AllBeltadorPromptRequests.Add(prRequest)
        AllBeltadorManualOperations.Add(sequence)
        ' Unlike PromptForUserInput, this always answers the requesting client directly and has no
        ' HMI broadcast path.
        RespondSerializedObject(myRequest, AlveZa.Global.Functions.SerializeToBase64(mo), mo.GetType.ToString, "1.0", False)
        Return Task.Run(Function() prRequest)
    End Function
#End Region

#Region "Special Tags"
    Private Sub RespondSpecialTag(ByVal myRequest As AlveZa.Components.Communications.Request)
        ' The SPECIALTAG query value is prefixed with "SPECIAL::" and resolved by
        ' RegularExpression.Parse with no context object. The resulting string becomes the plain
        ' XML reply.
        Dim sOutputSpecialTag As String = CStr(RegularExpression.Parse(CStr("SPECIAL::" & myRequest.QueryString("SPECIALTAG")), Nothing))
        RespondPlainXML(myRequest, sOutputSpecialTag)
    End Sub
#End Region

#Region "Table Annotations"
    ''' <summary>
    ''' Runs the named table annotation for the requesting client. Each call sends exactly one
    ''' reply: confirmation text on success, or a bad-command reply on failure.
    ''' </summary>
    Private Sub RespondRequestTableAnnotationRun(ByVal myRequest As AlveZa.Components.Communications.Request)
        Dim bFailed As Boolean = False
        Dim sAnnotationName As String = String.Empty

        If myRequest.QueryString.ContainsKey("AnnotationName") Then
            sAnnotationName = CStr(myRequest.QueryString("AnnotationName"))
        End If

        ' A missing query key and an empty name take the same failure path as an unknown name, and
        ' all three log the same message.
        If String.IsNullOrEmpty(sAnnotationName) Then
            bFailed = True
            AllBeltadorLog.AddLogItem(String.Format("Requested Annotation is invalid. The Annotation Named '{0}' does not exist or query item was not supplied.", sAnnotationName), LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
        Else
            Dim tableAnnotation As DataservData.TableAnnotation = AllBeltadorTableAnnotations.Item(sAnnotationName)
            If tableAnnotation Is Nothing Then
                bFailed = True
                AllBeltadorLog.AddLogItem(String.Format("Requested Annotation is invalid. The Annotation Named '{0}' does not exist or query item was not supplied.", sAnnotationName), LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
            Else
                ' The annotation is issued before the confirmation reply is sent.
                IssueTableAnnotation(tableAnnotation, myRequest.Client)
                RespondPlainXML(myRequest, "TableAnnotation Found, Issueing Request.")
            End If
        End If

        If bFailed Then
            RespondBadCommand(myRequest, "Annotation Request Failed. See log for details.")
        End If
    End Sub
#End Region

#Region "Customizations"
    ''' <summary>
    ''' Runs a customization command chosen by name. The handler must report the CUSTOMIZATION as
    ''' enabled, and COMMAND must equal the simple name of a concrete ICustomizationCommand type in
    ''' a loaded assembly. Every failure, including any exception during reflection or the command
    ''' itself, ends in a bad-command reply.
    ''' </summary>
    Private Sub RespondPerformCustomization(ByVal myRequest As AlveZa.Components.Communications.Request)
        Try
            If myRequest.QueryString.Contains("CUSTOMIZATION") AndAlso myRequest.QueryString.Contains("COMMAND") Then
                If (CustomizationHandler.GetInstance.IsEnabled(CStr(myRequest.QueryString("CUSTOMIZATION")))) Then
                    ' Every assembly in the current AppDomain is scanned on each call, and a
                    ' type-loading error from GetTypes is handled by the outer Catch.
                    Dim assemblies() As Assembly = AppDomain.CurrentDomain.GetAssemblies()

                    Dim types As IEnumerable(Of Type) = assemblies.SelectMany(Function(x) x.GetTypes())
                    Dim commandTypes As List(Of Type) = types.Where(Function(x) GetType(ICustomizationCommand).IsAssignableFrom(x) AndAlso Not x.IsInterface AndAlso Not x.IsAbstract).ToList

                    For Each t As System.Type In commandTypes
                        ' Matching uses String.Equals on the simple type name, so it is
                        ' case-sensitive. If several types share the name, each one runs and each
                        ' sends its own reply.
                        If t.Name.Equals(myRequest.QueryString("COMMAND")) Then
                            ' Each type needs a public parameterless constructor and a
                            ' PerformCommand method taking the original request text, a host name
                            ' and the listen port.
                            Dim classInstance As Object = Activator.CreateInstance(t)
                            Dim methodInfo As Reflection.MethodInfo = t.GetMethod("PerformCommand")
                            Dim parameters() As Object = {
                                myRequest.OriginalRequest,
                                "localhost",
                                iListenPort
                                }
                            Dim ccResponse As CustomizationCommandResponse = CType(methodInfo.Invoke(classInstance, parameters), CustomizationCommandResponse)
                            ' Only the Success and Fail statuses produce a reply here; any other
                            ' status sends nothing.
                            Select Case ccResponse.ResponseStatus
                                Case CustomizationCommandResponse.ResponseStatuses.Success
                                    RespondPlainXML(myRequest, ccResponse.ResponseMessage)
                                Case CustomizationCommandResponse.ResponseStatuses.Fail
                                    RespondBadCommand(myRequest, ccResponse.ResponseMessage)
                            End Select
                        End If
                    Next
                    ' An unknown command name gets a bad-command reply; the loop above finds no
                    ' match in that case.
                    If Not commandTypes.Any(Function(t) t.Name.Equals(myRequest.QueryString("COMMAND"))) Then
                        RespondBadCommand(myRequest, String.Format("Customization command '{0}' does not exist.", myRequest.QueryString("COMMAND")))
                    End If
                Else
                    AllBeltadorLog.AddLogItem(String.Format("Request - '{0}' cannot be performed due to customization not being enabled.", myRequest.OriginalRequest), LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    RespondBadCommand(myRequest, String.Format("Customization - '{0}' is not enabled, command cannot be performed.", myRequest.QueryString("CUSTOMIZATION")))
                End If
            Else
                AllBeltadorLog.AddLogItem(String.Format("Request - '{0}' Command is Malformed. Missing 'CUSTOMIZATION' and/or 'COMMAND'", myRequest.OriginalRequest), LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                RespondBadCommand(myRequest, String.Format("Customization - '{0}' is not enabled, command cannot be performed.", myRequest.QueryString("CUSTOMIZATION")))
            End If


        Catch ex As Exception
            AllBeltadorLog.AddLogItem(String.Format("Request - '{0}' Threw Exception While Executing.", myRequest.OriginalRequest), LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            RespondBadCommand(myRequest, String.Format("Request - '{0}' Threw Exception While Executing.", myRequest.OriginalRequest))
        End Try
    End Sub
#End Region

#Region "Launch HMI"
    ' /LAUNCHHMI
    Private Sub RespondRequestLaunchHMI(ByVal myRequest As AlveZa.Components.Communications.Request)
        ' The reply is sent whatever the outcome of LaunchHMI, which is why it only says the
        ' launch was attempted.
        LaunchHMI()
        RespondPlainXML(myRequest, "Attempted to launch HMI instance")
    End Sub
#End Region

#Region "Security"
    ' /ACTION=GETUSER&USERNAME=Administrator [&SESSIONID=1.12]
    ' /ACTION=GETGROUPSFORUSER&USERNAME=Administrator [&SESSIONID=1.12]
    Private Sub RespondSecurityUserRequest(ByVal myRequest As AlveZa.Components.Communications.Request)
        ' Verbose logging reads the client socket's remote endpoint, so it expects a live socket.
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        ' The user lookup runs only when CheckSession accepts the request. Otherwise this method
        ' sends nothing.
        If CheckSession(myRequest) Then
            ' Get User By Username
            Dim sUsername As String = CType(myRequest.QueryString("USERNAME"), String)
            ' The user is looked up by name alone, with an empty second argument, and is sent back
            ' serialized with its runtime type name and version "1".
            Dim dsUser As DataservSecurity.DataservUser = BeltadorSecurity.SecurityManager.getInstance.GetUser(sUsername, "")
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with Object type: " & dsUser.GetType.ToString & " ." & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondSerializedObject(myRequest, AlveZa.Global.Functions.SerializeToBase64(dsUser), dsUser.GetType.ToString, "1", False)
        Else
            ' No response to a response
        End If
    End Sub
    ''' <summary>
    ''' Returns the group names for USERNAME as a serialized List(Of String), gated by the same
    ''' session check as the user lookup.
    ''' </summary>
    Private Sub RespondSecurityGetGroupsForUser(ByVal myRequest As AlveZa.Components.Communications.Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            ' Get User By Username
            Dim sUsername As String = CType(myRequest.QueryString("USERNAME"), String)
            ' The groups come straight from the security manager and are serialized without
            ' filtering.
            Dim lsUserGroups As List(Of String) = BeltadorSecurity.SecurityManager.getInstance.GetUsersGroups(sUsername)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with Object type: " & lsUserGroups.GetType.ToString & " ." & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondSerializedObject(myRequest, AlveZa.Global.Functions.SerializeToBase64(lsUserGroups), lsUserGroups.GetType.ToString, "1", False)
        Else
            ' No response to a response
        End If
    End Sub
#End Region

End Module
