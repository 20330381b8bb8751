' Reacts to a circuit's final-data trigger. When the trigger tag changes to 1 and the circuit's
' final data has not been written yet, it does these steps in order: force-read the PLC tag groups
' its output mappings draw from; write the output data; run site customizations, plugins, a
' completion sound, file templates, labels and screen captures; write the reset tag; set
' FinalDataWritten; stamp the circuit's close date in the database. Almost every stage has its own
' Try, so a failure is logged and the later stages still run. ProcessFileTemplates handles either
' all of a circuit's file templates or one template, sending each to the XML or Word writer.
Imports System.Net.Http
Imports Newtonsoft.Json

Imports System.Threading
Imports System.Text
Imports DataservCustomizations
Imports AlveZa.Components.Tags
Imports DataservParseEngine
Imports System.Text.RegularExpressions
Imports AlveZa.Components.Tags.Tag
Imports DataservData
Imports DataservData.OutputMapping
Imports DataservData.FieldMapping
Imports AlveZa.Shared
Imports AlveZa.Global
Imports AlveZa.Shared.Log
Imports DataservPLC
Imports DataservPLC.PLC
Imports BeltadorPLC.DeviceMap
Imports BeltadorGraphics.Shared
Imports DataservNotification
Imports System.Data.SqlClient
Imports System.IO
Imports AlveZa.BeltadorData.CustomValidation
Imports DataservLog
Imports DataservFileTemplate
Imports DataservFileTemplate.FileTemplate
Imports System.Xml
Imports Oracle.ManagedDataAccess.Client
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports DataservCycle
Imports DataservCycle.Circuit
Imports DataservWatchdog
Imports BeltadorManualOperations.ManualSystemOperation
Imports AlveZa.BeltadorData.ManualOperations
Imports System.Reflection
Imports AlveZa.BeltadorData.DataPreProcessors
Imports AlveZa.BeltadorData.DataPostProcessors
Imports AlveZa.BeltadorData.ScheduledTasks
Imports DataservData.CircuitActivationEventArgs
Imports AlveZa.BeltadorData.ManualOperations.ManualSystemOperationTypes
Imports AlveZa.BeltadorData.ManualOperations.ManualSystemOperations
Imports DataservLog.LogItem
Imports AlveZa.BeltadorData.Shift
Imports AlveZa.BeltadorData.Crew

Imports DataservEngineerTools
Imports BeltadorEngineerTools.EngineerToolsCore
Imports DataservScheduledTasks
Imports DataservMessaging
Imports BeltadorParseEngine.RegularExpression
Imports BeltadorSampling.Sampling
Imports DataservCustomizations.CustomizationHandler

Partial Public Module modMainProgram

    ''' <summary>
    ''' Gives DataservSystemDatabase a second name; the circuit close-out UPDATE near the end of
    ''' ProcessCircuitIfComplete runs through it.
    ''' </summary>
    Public ReadOnly Property BeltadorSystemDatabase As DataservData.DataservDatabase
        Get
            Return DataservSystemDatabase
        End Get
    End Property

    ''' <summary>
    ''' Each call parses the trigger expression again and compares it with the value stored on the
    ''' circuit, so a trigger that stays the same does nothing however often it is checked.
    ''' </summary>
    Private Sub ProcessCircuitIfComplete(circuit As Circuit)
        circuit.FinalDataTriggerTag = Parse(circuit.FinalDataTrigger)

        ' Stores every new trigger value, including drops to 0. Example: stored 0, tag now 1, so
        ' the work runs; on the next call the tag is still 1 and matches the stored value, so
        ' nothing happens.
        If Not circuit.FinalDataTriggerTag.Value = circuit.LastFinalDataTriggerValue Then
            circuit.LastFinalDataTriggerValue = CInt(circuit.FinalDataTriggerTag.Value)

            ' Only a change to 1 starts the close-out, and only while FinalDataWritten is False.
            ' That flag is set to True further down, so a later change to 1 does nothing unless
            ' something else clears the flag.
            If circuit.FinalDataTriggerTag.Value = 1 AndAlso circuit.FinalDataWritten = False Then
                AllBeltadorLog.AddLogItem("Final data trigger changed from 0 to 1 in Circuit '" & circuit.Name & "'", DataservEvents.OutputDataWriteAttempted, LogLevel.Info)
                Try
                    'Verify taggroups involved in the final write are settled
                    Dim _involvedtaggroups = New List(Of String)
                    ' Collects the tag groups whose values feed this circuit's output, so they can
                    ' be read fresh before anything is written. The key into TagList.TagGroups is
                    ' the second "::"-separated part of the regex's first capture. The whole
                    ' capture is what gets stored and later parsed as a group reference.
                    For Each _om As OutputMapping In circuit.OutputMappings
                        For Each _fieldmapping As FieldMapping In _om.FieldMappings
                            'Apply Tag Group Filter
                            Dim _match As Match = TagGroupRegEx.Match(_fieldmapping.Source)
                            If _match.Success Then
                                Try
                                    If AllBeltadorTaglist.TagGroups(CStr(Split(_match.Groups(1).Value, "::")(1))) IsNot Nothing Then
                                        If Parse(CType(AllBeltadorTaglist.TagGroups(CType(Split(_match.Groups(1).Value, "::")(1), String)), TagGroup).GroupSource) IsNot Nothing Then
                                            ' A group is added once only, and only when its source
                                            ' parses to exactly BeltadorPLC.PLC. The check uses
                                            ' GetType Is, so a subclass of PLC does not count.
                                            If Not _involvedtaggroups.Contains(_match.Groups(1).Value) AndAlso (Parse(CType(AllBeltadorTaglist.TagGroups(CType(Split(_match.Groups(1).Value, "::")(1), String)), TagGroup).GroupSource).GetType Is GetType(BeltadorPLC.PLC)) Then
                                                _involvedtaggroups.Add(_match.Groups(1).Value)
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' A capture with no "::" part, or a lookup that throws, is
                                    ' logged here and only that field mapping is skipped; the scan
                                    ' goes on.
                                    AllBeltadorLog.AddLogItem("Error Applying TagGroup Filter for Forced Reads, taggroup is '" & CStr(Split(_match.Groups(1).Value, "::")(1)) & "'", DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, 1, LogLevel.Info)
                                End Try
                            End If
                        Next
                    Next

                    ' Order matters: the forced reads come before the split output write, so the
                    ' output uses freshly read values. Then the output cache is processed with
                    ' DataTimer, and any exception from that step is dropped without a log entry.
                    ForceReadSpecificTagGroups(_involvedtaggroups)
                    modOutputData.ProcessOutgoingData_Split(circuit)
                    Try
                        ProcessOutputCache(DataTimer, Nothing)
                    Catch ex As Exception

                    End Try

                    ' For each output mapping that has a completion-code field, finds the first
                    ' field mapping aimed at that field whose source parses to something. The
                    ' value becomes a Decimal, and stays -1 if the conversion throws. Only an
                    ' exact 0 is logged as a bad code; for example, source text "abc" stays -1 and
                    ' is not logged. This check only logs and changes no output.
                    For Each om As OutputMapping In circuit.OutputMappings
                        If Not String.IsNullOrEmpty(om.DestinationTable.CodeField) Then
                            For Each fm As FieldMapping In om.FieldMappings
                                If fm.Destination.Name = om.DestinationTable.CodeField Then

                                    'we have the completion code tag
                                    Dim CodeSourceResult = Parse(fm.Source)

                                    If CodeSourceResult IsNot Nothing Then

                                        Dim CodeValueResult As Decimal = -1

                                        Try
                                            If TypeOf CodeSourceResult Is Tag Then
                                                CodeValueResult = Convert.ToDecimal(CType(CodeSourceResult, Tag).Value.ToString)
                                            Else
                                                CodeValueResult = Convert.ToDecimal(CodeSourceResult.ToString)
                                            End If

                                        Catch ex As Exception

                                        End Try

                                        If CodeValueResult = 0 Then
                                            AllBeltadorLog.AddLogItem($"CircuitIfComplete - Final Output Write - Completion Code bad value - {fm.Source} - {CodeValueResult}", DataservEvents.OutputFieldParseFailed, LogLevel.Info)
                                        End If

                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next

                    Try

                        ' With this customization on and the fill-quantity tag found, the shop
                        ' floor is updated only when the fill quantity is above 0. The circuit
                        ' number is 1 for "Refrigerant Circuit" and 2 for any other name. The pass
                        ' flag is True only when the completion code's text is exactly "1". If the
                        ' fill-quantity tag does not parse, the second customization below is used
                        ' instead.
                        If (BeltadorCustomizations.CustomizationHandler.GetInstance.IsEnabled("BRIRARIA DB INTERFACE")) Then
                            Dim _t = Parse("TAGGROUP::Final::TAG::Final Fill Quantity")
                            If _t IsNot Nothing Then
                                If CType(_t, Tag).Value > 0 Then
                                    Dim _pass = CType(Parse("TAGGROUP::Final::TAG::Final Completion Code"), Tag).Value.ToString
                                    Dim _circuit = CInt(IIf(circuit.Name = "Refrigerant Circuit", 1, 2))
                                    UpdateShopFloor(CType(Parse("TAGGROUP::SpecialStreams::TAG::RunningCycle.ChargerCycle.SCANITEM.Serial"), Tag).Value.ToString, _circuit, CBool(IIf(_pass = "1", True, False)), CStr(AllBeltadorEnvironmentItems.Item("BRIRARIAConnectionString").Value))
                                End If
                            Else
                                If BeltadorCustomizations.CustomizationHandler.GetInstance.IsEnabled("BRIRARIA_DB_INTERFACE_UPDATE_UpdateShopFloor") Then
                                    Dim _datacust As String = BeltadorCustomizations.CustomizationHandler.GetInstance.GetCustomization("BRIRARIA_DB_INTERFACE_UPDATE_UpdateShopFloor").CustomData
                                    ' CustomData holds four pipe-separated expressions, parsed in
                                    ' order: a gate value, the serial, the circuit number and the
                                    ' pass flag. With fewer than four entries the indexing throws
                                    ' and the catch below logs it. Example: if the gate parses to
                                    ' 0, the update is skipped but the checkpoint line is still
                                    ' logged.
                                    Dim _entries() = _datacust.Split("|")
                                    Dim _v1 = CInt(Parse(_entries(0)))
                                    Dim _v2 As String = Parse(_entries(1))
                                    Dim _v3 = CInt(Parse(_entries(2)))
                                    Dim _v4 = CBool(Parse(_entries(3)))
                                    Dim _v5 As String = CStr(AllBeltadorEnvironmentItems.Item("BRIRARIAConnectionString").Value)

                                    If _v1 > 0 Then
                                        UpdateShopFloor(_v2, _v3, _v4, _v5)
                                    End If
                                    AllBeltadorLog.AddLogItem($"Briraria Updated ShopFloor Call: 0: {_v1} > 0?, 1: Serial: {_v2}, 2: Circuit#: {_v3}, 3: Pass {_v4} ", DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                                End If
                            End If

                        End If

                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem("BRIRARIA Update Shop Floor Error", DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                    End Try

                    ' Next the runtest status check runs, then the MISATIX result is sent with
                    ' BeltaDorMessage passed in. Only a status above 1 is logged as an error, so 0
                    ' and 1 both pass without a log entry.
                    Dim SytanixRuntestUpdate As Boolean = modEngineCustomizations.PerformSytanixRuntestStatusCheck

                    Dim BeltaDorMessage As String = ""

                    Dim MISATIXStatus As Integer = modEngineCustomizations_MISATIX.SendMISATIXResult(circuit, BeltaDorMessage)
                    If MISATIXStatus > 1 Then
                        AllBeltadorLog.AddLogItem($"MISATIX - Final Processing Failed with result '{BeltaDorMessage}' and Code '{MISATIXStatus}'.", DataservEvents.CustomizationError, LogLevel.Info)
                    End If

                    AllBeltadorLog.AddLogItem("Output Data Processed for Circuit " & circuit.Name, DataservEvents.OutputDataWriteCompleted, LogLevel.Info)
                Catch exOutputWrite As Exception
                    ' An exception not caught lower down skips the rest of this output block,
                    ' notifies every client and logs the error. The XML, plugin, sound, template,
                    ' label, writeback and close steps below still run.
                    NotifyAllClients("There was an error processing data for Circuit '" & circuit.Name & "' Started On '" & circuit.CircuitStartTime.ToString & "'!  There seems to be a problem with the output mapping.  Error was: " & exOutputWrite.Message)
                    AllBeltadorLog.AddLogItem("Failed to process output data for Circuit '" & circuit.Name & "'", DataservEvents.OutputDataWriteFailed, exOutputWrite.Message, exOutputWrite.StackTrace, LogLevel.Info)
                End Try


                Try
                    ' The Inficon results file is written only when the customization is enabled
                    ' and BrineNexInficon_TestPerformed is set.
                    If (BeltadorCustomizations.CustomizationHandler.GetInstance.IsEnabled("BrinenexRecipeTest") AndAlso BrineNexInficon_TestPerformed) Then '  Check for Inficon test
                        AllBeltadorLog.AddLogItem("Writing Custom BrineNex Inficon Results File", DataservEvents.Checkpoint, LogLevel.Info)
                        modEngineCustomizations.WriteOutBrinenexXml(True)
                        AllBeltadorLog.AddLogItem("Custom BrineNex Inficon Results File Written", DataservEvents.Checkpoint, LogLevel.Info)
                    End If
                Catch exCustomXML As Exception
                    AllBeltadorLog.AddLogItem("Customization failed to write XML file! ", DataservEvents.OutputDataWriteFailed, exCustomXML.Message, exCustomXML.StackTrace, LogLevel.Info)
                End Try

                ' A plugin exception is logged, and the writeback, the FinalDataWritten flag
                ' and the close still run.
                Try
                    ' List.ForEach stops at the first plugin that throws, so plugins after it in
                    ' the list are not called for this circuit.
                    BeltadorPlugin.PluginManager.Plugins.ForEach(Sub(p) p.CircuitCompleted(circuit.CircuitActivation))
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem($"Circuit '{circuit.Name}' failed executing plugin circuit completed handlers.", DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                Try
                    ' The sound plays on a Task that is started but not awaited, so the close-out
                    ' does not wait for it. This catch covers only creating and starting the task;
                    ' an exception inside PlaySystemSound never reaches it.
                    Dim PlayCompleteSound As Task = New Task(Sub() PlaySystemSound(circuit.CircuitSuccess, circuit.SoundPlayEvery, circuit.SoundFilename))
                    PlayCompleteSound.Start()
                Catch ex As Exception 'Just eat it, sounds arent that important
                    AllBeltadorLog.AddLogItem($"Circuit '{circuit.Name}' failed executing play sound.", DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                ' Exceptions from ProcessFileTemplates, including its NotImplementedException for
                ' an unsupported template type, are reported to clients here and do not stop the
                ' label printing or the writeback.
                Try
                    'Process the final file template
                    ProcessFileTemplates(circuit)
                Catch ex As Exception
                    NotifyAllClients("There was an error processing File Templates for Circuit '" & circuit.Name & "' Started On '" & circuit.CircuitStartTime.ToString & "'!  There seems to be a problem with the Template Configuration.  Error was: " & ex.Message)
                    AllBeltadorLog.AddLogItem("Failed to process File Templates for Circuit '" & circuit.Name & "'", DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                Try
                    'Process the labels for this circuit
                    ProcessPrintLinks(circuit)
                Catch ex As Exception
                    NotifyAllClients("There was an error printing labels for Circuit '" & circuit.Name & "' Started On '" & circuit.CircuitStartTime.ToString & "'!  There seems to be a problem with the print mapping.  Error was: " & ex.Message)
                    AllBeltadorLog.AddLogItem("Failed to print labels for Circuit '" & circuit.Name & "'", DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                Try
                    ' Screens are requested only when the environment item exists and its value
                    ' converts to True. The circuit ID is sent as text.
                    Dim HMIPostCycleScreenCap As DataservEnvironmentItem = AllBeltadorEnvironmentItems("EnablePostCycleScreenCapture")
                    If (HMIPostCycleScreenCap IsNot Nothing) AndAlso CBool(HMIPostCycleScreenCap.Value) Then
                        RequestScreenFromAllHMI(CStr(circuit.CircuitID))
                    End If
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("Failed to request screen captures for  '" & circuit.Name & "'", DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try


                AllBeltadorLog.AddLogItem("Writing Final Data Trigger Reset Tag '" & circuit.FinalDataWriteback & "'", DataservEvents.TagValueAssignmentAttempted, LogLevel.Info)
                'Write back tag
                Dim SWCircuit As Stopwatch = Stopwatch.StartNew
                ' An unparseable writeback expression is logged and nothing is written. Otherwise
                ' "1" is written to the tag. The stopwatch covers both branches, and anything over
                ' 3000 ms is logged as a possible communications problem.
                If Parse(circuit.FinalDataWriteback) Is Nothing Then
                    AllBeltadorLog.AddLogItem("FinalDataWriteback is set improperly in circuit '" & circuit.Name & "', Setting is '" & circuit.FinalDataWriteback & "'", DataservEvents.OutputDataWriteFailed, LogLevel.Info)
                Else
                    WriteSpecificTag(circuit.FinalDataWriteback, "1")
                End If
                SWCircuit.Stop()
                If SWCircuit.ElapsedMilliseconds > 3000 Then
                    AllBeltadorLog.AddLogItem("Writing Final Data Trigger Reset Tag '" & circuit.FinalDataWriteback & "' Took Longer Than Expected, Check COMs.", DataservEvents.TagValueAssignmentFailed, LogLevel.Info)
                Else
                    AllBeltadorLog.AddLogItem("Writing Final Data Trigger Reset Tag '" & circuit.FinalDataWriteback & "' Was Successful", DataservEvents.TagValueAssignmentCompleted, LogLevel.Info)
                End If


                'Need to set FinalDataWritten to True, to fix the Final data trigger changed... so don't remove this
                circuit.FinalDataWritten = True


                AllBeltadorLog.AddLogItem($"Attempting to Close Out Circuit '{circuit.Name}'.", DataservEvents.OutputDataWriteAttempted, LogLevel.Info)

                'Close this circuit
                Dim SWCloseCircuit As Stopwatch = Stopwatch.StartNew
                Try
                    ' The close date comes from the database server's GetDate(), not the local
                    ' clock. A failed update is logged and processing goes on; the timing check
                    ' below uses the same 3000 ms threshold as the writeback.
                    BeltadorSystemDatabase.QuickNonQuery("UPDATE Circuit SET CloseDate = GetDate() WHERE Circuit_ID = " & CStr(circuit.CircuitID))
                Catch ex As Exception

                    AllBeltadorLog.AddLogItem("Failed to Close Circuit " & circuit.Name & " with CircuitID " & circuit.CircuitID.ToString,
                                              DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                SWCloseCircuit.Stop()
                If SWCloseCircuit.ElapsedMilliseconds > 3000 Then
                    AllBeltadorLog.AddLogItem($"Close Out Circuit '{circuit.Name}' Took Longer Than Expected.", DataservEvents.OutputDataWriteFailed, LogLevel.Info)
                Else
                    AllBeltadorLog.AddLogItem($"Successfully Closed Out Circuit '{circuit.Name}'.", DataservEvents.OutputDataWriteCompleted, LogLevel.Info)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks every tag group by index and does a forced read on each group whose source parses to
    ''' something. A source that parses to something other than a PLC fails the CType cast inside
    ''' the Try, so that group is logged and the loop goes on.
    ''' </summary>
    Public Sub ForceReadNonPollingTagGroups()
        For index As Integer = 0 To AllBeltadorTaglist.TagGroups.Count - 1
            Dim TagGrp As TagGroup = AllBeltadorTaglist.TagGroups(index)
            Dim groupPlc As Object = Parse(TagGrp.GroupSource)

            Try
                If groupPlc IsNot Nothing Then
                    CType(groupPlc, PLC).ReadTagGroup(TagGrp.GroupName, True)
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Error Reading Tag Group '" & TagGrp.GroupSource & "'", DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Each entry is parsed as a full tag-group reference, not a bare name. The TryCast turns a
    ''' non-PLC source into Nothing, so that group is skipped without a log entry. Resolving the
    ''' group itself happens outside the Try, so a reference that does not resolve throws to the
    ''' caller; in ProcessCircuitIfComplete that ends the output block.
    ''' </summary>
    Public Sub ForceReadSpecificTagGroups(TagGroups As List(Of String))
        For Each TagGrpName In TagGroups
            Dim TagGrp = CType(Parse(TagGrpName), TagGroup)
            Dim groupPlc = TryCast(Parse(TagGrp.GroupSource), PLC)
            Try
                If groupPlc IsNot Nothing AndAlso TypeOf groupPlc Is PLC Then
                    CType(groupPlc, PLC).ReadTagGroup(TagGrp.GroupName, True)
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Error Reading Tag Group '" & TagGrp.GroupSource & "'", DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Processes the file templates (not printed links) associated with a circuit
    ''' </summary>
    Public Function ProcessFileTemplates(ByRef This As Object) As Boolean
        ' Starts at True and is overwritten by each template that is processed, so the result is
        ' that of the last template run. Example: an XML template returning True followed by a
        ' Word template returning False gives False; in the reverse order it gives True. With no
        ' templates run, the result is True.
        Dim ReturnValue As Boolean = True
        If TypeOf This Is Circuit Then
            Dim thisCircuit = CType(This, Circuit)
            ' Only templates whose prerequisite conditions hold are processed. An unsupported
            ' template type throws and stops any templates after it.
            For Each ft As CircuitFileTemplate In thisCircuit.FileTemplates
                'Evaluate prerequisite conditions
                If ConditionsTrue(ft) Then

                    ' Works on the object returned by Clone rather than the shared entry in
                    ' AllBeltadorFileTemplates. The 2.5 second sleep runs before every template
                    ' that passes its conditions, so three such templates add 7.5 seconds on the
                    ' calling thread.
                    Dim _CurrentFileTemplate = CType((AlveZa.Global.Functions.Clone(AllBeltadorFileTemplates.Item(ft.FileTemplateName))), FileTemplate)
                    Threading.Thread.Sleep(2500)
                    Select Case _CurrentFileTemplate.FileTemplateType
                        Case TemplateType.Xml
                            ReturnValue = ProcessFileTemplate_XML(This, _CurrentFileTemplate)
                        Case TemplateType.Word, TemplateType.WordCycleReport
                            ReturnValue = ProcessFileTemplate_WORD(This, _CurrentFileTemplate)
                        Case Else
                            Throw New NotImplementedException("Currently, only XML and WORD Template Types are Supported.")
                    End Select
                End If
            Next
        ElseIf TypeOf This Is FileTemplate Then
            ' A single template is passed as both the context and the template. An unsupported
            ' type here matches no case and returns True without throwing, unlike the circuit
            ' branch.
            Dim thisTemplate = CType(This, FileTemplate)
            Select Case thisTemplate.FileTemplateType
                Case TemplateType.Xml
                    ReturnValue = ProcessFileTemplate_XML(thisTemplate, thisTemplate)
                Case TemplateType.Word, TemplateType.WordCycleReport
                    ReturnValue = ProcessFileTemplate_WORD(thisTemplate, thisTemplate)
            End Select
        Else
            ' Any argument that is neither a Circuit nor a FileTemplate throws, including Nothing.
            Throw New NotImplementedException("Currently, only Circuit-Based file templates are supported.")
        End If
        Return ReturnValue
    End Function

End Module
