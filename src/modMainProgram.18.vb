' Builds and refreshes the "SpecialStreams" tag group, which publishes the engine's own runtime
' state as ordinary tags. Each call creates any missing tags and then overwrites their values from
' several sources: the shared cycle, running-cycle, scan-item, client and request collections, the
' polling times of the PLC tag groups, and the circuit step tags. It is meant to be called
' repeatedly. A Static flag runs CreateKeyComponentTags only until one pass completes, and
' Monitor_ParseBeltadorTags_Status receives numbered checkpoints between stages. Errors are logged
' rather than thrown, so one failing stage does not stop later calls.
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports ParallelExtensionsExtras
Imports System.IO.Compression
Imports System.ServiceProcess
Imports WindowsInput
Imports DataservScheduledTasks
Imports System.CodeDom
Imports Newtonsoft
Imports AlveZa.Components.Tags
Imports DataservAutoDiscovery
Imports DataservCommandLine
Imports AlveZa.Components.Communications
Imports AlveZa.Components.EngineeringTools
Partial Public Module modMainProgram

    ''' <summary>
    ''' Adds all needed special tags to the engine
    ''' </summary>
    Private Sub AddSpecialTags()
        ' Static keeps this value between calls. It only becomes False at the end of a pass that
        ' raised no outer exception, so a failed pass makes the next call attempt
        ' CreateKeyComponentTags again.
        Static IsFirstRun As Boolean = True


        Try
            Dim SpecialTags As TagGroup
            ' The group is created and added when it does not exist yet.
            ' Later passes reuse it, or recreate it if it has been removed.
            If AllBeltadorTaglist.TagGroups("SpecialStreams") Is Nothing Then
                SpecialTags = New TagGroup("SpecialStreams", "N/A")
                AllBeltadorTaglist.TagGroups.Add(SpecialTags)
            Else
                SpecialTags = AllBeltadorTaglist.TagGroups("SpecialStreams")
            End If

            ' Each stage reports a distinct checkpoint number from 100 to 115 to the monitor, so
            ' the last number reported shows which stage was reached.
            Monitor_ParseBeltadorTags_Status(100)
            'Add Cycle vars
            For Each IteratingCycle As BeltadorCycle.Cycle In AllBeltadorCycles
                For Each IteratingScanItem As ScanItem In AllBeltadorScanItems_Reference
                    Monitor_ParseBeltadorTags_Status(101)
                    ' The tag is created under its short name but looked up by the full group
                    ' path. For cycle "Wash" and scan item "Temp", the tag created is
                    ' "RunningCycle.Wash.SCANITEM.Temp", and TagName is the same string prefixed
                    ' with "TAGGROUP::SpecialStreams::TAG::".
                    Dim TagName As String = "TAGGROUP::SpecialStreams::TAG::RunningCycle." & IteratingCycle.Name & ".SCANITEM." & IteratingScanItem.Name
                    ' Every pass adds only the cycle/scan-item tags that are missing.
                    If AllBeltadorTaglist.Tag(TagName) Is Nothing Then
                        SpecialTags.Tags.Add(New Tag("RunningCycle." & IteratingCycle.Name & ".SCANITEM." & IteratingScanItem.Name, "SpecialStreams", "N/A"))
                    End If
                    'Populate the cycle vars
                    If AllRunningCycles(IteratingCycle.Name) IsNot Nothing Then
                        ' The value is copied only when both the special tag and the running
                        ' cycle's scan item resolve. Otherwise the tag keeps whatever value it had
                        ' before.
                        Dim CycleTag As Tag = RegularExpression.Parse(TagName)
                        If CycleTag IsNot Nothing Then
                            Dim CycleScanItemTag As ScanItem = RegularExpression.Parse("RUNNINGCYCLE::" & IteratingCycle.Name & "::SCANITEM::" & IteratingScanItem.Name)
                            If CycleScanItemTag IsNot Nothing Then
                                CycleTag.Value = CycleScanItemTag.Value
                            End If
                        End If
                    Else
                        ' When the cycle is not running, its scan-item tags are reset to "N/A"
                        ' instead of keeping stale values from an earlier run.
                        Dim SpecialCycleScanItem As Tag = RegularExpression.Parse(TagName)
                        If SpecialCycleScanItem IsNot Nothing Then
                            SpecialCycleScanItem.Value = "N/A"
                        End If
                    End If
                    Monitor_ParseBeltadorTags_Status(102)
                Next
            Next

            ' Sits after the cycle loop, so on the first run it is called once with the group.
            If IsFirstRun Then
                Monitor_ParseBeltadorTags_Status(103)
                CreateKeyComponentTags(SpecialTags)
                Monitor_ParseBeltadorTags_Status(104)
            End If
            For idx As Integer = 0 To AllRunningCycles.Count - 1
                Monitor_ParseBeltadorTags_Status(105)
                ' This re-checks the bound because the For upper limit is computed once, so the
                ' collection can shrink while the loop runs.
                If idx < AllRunningCycles.Count Then
                    Dim iteratingcycle As BeltadorCycle.Cycle = AllRunningCycles(idx)

                    'Build the command line
                    For Each tmpkey In iteratingcycle.Request.QueryString.Keys
                        Dim tagname As String = "RunningCycle." & iteratingcycle.Name & ".COMMANDITEM." & tmpkey.ToString
                        If SpecialTags.Tags.Get(tagname) Is Nothing Then
                            SpecialTags.Tags.Add(New Tag(tagname, "SpecialStreams", "N/A"))
                        End If
                        ' Every query-string key of the running cycle's request gets its own
                        ' COMMANDITEM tag, and the value is rewritten on each pass.
                        SpecialTags.Tags.Get(tagname).Value = iteratingcycle.Request.QueryString.Item(tmpkey)
                    Next
                    'Add ability to read watchdog status
                    Dim wdtagname As String = "RunningCycle." & iteratingcycle.Name & ".WatchdogStatus"
                    If SpecialTags.Tags.Get(wdtagname) Is Nothing Then
                        SpecialTags.Tags.Add(New Tag(wdtagname, "SpecialStreams", "N/A"))
                    End If
                    ' The watchdog status is published as its integer value rather than its name.
                    SpecialTags.Tags.Get(wdtagname).Value = CInt(iteratingcycle.WatchdogStatus)
                End If
                Monitor_ParseBeltadorTags_Status(106)
            Next
            Monitor_ParseBeltadorTags_Status(108)
            ' These three counters are resolved by full path and created on demand. Their values
            ' are then taken from the current sizes of the client, request and running-cycle
            ' collections.
            Dim CurrentClients As Tag = RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::CurrentClients")
            Dim CurrentRequests As Tag = RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::CurrentRequests")
            Dim RunningCycles As Tag = RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCycles")

            If CurrentClients Is Nothing Then
                CurrentClients = New Tag("CurrentClients", "SpecialStreams", "N/A")
                AllBeltadorTaglist.TagGroups("SpecialStreams").Tags.Add(CurrentClients)
            End If

            If CurrentRequests Is Nothing Then
                CurrentRequests = New Tag("CurrentRequests", "SpecialStreams", "N/A")
                AllBeltadorTaglist.TagGroups("SpecialStreams").Tags.Add(CurrentRequests)
            End If

            If RunningCycles Is Nothing Then
                RunningCycles = New Tag("RunningCycles", "SpecialStreams", "N/A")
                AllBeltadorTaglist.TagGroups("SpecialStreams").Tags.Add(RunningCycles)
            End If

            CurrentClients.Value = AllBeltadorClients.Count
            CurrentRequests.Value = AllBeltadorRequests.Count
            RunningCycles.Value = AllRunningCycles.Count
            Monitor_ParseBeltadorTags_Status(109)

            Try

                For idx As Integer = 0 To AllBeltadorTaglist.TagGroups.Count - 1
                    Dim IteratingTagGroup As TagGroup = AllBeltadorTaglist.TagGroups(idx)
                    ' Only groups whose GroupSource starts with "PLC" (case-insensitive) get a
                    ' LastGroupRead tag and the stall check.
                    If IteratingTagGroup.GroupSource.StartsWith("PLC", StringComparison.CurrentCultureIgnoreCase) Then
                        Dim LastGroupReadTag As Tag = AllBeltadorTaglist.Tag("SpecialStreams", $"LastGroupRead_{IteratingTagGroup.GroupName}")
                        If LastGroupReadTag Is Nothing Then
                            LastGroupReadTag = New Tag($"LastGroupRead_{IteratingTagGroup.GroupName}", "SpecialStreams", "N/A")
                            SpecialTags.Tags.Add(LastGroupReadTag)
                        End If
                        Dim msSinceLastPoll As Double = (Now() - IteratingTagGroup.LastPollTime).TotalMilliseconds
                        ' This holds the elapsed time as a whole-millisecond string, for example
                        ' "16000" when the last poll was 16 seconds ago.
                        LastGroupReadTag.Value = msSinceLastPoll.ToString("0")
                        ' A LastPollTime equal to Nothing (the default date) is excluded, so a
                        ' group that has never polled is not restarted. With 16000 ms elapsed,
                        ' 16000 > 15000 triggers a restart.
                        If msSinceLastPoll > 15000 AndAlso IteratingTagGroup.LastPollTime <> Nothing Then
                            ' Logging and StopReading/BeginRead run on a thread-pool task so this
                            ' loop does not wait for the restart. Each iteration captures its own
                            ' IteratingTagGroup.
                            Task.Run(Sub()
                                         AllBeltadorLog.AddLogItem("PLC Group Not Read for Abnormal Amount of Time, Restarting Thread",
                                                                   LogItem.DataservEvents.PLCNotReadForTooLong,
                                                                   $"Group {IteratingTagGroup.GroupName} has not been polled within the expected time. Restarting the thread",
                                                                   "", LogLevel.Warning)
                                         IteratingTagGroup.StopReading()
                                         IteratingTagGroup.BeginRead()
                                     End Sub)
                            ' Blocks this method for 2 seconds for every group that gets
                            ' restarted, so several stalled groups lengthen the call accordingly.
                            System.Threading.Thread.Sleep(2000)
                        End If
                    End If
                Next
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Error Parsing LastGroupRead Tags", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            Monitor_ParseBeltadorTags_Status(110)
            Try
                ' These LINQ queries use deferred execution. They are re-evaluated each time they
                ' are enumerated, including inside the circuit loop below, so they reflect the
                ' collections at that moment.
                Dim AllCycleCircuits = (From AllCycs As BeltadorCycle.Cycle In AllBeltadorCycles
                                        From AllCircs As BeltadorCycle.Circuit In AllCycs.Circuits
                                        Select AllCircs)

                Dim AllRunningCycleCircuits = (From AllCycs As BeltadorCycle.Cycle In AllRunningCycles
                                               From AllCircs As BeltadorCycle.Circuit In AllCycs.RunningCircuits
                                               Select AllCircs)



                For Each Circ In AllCycleCircuits
                    Monitor_ParseBeltadorTags_Status(111)
                    Dim tmpTag As Tag = AllBeltadorTaglist.Tag("SpecialStreams", $"{Circ.Name}.CircuitState")
                    If tmpTag Is Nothing Then
                        tmpTag = New Tag($"{Circ.Name}.CircuitState", "SpecialStreams", "N/A")
                        SpecialTags.Tags.Add(tmpTag)
                    End If

                    Dim errortag = RegularExpression.Parse(Circ.ErrorStepNumberTag)
                    Dim steptag = RegularExpression.Parse(Circ.StepNumberTag)
                    ' When the parsed expression is not a Tag, a temporary Tag is built around the
                    ' parse result, so the comparisons below can read .Value in the same way
                    ' either way.
                    Dim ErrorStepValue As Tag = If(TypeOf errortag Is Tag, CType(errortag, Tag), New Tag("TempErrorTag", "Temp", Circ.ErrorStepNumberTag, Tag.Tag_Type.Raw, 0, "N/A", errortag))
                    Dim StepNumberValue As Tag = If(TypeOf steptag Is Tag, CType(steptag, Tag), New Tag("TempStepTag", "Temp", Circ.StepNumberTag, Tag.Tag_Type.Raw, 0, "N/A", steptag))

                    Dim CorrespondingSkipCycles = From RunningCirc In AllRunningCycleCircuits
                                                  Where RunningCirc.Name = Circ.Name
                                                  Select RunningCirc
                    ' For a circuit of a running cycle, the state is 2 if the error step is above
                    ' 0, otherwise 1 if the step is above 0, otherwise 0. The value -999 covers
                    ' the case where neither tag is available.
                    If CorrespondingSkipCycles.Count > 0 Then
                        If ErrorStepValue IsNot Nothing AndAlso ErrorStepValue.Value > 0 Then
                            tmpTag.Value = 2
                        ElseIf StepNumberValue IsNot Nothing AndAlso StepNumberValue.Value > 0 Then
                            tmpTag.Value = 1
                        ElseIf StepNumberValue IsNot Nothing AndAlso StepNumberValue.Value <= 0 Then
                            tmpTag.Value = 0
                        Else
                            'What to do if something weird happens
                            tmpTag.Value = -999
                        End If
                    Else
                        ' For a circuit that is not running, the state is forced to 0 unless
                        ' EnableAdvanceCircuitState is set. With that item set, the state is left
                        ' as it was unless the skip check below applies.
                        Dim advanceCircuitStateItem As DataservEnvironmentItem = AllBeltadorEnvironmentItems("EnableAdvanceCircuitState")
                        If advanceCircuitStateItem IsNot Nothing AndAlso advanceCircuitStateItem.Value Then
                            ' State 3 is sticky: once set, the skip check is not repeated, and the
                            ' tag stays 3 until the circuit runs again or the environment item is
                            ' turned off.
                            If tmpTag.Value <> 3 Then
                                Dim StartingCycles = From AllSkips As BeltadorCycle.Cycle In AllRunningCycles
                                                     Where AllSkips.ConditionalCircuitSkips.Contains(Circ)
                                                     Select AllSkips
                                If StartingCycles.Count > 0 Then
                                    ' Only the first running cycle that lists this circuit among
                                    ' its conditional skips is used. Its scan items are fed into
                                    ' the skip expression, and a result that evaluates to False
                                    ' marks the circuit as skipped (3).
                                    Dim skipReason As String = ParseSkipConditionalMetaInserts(StartingCycles(0).ScanItems, Circ)
                                    Dim ConditionalExpressionValue = RegularExpression.Parse(skipReason)
                                    If Not ConditionalExpressionValue Then
                                        tmpTag.Value = 3
                                    Else
                                        'The value of conditional became unsatisfied. We will leave the state in the skip state to indicate a skip because were not sure what happened here.
                                    End If
                                End If
                            End If
                        Else
                            tmpTag.Value = 0
                        End If

                    End If
                    Monitor_ParseBeltadorTags_Status(112)
                Next

                For Each Cycle As BeltadorCycle.Cycle In AllBeltadorCycles
                    Monitor_ParseBeltadorTags_Status(113)
                    Dim tmpTag As Tag = AllBeltadorTaglist.Tag("SpecialStreams", $"{Cycle.Name}.CycleState")
                    If tmpTag Is Nothing Then
                        tmpTag = New Tag($"{Cycle.Name}.CycleState", "SpecialStreams", "N/A")
                        SpecialTags.Tags.Add(tmpTag)
                    End If

                    Dim CorresponingRunningCycles = From AllRunningCycle As BeltadorCycle.Cycle In AllRunningCycles
                                                    Where AllRunningCycle.Name = Cycle.Name
                                                    Select AllRunningCycle

                    ' A cycle that is not running is reported as 0.
                    If CorresponingRunningCycles.Count > 0 Then
                        'ERROR has higher priority then loop, so it is checked first. ERROR=2, LOOPED=1, then normal

                        Dim IsError As Boolean = False
                        Dim IsLooping As Boolean = False

                        ' All running circuits are scanned without stopping early. For example, if
                        ' circuit A has step 5 and error step 0, and circuit B has error step 3,
                        ' then IsError becomes True and the cycle state is 2.
                        For Each Circ As BeltadorCycle.Circuit In CorresponingRunningCycles(0).RunningCircuits
                            Dim ErrorStepTag As Tag = RegularExpression.Parse(Circ.ErrorStepNumberTag)
                            Dim Steptag As Tag = RegularExpression.Parse(Circ.StepNumberTag)

                            If ErrorStepTag IsNot Nothing AndAlso ErrorStepTag.Value > 0 Then
                                IsError = True
                            ElseIf Steptag IsNot Nothing AndAlso Steptag.Value > 0 Then
                                IsLooping = True
                            End If
                        Next
                        If IsError Then
                            tmpTag.Value = 2
                        ElseIf IsLooping Then
                            tmpTag.Value = 1
                        Else
                            tmpTag.Value = 0
                        End If
                    Else
                        tmpTag.Value = 0
                    End If
                    Monitor_ParseBeltadorTags_Status(114)
                Next
            Catch ex As Exception
                ' A failure here is logged at Info level and skips the rest of the circuit and
                ' cycle state updates for this pass. The pass still reaches the IsFirstRun reset
                ' below.
                AllBeltadorLog.AddLogItem("Error Parsing Cycle and Circuit State Status Tags", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            IsFirstRun = False
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failure Parsing Special Tags", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        ' The final checkpoint is reported even when the outer block failed, since it sits outside
        ' the Try.
        Monitor_ParseBeltadorTags_Status(115)
    End Sub

End Module
