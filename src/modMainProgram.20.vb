Imports DataservAnalytics
Imports DataservCycle
Imports DataservData
Imports DataservPLC.Device
Imports System.Reflection
Imports DataservPlugin
Imports AlveZa.KeySightStartCycleRequest
Imports System.IO
Imports DataservTranslation
Imports System.Runtime

Partial Public Module modMainProgram


    ''' <summary>
    ''' Handles a circuit that just completed
    ''' </summary>
    ''' <param name="ThisCircuit"></param>
    ''' <remarks></remarks>
    Private Sub EvaluateCompletedCircuit(ByVal ThisCircuit As Circuit)

        'this will tell us if we have any circuits that follow a circuit abort on this circuit
        Dim blNoFinalDataWritten As Boolean = Not ThisCircuit.FinalDataWritten
        ' "Aborted" in this log line means that no final data was written.
        AllDataservLog.AddLogItem("The Circuit Aborted Status of '" & ThisCircuit.Name & "' is " & blNoFinalDataWritten.ToString, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        'now, we may want to upload data for a spawned circuit.  
        Console.WriteLine("check if we are supposed to spawn.")
        ' Each follow-up circuit is checked and spawned on its own. An early Continue For skips
        ' only that one.
        For Each sc As SpawnedCircuit In ThisCircuit.SpawnedCircuits
            Dim blShouldSpawn As Boolean = False
            'now determine if it aborted or not
            If sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinishExceptFail Then
                'if the current circuit failed, skip, cause you can't possibly spawn
                If ThisCircuit.PassFail = Circuit.PassFailState.Fail Then
                    AllDataservLog.AddLogItem("Skipping Circuit for Previous Circuit Failure.",
                                              LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Continue For
                End If
                ' Otherwise, it's safe, so we CONTINUE to let this run
            End If

            If sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnPass Then
                'if the current circuit failed, skip, cause you can't possibly spawn
                If ThisCircuit.PassFail <> Circuit.PassFailState.Pass Then
                    AllDataservLog.AddLogItem("Skipping Circuit for Previous Circuit Failure.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Continue For
                End If
                ' Otherwise, it's safe, so we CONTINUE to let this run
            End If
            ' Without final data, OnFinal and OnPass never spawn, even after a pass. With final
            ' data, OnAbort never spawns.
            If blNoFinalDataWritten Then
                'is on abort, or on any finish, skip and any finish, or skip and any finish except fail (skip and any finish gets covered under any finish condition )
                If sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnAbort OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnAnyFinish OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinish OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinishExceptFail Then
                    blShouldSpawn = True
                End If
            Else
                'is on final, or on any finish, skip and any finish, skip and any finish except fail, or on pass (skip and any finish gets covered under any finish condition)
                If sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnFinal OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnAnyFinish OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinish OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinishExceptFail OrElse
                            sc.SpawnStyle = SpawnedCircuit.SpawnStyles.OnPass Then    'covers the cases of final data trigger, or any finish skip, 
                    blShouldSpawn = True
                End If
            End If

            'we should spawn this circuit if blShouldSpawn is true
            If blShouldSpawn = True Then
                'time to spawn the circuit
                Dim sSpawnResult = ""
                Console.WriteLine("add spawned circuit")

                ' sSpawnResult is discarded here, so a spawn failure is visible only in the log.
                AddSpawnedCircuit(sc.Name, ThisCircuit.Cycle, sSpawnResult)
            End If
        Next
        ' ExpectingOutput is False for skipped circuits, so this notice comes only from circuits
        ' that actually ran.
        If blNoFinalDataWritten = True And ThisCircuit.ExpectingOutput = True Then
            'we determined that this circuit aborted, and its running on its final data trigger.  
            AllDataservLog.AddLogItem("Adding notification for No Final Data Trigger.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            NotifyAllClients("Final Data Was Not Written for '" & ThisCircuit.Name & "' Started On '" & ThisCircuit.CircuitStartTime.ToString & "'!  The Step Number History indicates the Circuit was not Aborted, but no Final Data Trigger was supplied.")
        End If
        ' Removal comes only after the spawn loop, so this circuit still counts as running while
        ' its follow-ups are added or skipped. A skipped follow-up re-enters this method, and that
        ' keeps its count check from closing the cycle early.
        AllRunningCycles.Item(ThisCircuit.Cycle).RunningCircuits.Remove(ThisCircuit)
        ' Handle the timer if running
        If ThisCircuit.ElapsedUpdateTimer IsNot Nothing Then
            ThisCircuit.ElapsedUpdateTimer.Stop()
        End If
        AllDataservLog.AddLogItem("Removed Circuit '" & ThisCircuit.Name & "' from Cycle '" & ThisCircuit.Cycle & "'", LogItem.DataservEvents.CircuitRemovedFromActiveCycle, LogLevel.Info)
        ' At zero, this was the last running circuit of the cycle, so the cycle is closed and
        ' dropped from AllRunningCycles.
        If AllRunningCycles.Item(ThisCircuit.Cycle).RunningCircuits.Count = 0 Then
            'this was the last circuit on the path, so remove the item from the allruningcycles collection
            Try
                ' A failed analytics event or CloseDate update is only logged. The cycle is still
                ' removed below.
                Analytics.Instance.Event("Cycle Completed", "Cycle Id", AllRunningCycles.Item(ThisCircuit.Cycle).CycleID.ToString)

                DataservSystemDatabase.QuickNonQuery("UPDATE Cycle SET CloseDate = GetDate() WHERE Cycle_ID = " & AllRunningCycles.Item(ThisCircuit.Cycle).CycleID.ToString)

            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to Close Cycle " & AllRunningCycles.Item(ThisCircuit.Cycle).Name & " with CycleID " & AllRunningCycles.Item(ThisCircuit.Cycle).CycleID.ToString, LogItem.DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)

            End Try

            ' This runs before the removal, because the Sniffers list is reached through the
            ' running cycle entry.
            For Each sni In AllRunningCycles.Item(ThisCircuit.Cycle).Sniffers
                GbipDeviceCollection.Item(sni).InCycle = False
            Next

            AllRunningCycles.Remove(AllRunningCycles.Item(ThisCircuit.Cycle))
            AllDataservLog.AddLogItem("Removed Cycle '" & ThisCircuit.Cycle & "' from running cycles, new Cycle count = " & AllRunningCycles.Count, LogItem.DataservEvents.CycleRemovedFromActiveCycles, LogLevel.Info)
        Else
            AllDataservLog.AddLogItem("Circuit '" & ThisCircuit.Name & "' has completed, and Cycle '" & AllRunningCycles.Item(ThisCircuit.Cycle).Name & "' Still has " & AllRunningCycles.Item(ThisCircuit.Cycle).RunningCircuits.Count.ToString & " circuits running.  Cycle will remain in AllRuningCycles", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        End If
    End Sub

    ''' <summary>
    ''' This takes the scan items for recipe lookup and writing from si. The skip conditional still
    ''' reads the cycle's own ScanItems. sCycle must be in both AllDataservCycles and
    ''' AllRunningCycles.
    ''' </summary>
    Public Sub AddSpawnedCircuit_NoCycle(ByVal sCircuit As String, ByVal sCycle As String, ByRef sSpawnResult As String, si As ScanItemCollection)

        'added this condition to allow for the possiblity of a failure of the cycle to start.
        'first, clone the orginial circuit
        Dim NewCircuit As Circuit = Nothing
        Try
            ' The new circuit comes from the configured definition, looked up by cycle name and
            ' then circuit name. A failure is logged and rethrown to the caller.
            NewCircuit = DirectCast([Global].Functions.Clone(AllDataservCycles.Item(sCycle).Circuits.Item(sCircuit)), Circuit)
        Catch ex As Exception
            'cloning a circuit failed, bail
            AllDataservLog.AddLogItem("Failed to Clone Cycle '" & sCycle & "' from Dataserv Cyclces Collection.", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
            Throw ex
        End Try
        Dim RecipeForCircuit As Recipe = Nothing
        'now, get a recipe for the circuit.  
        If AllRunningCycles.Item(sCycle).IsRunThisModel = True Then
            ' The loop does not stop at the first match, so the last recipe whose
            ' RunThisModelCircuit equals sCircuit wins. The match is case-sensitive.
            For Each sc As Recipe In AllRunningCycles.Item(sCycle).RunThisModelRecipes
                If sc.RunThisModelCircuit.Equals(sCircuit) = True Then
                    RecipeForCircuit = sc
                End If
            Next
        Else
            RecipeForCircuit = Startcycle_GetRecipe(NewCircuit, si, sSpawnResult, AllRunningCycles.Item(sCycle).Request, False)
        End If

        ' With no recipe, the circuit gets no database row and no running entry. sSpawnResult
        ' keeps whatever Startcycle_GetRecipe wrote.
        If RecipeForCircuit Is Nothing Then
            'this circuit has failed to have a recipe association
            'this shouldn't have happend, but we want to accounnt for it for the odd instance that it does.
            AllDataservLog.AddLogItem("Failed to assign any recipe to spawning circuit '" & sCircuit & "'.", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            Exit Sub
        End If
        NewCircuit.CircuitStartTime = Now()
        NewCircuit.ActiveRecipe = RecipeForCircuit

        Try
            ' The recipe is stored as Base64, so it adds no quotes to the statement. Quotes in the
            ' name are doubled. The INSERT and SELECT @@IDENTITY run as one batch, and the first
            ' cell of the first table is the new Circuit_ID.
            Dim DsResult As DataSet = DataservSystemDatabase.QuickQuery("INSERT INTO Circuit (Cycle_Id, Recipe, CircuitName, InsertDate) VALUES(" & AllRunningCycles.Item(sCycle).CycleID.ToString & ", '" & [Global].Functions.SerializeToBase64(NewCircuit.ActiveRecipe) & "','" & Replace(NewCircuit.Name, "'", "''") & "',GetDate()) SELECT @@IDENTITY")
            ' On a Nothing result or an exception, CircuitID keeps the value the clone got, and
            ' the spawn still goes ahead.
            If DsResult IsNot Nothing Then
                NewCircuit.CircuitID = CType(DsResult.Tables(0).Rows(0)(0), Long)
            Else
                AllDataservLog.AddLogItem("Failed to write row to 'Circuit' Table" & NewCircuit.Name & "'", LogItem.DataservEvents.DatabaseWriteFailed, LogLevel.Info)
            End If

        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to write recipe for Circuit '" & NewCircuit.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace,
                                      LogLevel.Info)
        End Try

        'now, see if we should skip this new cloned circuit
        Dim blNotifyByPlugin As Boolean =
                    PluginManager.Plugins.Any(Function(x) x.Reason = AbstractPlugin.PluginCallReason.XPathSkip)
        ' A skipped circuit is marked finished with final data and no expected output. Its
        ' completion then takes the final-data branch, can spawn its own follow-ups, and raises no
        ' missing-final-data notice. It is never added to RunningCircuits.
        If RegularExpression.Parse(ParseSkipConditionalMetaInserts(AllRunningCycles.Item(sCycle).ScanItems, NewCircuit, Nothing), Nothing) OrElse blNotifyByPlugin Then
            'the circuit will be skipped
            AllDataservLog.AddLogItem("Removing Circuit '" & NewCircuit.Name & "' due to skip conditional evaluating as true.", LogItem.DataservEvents.CircuitSkipped, LogLevel.Info)
            'notify on circuit skip
            PluginManager.Plugins.ForEach(Sub(x) x.NotifyOfEvent(AbstractPlugin.PluginCallReason.XPathSkip, NewCircuit))
            NewCircuit.ExpectingOutput = False
            NewCircuit.FinalDataWritten = True
            EvaluateCompletedCircuit(NewCircuit)
        Else
            'write the recipe
            Try

                ' The circuit is added to RunningCircuits only after its recipe is written. On
                ' failure, the Circuit row inserted above stays in the database.
                If WriteRecipe(NewCircuit, si, sSpawnResult) = False Then
                    AllDataservLog.AddLogItem("Failed to write Spawned Circuit recipe for Circuit '" & sCircuit & "' in Cycle '" & sCycle & "' Response: '" & sSpawnResult & "'.", LogItem.DataservEvents.RecipeWriteFailed, LogLevel.Info)
                    Exit Sub  'just wasn't meant to be.
                End If
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to write Spawned Circuit recipe for Circuit '" & sCircuit & "' in Cycle '" & sCycle & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                Exit Sub  'just wasn't meant to be.
            End Try
            'and add the circuit to the running circuits collection
            AllRunningCycles.Item(sCycle).RunningCircuits.Add(NewCircuit)
        End If
    End Sub

    ''' <summary>
    ''' Same as AddSpawnedCircuit_NoCycle, but it uses the running cycle's ScanItems throughout.
    ''' </summary>
    Public Sub AddSpawnedCircuit(ByVal sCircuit As String, ByVal sCycle As String, ByRef sSpawnResult As String)

        'added this condition to allow for the possiblity of a failure of the cycle to start.
        'first, clone the orginial circuit
        Dim NewCircuit As Circuit = Nothing
        Try
            NewCircuit = DirectCast([Global].Functions.Clone(AllDataservCycles.Item(sCycle).Circuits.Item(sCircuit)), Circuit)
        Catch ex As Exception
            'cloning a circuit failed, bail
            AllDataservLog.AddLogItem("Failed to Clone Cycle '" & sCycle & "' from Dataserv Cyclces Collection.", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
            Throw ex
        End Try
        Dim RecipeForCircuit As Recipe = Nothing
        'now, get a recipe for the circuit.  
        If AllRunningCycles.Item(sCycle).IsRunThisModel = True Then
            For Each sc As Recipe In AllRunningCycles.Item(sCycle).RunThisModelRecipes
                If sc.RunThisModelCircuit.Equals(sCircuit) = True Then
                    RecipeForCircuit = sc
                End If
            Next
        Else
            RecipeForCircuit = Startcycle_GetRecipe(NewCircuit, AllRunningCycles.Item(sCycle).ScanItems, sSpawnResult, AllRunningCycles.Item(sCycle).Request, False)
        End If

        If RecipeForCircuit Is Nothing Then
            'this circuit has failed to have a recipe association
            'this shouldn't have happend, but we want to accounnt for it for the odd instance that it does.
            AllDataservLog.AddLogItem("Failed to assign any recipe to spawning circuit '" & sCircuit & "'.", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            Exit Sub
        End If
        NewCircuit.CircuitStartTime = Now()
        NewCircuit.ActiveRecipe = RecipeForCircuit

        Try
            Dim DsResult As DataSet = DataservSystemDatabase.QuickQuery("INSERT INTO Circuit (Cycle_Id, Recipe, CircuitName,InsertDate) VALUES(" & AllRunningCycles.Item(sCycle).CycleID.ToString & ", '" & [Global].Functions.SerializeToBase64(NewCircuit.ActiveRecipe) & "','" & Replace(NewCircuit.Name, "'", "''") & "',GetDate()) SELECT @@IDENTITY")
            If DsResult IsNot Nothing Then
                NewCircuit.CircuitID = CType(DsResult.Tables(0).Rows(0)(0), Long)
            Else
                AllDataservLog.AddLogItem("Failed to write row to 'Circuit' Table" & NewCircuit.Name & "'", LogItem.DataservEvents.DatabaseWriteFailed, LogLevel.Info)
            End If

        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to write recipe for Circuit '" & NewCircuit.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace,
                                      LogLevel.Info)
        End Try

        'now, see if we should skip this new cloned circuit
        Dim blNotifyByPlugin As Boolean =
                    PluginManager.Plugins.Any(Function(x) x.Reason = AbstractPlugin.PluginCallReason.XPathSkip)
        If RegularExpression.Parse(ParseSkipConditionalMetaInserts(AllRunningCycles.Item(sCycle).ScanItems, NewCircuit, Nothing), Nothing) OrElse blNotifyByPlugin Then
            'the circuit will be skipped
            AllDataservLog.AddLogItem("Removing Circuit '" & NewCircuit.Name & "' due to skip conditional evaluating as true.", LogItem.DataservEvents.CircuitSkipped, LogLevel.Info)
            'notify on circuit skip
            PluginManager.Plugins.ForEach(Sub(x) x.NotifyOfEvent(AbstractPlugin.PluginCallReason.XPathSkip, NewCircuit))
            NewCircuit.ExpectingOutput = False
            NewCircuit.FinalDataWritten = True
            EvaluateCompletedCircuit(NewCircuit)
        Else
            'write the recipe
            Try
                If WriteRecipe(NewCircuit, AllRunningCycles.Item(sCycle).ScanItems, sSpawnResult) = False Then
                    AllDataservLog.AddLogItem("Failed to write Spawned Circuit recipe for Circuit '" & sCircuit & "' in Cycle '" & sCycle & "'", LogItem.DataservEvents.RecipeWriteFailed, LogLevel.Info)
                    Exit Sub  'just wasn't meant to be.
                End If
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to write Spawned Circuit recipe for Circuit '" & sCircuit & "' in Cycle '" & sCycle & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                Exit Sub  'just wasn't meant to be.
            End Try
            'and add the circuit to the running circuits collection
            AllRunningCycles.Item(sCycle).RunningCircuits.Add(NewCircuit)
        End If
    End Sub
End Module
