' Runs the service's background timer callbacks and event handlers. One periodic pass recomputes
' every tag in the DATASERVTAGS group from its Source expression. Another periodically saves the
' running cycles to disk. The rest accept new client connections, show or hide the main form from
' the tray menu, release devices at shutdown, and track each circuit's PLC step number. Both timer
' handlers stop their own timer on entry and start it again at the end, so a slow pass cannot
' overlap the next tick. All of them share module-level collections of tags, lookups, clients,
' cycles and requests, and lookups and requests are guarded by objIDLookup_Lock and RequestLock.
Option Explicit On
Imports System.ServiceProcess
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Communications
Imports DataservPLC
Imports DataservPLC.Transport
Imports AlveZa.Global
Imports AlveZa.Components.Analytics.Messaging
Imports AlveZa.Components.Analytics
Imports System.Threading
Imports DataservAutoDiscovery
Imports System.IO
Imports System.IO.Directory
Imports Microsoft.Win32
Imports DataservEngineerTools.DataservRackExpander
Imports AlveZa.usrCtlAlarmTable
Imports DataservData

Partial Public Module modMainProgram

#Region " Private Variables "
#End Region

#Region " Public Properties "
#End Region

#Region " Assembly Version "
#End Region

#Region "Special Tag Processing"
    ''' <summary>
    ''' This routine is seperated from the rest of the code as its execution
    ''' time could vary significantly depending on the system attempting to 
    ''' communicate with.
    ''' </summary>
    Private Sub ParseDataservTags(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' The outer Try exists so that the Finally block always restarts the timer, even if
        ' something escapes the inner handlers.
        Try
            ' Each Monitor_ParseDataservTags_Status call records the stage just entered, so a pass
            ' that stalls can be traced to its last recorded stage.
            Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ParseDataservStarted)
            ' Elapsed on a System.Timers.Timer is raised on a pool thread, so the timer is stopped
            ' to keep a slow pass from overlapping the next one. The cast also means this handler
            ' may only be attached to a System.Timers.Timer.
            DirectCast(sender, System.Timers.Timer).Stop()
            ' This stop time pairs with _LastParseDataservTagsStart, which is set in the Finally
            ' block, so the two times bracket each pass.
            _LastParseDataservTagsStop = Now()
            Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.TimerStopped)

            'Add Special Tags
            Try
                ' Each add step has its own Try, so a failure here skips neither the next add step
                ' nor the tag pass.
                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.AddSpecialTags)
                AddSpecialTags()
            Catch ex As Exception
                AllDataservLog.AddLogItem("Error Adding Special Tags", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
            End Try


            Try
                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.AddInficonTags)
                AddInficonTags()
            Catch ex As Exception
                ' Only a failure in this second add step clears bCreate; a failure in the first
                ' one does not.
                bCreate = False
                AllDataservLog.AddLogItem("Error Adding Special Tags", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
            End Try

            'Dataserv Tags
            Try
                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ParseDataservTags)
                ' The Is Nothing check below lets the pass do nothing when the group is absent.
                Dim TagCollection As TagGroup = AllDataservTaglist.TagGroups.Item("DATASERVTAGS")
                If TagCollection Is Nothing = False Then
                    ' Each tag's Type selects how its Value is derived from its Source expression.
                    For Each DS As Tag In TagCollection.Tags.Values
                        Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag)
                        Select Case DS.Type
                            Case Tag.Tag_Type.Lookup
                                Try
                                    ' For a Lookup tag, the source's current value picks a lookup
                                    ' state. The state's BaseText, with inserts parsed and legacy
                                    ' parameters applied, becomes the tag's value, and the state's
                                    ' colours go to two sibling tags.
                                    Dim associatedLookup As LookupState = Nothing
                                    Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_Lookup)
                                    ' The lock is held only while the lookup state is resolved;
                                    ' formatting and assignment happen after it is released.
                                    SyncLock objIDLookup_Lock
                                        Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_LookupEnd)
                                        Dim objSource = RegularExpression.Parse(DS.Source)
                                        If objSource Is Nothing = False Then
                                            ' Select Case on GetType matches exact types only, so
                                            ' any other result type leaves associatedLookup as
                                            ' Nothing, which is then logged as a missing mapping.
                                            Select Case objSource.GetType
                                                Case GetType(Tag)
                                                    associatedLookup = AllDataservLookups.LookupValue(DirectCast(objSource, Tag))
                                                Case GetType(DataservEnvironmentItem)
                                                    ' Environment items are looked up by their source
                                                    ' text together with their current value, rather
                                                    ' than by a Tag object.
                                                    associatedLookup = AllDataservLookups.LookupValue(DS.Source, objSource.Value)
                                            End Select
                                        End If
                                    End SyncLock
                                    ' Nothing here means no mapping matched the source value; that
                                    ' is logged at Info level and the tag keeps its previous
                                    ' value.
                                    If object.ReferenceEquals(associatedLookup, Nothing) = False Then
                                        Dim StringValue As String = RegularExpression.ParseInserts(associatedLookup.BaseText)
                                        Dim lookupSource As LookupSource = Nothing
                                        ' The source is parsed again here, outside the lock, to
                                        ' find the lookup source that holds the legacy parameters.
                                        Dim objSource = RegularExpression.Parse(DS.Source)
                                        Select Case objSource.GetType
                                            Case GetType(Tag)
                                                lookupSource = AllDataservLookups.LookupSource(objSource)
                                            Case GetType(DataservEnvironmentItem)
                                                lookupSource = AllDataservLookups.LookupSource(DS.Source)
                                        End Select

                                        ' When lookupSource is Nothing, ?. yields Nothing, and VB
                                        ' string comparison treats Nothing as "", so the test is
                                        ' False and the parameter is skipped.
                                        If lookupSource?.Paramemter1 <> "" Then
                                            ' Parameter 1 is applied before parameter 2, and the
                                            ' second works on the output of the first, so the
                                            ' order matters.
                                            StringValue = ParseLegacySource(StringValue, lookupSource.Paramemter1, 1)
                                        End If

                                        If lookupSource?.Paramemter2 <> "" Then
                                            StringValue = ParseLegacySource(StringValue, lookupSource.Paramemter2, 2)
                                        End If

                                        DS.Value = StringValue
                                        ' The sibling tags are found by name: a tag named Pump
                                        ' writes Pump_ForegroundColor and Pump_BackgroundColor. If
                                        ' either is missing, this throws after DS.Value has
                                        ' already been set, and the general Catch logs it.
                                        DirectCast(RegularExpression.Parse("TAGGROUP::DATASERVTAGS::TAG::" & DS.Name & "_ForegroundColor"), Tag).Value = associatedLookup.ForegroundColor
                                        DirectCast(RegularExpression.Parse("TAGGROUP::DATASERVTAGS::TAG::" & DS.Name & "_BackgroundColor"), Tag).Value = associatedLookup.BackgroundColor
                                    Else
                                        AllDataservLog.AddLogItem("Check ID Lookup Mappings for " & DS.Source & ", Lookup Value not found.", LogItem.DataservEvents.TagValueAssignmentFailed, 5, LogLevel.Info)
                                    End If
                                Catch e5 As InvalidCastException
                                    ' The message repeats the lookup to show the BaseText that
                                    ' failed to assign.
                                    AllDataservLog.AddLogItem("Invalid Cast assigning value '" & AllDataservLookups.LookupValue(DirectCast(RegularExpression.Parse(DS.Source), Tag)).BaseText & "' to '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, e5.Message, e5.StackTrace)
                                Catch ex As Exception
                                    AllDataservLog.AddLogItem("Error parsing Lookup DataservTag: (Source=" & DS.Source & ")", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
                                End Try
                                ' This end status is recorded whether the lookup succeeded, was
                                ' not found or threw.
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_LookupEnd)

                            Case Tag.Tag_Type.Special
                                If DS.Type = Tag.Tag_Type.Special Then
                                    Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_Special)
                                    Try
                                        ' A Special source must resolve to a ScanItem, and that
                                        ' item's Value is copied into the tag.
                                        DS.Value = DirectCast(RegularExpression.Parse(DS.Source), ScanItem).Value
                                    Catch e5 As InvalidCastException
                                        AllDataservLog.AddLogItem("Invalid Cast assigning value '" & DirectCast(RegularExpression.Parse(DS.Source), ScanItem).Value.ToString & "' to '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, e5.Message, e5.StackTrace)
                                    Catch ex As Exception
                                        AllDataservLog.AddLogItem("Error assigning value '" & DirectCast(RegularExpression.Parse(DS.Source), ScanItem).Value.ToString & "' to '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
                                    End Try
                                    Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_SpecialEnd)
                                End If

                            Case Tag.Tag_Type.BitPos
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_BitPos)
                                Try
                                    ' GetBitValue takes the source tag's value and the bit index
                                    ' in DS.BitPosition, and the resulting bit becomes this tag's
                                    ' value.
                                    DS.Value = GetBitValue(DirectCast(RegularExpression.Parse(DS.Source), Tag).Value, DS.BitPosition)
                                Catch e5 As InvalidCastException
                                    AllDataservLog.AddLogItem("Invalid Cast assigning value '" & GetBitValue(DirectCast(RegularExpression.Parse(DS.Source), Tag).Value, DS.BitPosition).ToString & "' to '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, e5.Message, e5.StackTrace)
                                Catch ex As Exception
                                    AllDataservLog.AddLogItem("Tag: " & DS.FullName & " caused an exception during processing." & vbNewLine _
                                    & ex.Message & vbNewLine & ex.StackTrace, LogItem.DataservEvents.GenericLoggedError)
                                End Try
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_BitPosEnd)

                            Case Tag.Tag_Type.Int, _
                                Tag.Tag_Type.Real
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_IntReal)
                                Try
                                    ' If the expression resolves to a Tag, that tag's Value is
                                    ' copied. Otherwise the parsed result itself is assigned, such
                                    ' as a computed number, after a second parse of the same
                                    ' source.
                                    Dim objResult = RegularExpression.Parse(DS.Source)
                                    If TypeOf objResult Is Tag Then
                                        DS.Value = DirectCast(objResult, Tag).Value
                                    Else
                                        DS.Value = RegularExpression.Parse(DS.Source)
                                    End If
                                Catch ex As Exception
                                    AllDataservLog.AddLogItem("Error assigning value to tag '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
                                End Try
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_IntRealEnd)

                            Case Tag.Tag_Type.Raw
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_Raw)
                                Try
                                    ' Raw tags follow the same rule as Int and Real tags.
                                    Dim objResult = RegularExpression.Parse(DS.Source)
                                    If TypeOf objResult Is Tag Then
                                        DS.Value = DirectCast(objResult, Tag).Value
                                    Else
                                        DS.Value = RegularExpression.Parse(DS.Source)
                                    End If
                                Catch ex As Exception
                                    AllDataservLog.AddLogItem("Error assigning value to tag '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
                                End Try
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_RawEnd)

                            Case Tag.Tag_Type.STR
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_Str)
                                Try
                                    ' A blank source or the literal "UNDEFINED" leaves the value
                                    ' untouched. A source that parses to Nothing stores the text
                                    ' "[Null]".
                                    If String.IsNullOrWhiteSpace(DS.Source) = False AndAlso DS.Source <> "UNDEFINED" Then
                                        Dim objResult = RegularExpression.Parse(DS.Source)
                                        If objResult IsNot Nothing Then
                                            DS.Value = objResult.ToString
                                        Else
                                            DS.Value = "[Null]"
                                        End If
                                    End If
                                Catch ex As Exception
                                    AllDataservLog.AddLogItem("Error assigning value to tag '" & DS.ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
                                End Try
                                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.ProcessEachTag_StrEnd)

                            Case Else
                                ' This throw lands in the Catch that closes the loop, so the tags
                                ' after this one are not processed in the current pass.
                                Throw New Exception("THE TAG TYPE: " & DS.Type.ToString & " DEFINED FOR " & DS.Name & " HAS NOT BEEN IMPLEMENTED")

                        End Select
                    Next
                End If
            Catch ex As Exception
                AllDataservLog.AddLogItem("Unexpected Error Processing Dataserv Tags", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
            End Try

        Catch ex1 As Exception
            ' This is reached only if an error escapes the inner handlers; it logs without the
            ' exception details.
            AllDataservLog.AddLogItem("Error Processing Dataserv Tags and Special Streams.", LogItem.DataservEvents.TagValueAssignmentFailed)
        Finally
            Try
                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.TimerStarting)
                ' If the restart fails, no further passes would run, so besides logging, every
                ' client is told that a restart is needed.
                DirectCast(sender, System.Timers.Timer).Start()
                _LastParseDataservTagsStart = Now()
                Monitor_ParseDataservTags_Status(MonitorValueParseDataserv.TimerStarted)
            Catch ex2 As Exception
                AllDataservLog.AddLogItem("Error Starting Dataserv and Special Stream Timer.", LogItem.DataservEvents.GenericLoggedError)
                NotifyAllClients("Error Starting Dataserv and Special Stream Timer. Restart Required!")
            End Try
        End Try
    End Sub
#End Region

#Region "Cycle State Maintenance"
    ''' <summary>
    ''' The timer is stopped while the file is written, so saves cannot overlap.
    ''' </summary>
    Private Sub SaveCycleState(sender As Object, e As System.Timers.ElapsedEventArgs)
        DirectCast(sender, System.Timers.Timer).Stop()
        ' While any cycle is running, the whole collection is serialized to CycleState.bin in the
        ' configuration data path. When none is running, the file is deleted, so no saved state
        ' remains.
        If AllRunningCycles.Count > 0 Then
            Try
                SerializeToFile(AllRunningCycles, AlveZa.Global.Configuration.ConfigurationDataPath & "CycleState.bin")
            Catch ex As Exception
                AllDataservLog.AddLogItem("Unexpected Error Processing Save Cycle State.", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
            End Try
        Else
            Try
                If File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath & "CycleState.bin") Then File.Delete(AlveZa.Global.Configuration.ConfigurationDataPath & "CycleState.bin")
            Catch ex As Exception
                AllDataservLog.AddLogItem("Unexpected Error Processing Save Cycle State.", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace)
            End Try
        End If
        ' Both branches catch their own errors, so this restart is reached after either outcome.
        DirectCast(sender, System.Timers.Timer).Start()
    End Sub
#End Region
 
#Region " Listener Event Callbacks "
    
    ''' <summary>
    ''' Listener callback that receives either an accepted client or the exception that stopped the
    ''' accept.
    ''' </summary>
    Private Sub AddClient(newClient As Client, ex As Exception)
        If ex Is Nothing Then
            If newClient Is Nothing = False Then
                ' Verbose logging is skipped when the client has no socket, since the remote
                ' endpoint is read from it.
                If IsVerboseLogging = True AndAlso newClient.Socket IsNot Nothing Then AllDataservLog.AddLogItem(String.Format("Accepted connection request from {0}", newClient.Socket.RemoteEndPoint.ToString), LogItem.DataservEvents.ConnectionRequestAccepted)
                ' Every request the client receives is handed to RequestController.AddRequest.
                AddHandler newClient.RequestRecieved, AddressOf AlveZa.RequestController.AddRequest
                ' On cleanup the client stops checking and is removed from AllDataservClients.
                ' Errors are swallowed, so cleanup never throws back into the client that raised
                ' it.
                AddHandler newClient.CleanupRequested, Sub(cleanmeup As Client)
                                                           Try
                                                               cleanmeup.StopChecking()
                                                               AllDataservClients.Remove(cleanmeup)
                                                           Catch exCleanup As Exception

                                                           End Try
                                                       End Sub
                ' The client is added to the list before Start, so a cleanup raised once it is
                ' running finds it in the list.
                AllDataservClients.Add(newClient)
                newClient.Start()
            Else
                AllDataservLog.AddLogItem("Failed to accept connection request from remote host. Client is Nothing.", LogItem.DataservEvents.ConnectionRequestFailed)
            End If
        Else
            AllDataservLog.AddLogItem("Failed to accept connection request from remote host.", LogItem.DataservEvents.ConnectionRequestFailed, ex.Message, ex.StackTrace)
        End If
    End Sub

#End Region

#Region " Notify Icon "
    ''' <summary>
    ''' The menu item's text doubles as state: "Show" means the form is hidden. Calls from other
    ''' threads are re-run on the form's UI thread through Invoke with the same arguments.
    ''' </summary>
    Public Sub ShowHide(sender As Object, e As EventArgs, Optional ForceShow As Boolean = False)
        ' The sender must be a MenuItem; its text is flipped to match the form's new state.
        Dim mnuitem As MenuItem = DirectCast(sender, MenuItem)
        If DataservForm.InvokeRequired = True Then
            DataservForm.Invoke(New MethodInvoker(Sub() ShowHide(sender, e, ForceShow)))
        Else
            ' ForceShow only ever shows the form, and only when it is hidden; it never hides it.
            If ForceShow = True Then
                If DataservForm.Visible = False Then
                    mnuitem.Text = "Hide"
                    DataservForm.WindowState = FormWindowState.Maximized
                    DataservForm.Show()
                End If
            Else
                If mnuitem.Text = "Show" Then
                    mnuitem.Text = "Hide"
                    DataservForm.WindowState = FormWindowState.Maximized
                    DataservForm.Show()
                Else
                    mnuitem.Text = "Show"
                    DataservForm.Hide()
                End If
            End If
        End If
    End Sub

    Private Sub HideForm(frm As Form)
        ' Toggles the form using the mnuShowHide item of the tray context menu, with the same
        ' Show/Hide text convention as ShowHide.
        Dim mnuItem As MenuItem = myNotifier.ContextMenu.MenuItems("mnuShowHide")
        If mnuItem.Text = "Show" Then
            mnuItem.Text = "Hide"
            DataservForm.Show()
        Else
            mnuItem.Text = "Show"
            DataservForm.Hide()
        End If
    End Sub
#End Region

#Region "Shutdown the app"
    ''' <summary>
    ''' Shutdown has been initiated, release the devices and terminate the app.
    ''' </summary>
    Private Sub ClearResources(sender As Object, e As System.EventArgs)
        ' Each shutdown step has its own empty Catch, so a failure in one device or manager still
        ' lets every later step run before the process ends.
        Try
            AllDataservFlowmeters.ShutdownAll
        Catch ex As Exception

        End Try

        ' Null entries in the device collection are skipped; each remaining device is shut down on
        ' its own.
        For Each meter As DataservPLC.Device.AbstractGbipDevice In GbipDeviceCollection
            Try
                If meter Is Nothing = False Then
                    meter.Shutdown()
                End If
            Catch ex As Exception

            End Try
            
        Next

        Try
            DataservListener.Stop()
            ' The listener is stopped before the PLCs close, so no new clients arrive during
            ' teardown.
            DataservListener = Nothing
        Catch ex As Exception

        End Try

        For Each thisplc As PLC In AllDataservPLCs
            Try
                thisplc.Close()
            Catch ex As Exception

            End Try
        Next

        Try
            GenericSerialDeviceManager.Cleanup()
        Catch ex As Exception

        End Try

        Try
            TagRewriteManager.Cleanup()
        Catch ex As Exception

        End Try

        Try
            ' Prepares the backup copy of the security database; a failure only means no backup is
            ' made.
            DataservSecurity.SecurityManager.getInstance.PrepForBackupSecurityDB()
        Catch ex As Exception
            ' If errors have occurred copying the security database to the backup
            ' then there is nothing more to do or say, life will go on without backup security.
        End Try

        Try
            ' The engine customization modules get their close notifications last among the device
            ' steps.
            modEngineCustomizations_RP1210.CloseRequested()
        Catch exCTL As Exception
            ' Failure to log the closing event before engine ends is of no matter...
        End Try
        Try
            ' Close Down any Elm IDT or DAS Port Implementations
            modEngineCustomizations_ELM.ELM_DAS_IDT_CleanUp()
        Catch exCTL As Exception
            ' Failure to log the closing event before engine ends is of no matter...
        End Try


        ' The icon is hidden before it is disposed, so it leaves the notification area.
        myNotifier.Visible = False
        myNotifier.Dispose()
        ' The End statement that follows ends the process at once, so it must stay the final step.
        myNotifier = Nothing
        End
    End Sub
#End Region

#Region "Generic Thread Proc"

    Private Sub LogThread()
    End Sub

#End Region

#Region "Process Circuits"

    ''' <summary>
    ''' A circuit is evaluated as soon as its final data has been written.
    ''' </summary>
    Private Sub ProcessCircuitState(ThisCircuit As DataservCycle.Circuit)
        If ThisCircuit.FinalDataWritten = True Then
            EvaluateCompletedCircuit(ThisCircuit)
        End If
    End Sub

    Private Sub ProcessStepNumber(ThisCircuit As DataservCycle.Circuit)
        ' The circuit's StepNumberTag expression must resolve to a Tag holding the PLC's current
        ' step.
        Dim CircuitStepNumberTag As Tag = RegularExpression.Parse(ThisCircuit.StepNumberTag)
        ' The default of -1 matches neither branch below, so a failed read leaves the circuit
        ' unchanged for this call.
        Dim iStepNumber As Decimal = -1
        Try
            iStepNumber = Convert.ToDecimal(CircuitStepNumberTag.Value)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error getting step number for Circuit '" & ThisCircuit.Name & "'", LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace)
        End Try

        ' At step 0 the circuit is evaluated if it started and wrote its final data, or if more
        ' than 3 seconds have passed since CircuitStartTime and it started. For example, a start
        ' at 10:00:00 checked at 10:00:04 gives a DateDiff of 4, which is over 3.
        If iStepNumber = 0 Then
            If (ThisCircuit.Started = True AndAlso ThisCircuit.FinalDataWritten = True) OrElse DateDiff(DateInterval.Second, ThisCircuit.CircuitStartTime, Now) > 3 Then
                If ThisCircuit.Started = True Then EvaluateCompletedCircuit(ThisCircuit)
            End If

            ' Ten seconds after a recipe write, a circuit that never left step 0 aborts all
            ' cycles, but only when the write time is after 2000 and exactly one cycle is running.
            If DateDiff(DateInterval.Second, ThisCircuit.CircuitRecipeWriteTime, Now) > 10 Then
                If ThisCircuit.CircuitRecipeWriteTime > #01/01/2000# AndAlso ThisCircuit.Started = False AndAlso AllRunningCycles.Count = 1 Then
                    AllDataservLog.AddLogItem("A circuit was 'Started' on '" & ThisCircuit.Name & "', but the PLC never moved to step 1, all Cycles will be aborted.", LogItem.DataservEvents.CycleStartFailed)
                    NotifyAllClients("A circuit was 'Started' on '" & ThisCircuit.Name & "', but the PLC never moved to step 1, all Cycles will be aborted.")

                    ' The reset goes through the normal request path as a GET /ResetAllCycles
                    ' request from DummyClient, rather than being called directly.
                    Dim ResetRequest As New Request(DummyClient, System.Text.Encoding.UTF8.GetBytes("GET /ResetAllCycles"), Request.PostContentTypes.IsGetNotPost)
                    ' RequestLock guards AllDataservRequests, which is shared with the code that
                    ' handles requests.
                    SyncLock RequestLock
                        AllDataservRequests.Add(ResetRequest, True)
                    End SyncLock
                End If
            End If

        ElseIf iStepNumber > 0 Then
            ' Any positive step marks the circuit as started. A step above 1 sets ExpectingOutput,
            ' and the log entry is written only when that flag changes.
            ThisCircuit.Started = True
            If iStepNumber > 1 AndAlso ThisCircuit.ExpectingOutput = False Then
                AllDataservLog.AddLogItem("Marking Circuit '" & ThisCircuit.Name & "' as Expecting Output", LogItem.DataservEvents.Checkpoint)
                ThisCircuit.ExpectingOutput = True
            End If
        End If
    End Sub

#End Region

End Module
