' Keeps PLC connections alive and drives plugin hooks and end-of-circuit sounds for running
' cycles. The connection monitor finds, for each PLC, the oldest poll among its tag groups, and
' past 15 seconds reconnects it on a background task under a shared lock. The plugin helpers let
' every known plugin vote to skip a circuit, then notify the plugins that voted. The
' end-of-circuit handler notifies all plugins, then plays one pass or fail sound chosen from the
' circuit's code-field tag values without waiting for it.
Imports System.Threading
Imports DataservCycle
Imports DataservData

Partial Public Module modMainProgram
    Private Async Sub RunPLCConnectionMonitor_Execute()
        Try
            For Each plc As BeltadorPLC.PLC In AllBeltadorPLCs
                Dim tms = 0
                For Each g As Components.Tags.TagGroup In AllBeltadorTaglist.TagGroups
                    ' Tracks the largest poll age among this PLC's groups, ignoring groups whose
                    ' LastPollTime is still the default value. Math.Min clamps the age before CInt
                    ' so it cannot overflow. Example: groups polled 3 s and 20 s ago give tms =
                    ' 20000.
                    If g.GroupSource = $"PLC::{plc.Name}" AndAlso g.LastPollTime <> Nothing AndAlso ((Now - g.LastPollTime).TotalMilliseconds > tms) Then tms = CInt(Math.Min((Now - g.LastPollTime).TotalMilliseconds, Integer.MaxValue))
                Next

                ' Only a stale PLC is reconnected; the age is measured afresh on every pass, so a
                ' PLC that polls again drops out.
                If tms > 15000 Then
                    Await Task.Run(Sub()
                                       Dim lockWasTaken As Boolean = False
                                       Try
                                           ' TryEnter without a timeout returns at once, so if
                                           ' another reconnect holds the lock this PLC is skipped
                                           ' until a later pass rather than queued.
                                           Monitor.TryEnter(_plcMonitorLock, lockWasTaken)
                                           If lockWasTaken Then
                                               plc.LastReadTimeExceeded = True
                                               ' DevComLogix PLCs are only flagged as exceeded and
                                               ' never reconnected; Return leaves the lambda and
                                               ' Finally still releases the lock.
                                               If plc.PLCType = BeltadorPLC.PLC.PLC_Type.DevComLogix Then Return
                                               If plc.IsConnected Then
                                                   Try
                                                       plc.Close()
                                                   Catch ex As Exception
                                                       AllBeltadorLog.AddLogItem($"PLC could not close", LogItem.DataservEvents.PLCOpenFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                                   End Try
                                               End If
                                               ' Checked again after Close so a reopen is attempted
                                               ' only when the PLC really reads as disconnected.
                                               If plc.IsConnected = False Then
                                                   Try
                                                       ' Result blocks this pool thread until Open
                                                       ' finishes. A failed open is logged, and
                                                       ' BeginReading below is still attempted.
                                                       Dim openResult = plc.Open().Result
                                                   Catch ex As Exception
                                                       AllBeltadorLog.AddLogItem($"PLC could not open", LogItem.DataservEvents.PLCOpenFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                                   End Try
                                                   Try
                                                       plc.BeginReading()
                                                   Catch ex As Exception
                                                       AllBeltadorLog.AddLogItem($"PLC could not beginread", LogItem.DataservEvents.PLCOpenFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                                   End Try
                                               End If
                                           End If
                                       Catch ex As Exception
                                           ' PLCType is read inside its own Try so a failure there
                                           ' cannot stop the timeout from being logged.
                                           Dim plcTypeDetail = ""

                                           Try
                                               plcTypeDetail = $"PLCType = `{plc.PLCType}`"
                                           Catch
                                           End Try

                                           AllBeltadorLog.AddLogItem($"PLC: '{plc.Name}' has timed out, and could not close/open - with: {plcTypeDetail}", LogItem.DataservEvents.PLCOpenFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                       Finally
                                           If lockWasTaken Then Monitor.Exit(_plcMonitorLock)
                                       End Try
                                   End Sub)

                    ' Pauses 2 seconds after each stale PLC before checking the next one.
                    Threading.Thread.Sleep(2000)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each plugin's ShouldSkipCircuit is called through HandlePluginErrors. ToList runs the query
    ''' once, so every plugin has voted before any OnCircuitSkipped call. Returns True if at least
    ''' one plugin chose to skip.
    ''' </summary>
    Private Function HandlePluginCircuitSkipping(ByVal cycleName As String, ByVal cycleCircuit As Circuit) As Boolean
        Dim skippingPlugins = AllKnownPlugins _
            .Where(Function(p) HandlePluginErrors(p, Function() p.ShouldSkipCircuit(AllRunningCycles(cycleName).ScanItems, cycleCircuit))) _
            .ToList()
        skippingPlugins.ForEach(Sub(p) Call HandlePluginErrors(p, Sub() Call p.OnCircuitSkipped(cycleCircuit)))
        Return skippingPlugins.Count > 0
    End Function

    ''' <summary>
    ''' Asks plugins the same ShouldSkipCircuit question as HandlePluginCircuitSkipping and sends
    ''' the same OnCircuitSkipped notice to those that say yes.
    ''' </summary>
    Private Function HandlePluginScanitemSkipping(ByVal cycleName As String, ByVal cycleCircuit As Circuit) As Boolean
        Dim skippingPlugins = AllKnownPlugins _
            .Where(Function(p) HandlePluginErrors(p, Function() p.ShouldSkipCircuit(AllRunningCycles(cycleName).ScanItems, cycleCircuit))) _
            .ToList()
        skippingPlugins.ForEach(Sub(p) Call HandlePluginErrors(p, Sub() Call p.OnCircuitSkipped(cycleCircuit)))
        Return skippingPlugins.Count > 0
    End Function

    ''' <summary>
    ''' Plugins are notified in order on the caller's thread. The sound work is then started on a
    ''' task that is not awaited, so this returns before any sound plays.
    ''' </summary>
    Private Sub HandlePluginEndOfCircuit(ByVal cycleCircuit As Circuit)
        AllKnownPlugins.ToList().ForEach(Sub(p) Call HandlePluginErrors(p, Sub() Call p.OnCircuitComplete(cycleCircuit)))

        Task.Run(Sub()
                     Dim pass = AllBeltadorEnvironmentItems("EndOfCircuitSound_PASS")
                     Dim fail = AllBeltadorEnvironmentItems("EndOfCircuitSound_FAIL")

                     ' With neither sound configured nothing is evaluated or played.
                     If pass IsNot Nothing OrElse fail IsNot Nothing Then
                         Dim hasPass As Boolean = False
                         Dim hasFail As Boolean = False
                         Dim passCodes As String() = {}

                         Dim pc = AllBeltadorEnvironmentItems("EndOfCircuitSound_PassCodes")
                         ' Pass codes are a comma list split with empty entries kept and no
                         ' trimming, so they must match the tag value's text exactly. For example
                         ' "1,3" makes 3 a pass and 2 a fail.
                         If pc IsNot Nothing AndAlso Not String.IsNullOrEmpty(pc.Value.ToString()) Then passCodes = pc.Value.ToString().Split({","c}, StringSplitOptions.None)

                         For Each obj As OutputMapping In cycleCircuit.OutputMappings
                             ' Only mappings with a code field count, and only the field mapping
                             ' whose destination is that field supplies the tag, parsed from its
                             ' source text.
                             If Not String.IsNullOrEmpty(obj.DestinationTable.CodeField) Then
                                 For Each sTag As FieldMapping In obj.FieldMappings
                                     If sTag.Destination.Name = obj.DestinationTable.CodeField Then
                                         Dim t = CType(RegularExpression.Parse(sTag.Source, Nothing), Components.Tags.Tag)

                                         If t IsNot Nothing Then
                                             ' With no pass codes, 1 is a pass, anything above 1
                                             ' is a fail, and 0 or negatives set neither flag.
                                             ' With pass codes, any value outside the list,
                                             ' including 0, is a fail.
                                             If passCodes.Length = 0 Then
                                                 If t.Value = 1 Then
                                                     hasPass = True
                                                 ElseIf t.Value > 1 Then
                                                     hasFail = True
                                                 Else
                                                     ' 0 (OK)
                                                 End If
                                             Else
                                                 If passCodes.Contains(t.Value.ToString) Then
                                                     hasPass = True
                                                 Else
                                                     hasFail = True
                                                 End If
                                             End If

                                             ' Previously, if fail sound was set, it would play either a pass or a fail sound for each OM
                                             ' This is for part time/full time contractors to let them know they were successful, and if its unsuccessful to know to check their results
                                             ' Now, it will play a single sound for either Fail > Pass > None
                                         End If
                                     End If
                                 Next
                             End If

                         Next

                         ' One sound covers all mappings and fail wins. For example, one mapping
                         ' at 1 and another at 2 plays the fail sound.
                         If hasFail Then
                             If fail IsNot Nothing Then
                                 Try
                                     ' If failure sound is set, play the failure
                                     Call IssuePlaySound(New BeltadorSound(CStr(fail.Value)), Nothing)
                                 Catch ex As Exception
                                     AllBeltadorLog.AddLogItem($"Circuit '{cycleCircuit.Name}' failed but failure sound could not be played correctly.", LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
                                 End Try
                             Else
                                 ' Reaching here means the fail sound is unset, so the pass sound
                                 ' must be set, given the check above; only a checkpoint is
                                 ' logged.
                                 AllBeltadorLog.AddLogItem($"Circuit '{cycleCircuit.Name}' failed and Pass sound is set, but fail sound is not.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                             End If
                         ElseIf hasPass Then
                             If pass IsNot Nothing Then
                                 Try
                                     ' If pass sound is set, play the pass sound
                                     Call IssuePlaySound(New BeltadorSound(CStr(pass.Value)), Nothing)
                                 Catch ex As Exception
                                     AllBeltadorLog.AddLogItem($"Circuit '{cycleCircuit.Name}' passed but pass sound could not be played correctly.", LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
                                 End Try
                             Else
                                 ' The pass sound is unset here, so the fail sound must be the
                                 ' configured one; a checkpoint is logged and nothing plays.
                                 AllBeltadorLog.AddLogItem($"Circuit '{cycleCircuit.Name}' passed and fail sound is set, but pass sound is not.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                             End If
                         Else
                             ' If we don't have a pass or fail flag, don't send a sound at all (do nothing).
                         End If
                     End If
                 End Sub)
    End Sub
End Module
