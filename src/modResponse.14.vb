#Region " Imports "

Imports System.Reflection
Imports System.Text
Imports System.IO
Imports AlveZa.Components.Communications
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports AlveZa.Components.Images
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Baan
Imports AlveZa.Components.Synchronization
Imports AlveZa.Components.KeyComponents
Imports AlveZa.Components.Attachments
Imports AlveZa.Components.WorkOrders
Imports AlveZa.Components.FileTemplates
Imports AlveZa.Global
Imports AlveZa.Components.WorkOrders.LookupProperty
Imports DataservData
Imports BeltadorGlobal
Imports DataservCustomizations
Imports DataservCycle

#End Region

Partial Module modResponse

#Region " StartCycle Processing "

    ''' <summary>
    ''' Handles a StartCycle request. It checks operator permission, builds and validates the scan
    ''' items, and resolves the cycles to start. It runs recipe, PLC-state and watchdog checks per
    ''' cycle, then starts each cycle that passed. Because it is an Async Sub, callers cannot await
    ''' it. Every exit, including each Exit Sub below, passes through the Finally block, which
    ''' builds and sends the reply. So blnSuccess and sbResponse must already hold the outcome
    ''' before any Exit Sub.
    ''' </summary>
    Private Async Sub RespondStartCycle(ByVal myRequest As Request)
        Dim sbResponse As New StringBuilder

        ' Starts True and is cleared by failures or overwritten by watchdog results below. The
        ' Finally block reads it to choose between the success reply and the failure reply.
        Dim blnSuccess As Boolean = True

        Try
            Dim UserName As String = Nothing
            If myRequest.QueryString.ContainsKey("Name") Then
                UserName = CStr(myRequest.QueryString("Name"))
                ' The save is started with Task.Run and not awaited. It runs alongside the rest of
                ' the start, and any exception it throws is never seen by this method.
                Task.Run(Sub() SaveOperatorToSettings(UserName))
            End If

            'Make sure user has operator permissions before executing.
            Dim blnUserOk As Boolean = False
            ' The operator ID from the query string is the key for the permission lookups below.
            Dim strMach As String = CStr(myRequest.QueryString("OPID"))
            ' The first enabled customization picks which permission lookup applies. When neither
            ' is enabled, every operator passes.
            Try
                If CustomizationHandler.GetInstance().IsEnabled("TETRA WINDOW ENABLE") Then
                    blnUserOk = getEmployeeFullSecurity(strMach, "AHRUNTEST", "UVDL Manuf Final Assembly Run Test Certification")

                ElseIf CustomizationHandler.GetInstance().IsEnabled("MELREMEX FENDENO CHARGER SECURITY") Then

                    ' Same lookup as above, with a different permission key and role name.
                    blnUserOk = getEmployeeFullSecurity(strMach, "CHARGE_BOARD", "Standard Operator")

                Else
                    blnUserOk = True
                End If
            Catch ex As Exception
                ' When a lookup throws, blnUserOk keeps its False starting value, so the request
                ' is refused with the permission message instead of going on.
                AllBeltadorLog.AddLogItem("Fendeno custom security failure", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

            ' A refused operator skips all cycle work; the Finally block sends this message.
            If blnUserOk = False Then
                sbResponse.AppendLine("User does not have operator permissions")
                blnSuccess = False
            Else

                Dim strError As String = ""
                Dim blnNoStartCycles As Boolean = False

                'AddScanItems to environment if possible.
                Dim siOutGoing As ScanItemCollection = Nothing
                'First try to start cycle with the Scanitems that came in on the request, this is relative to the old system
                'where the HMI sends the scanitems with the request.  If there are no scan items or they are invalid then proceed to the 
                'newer system where the form of scanning is defined by the cycle page "R-Scan Values Need to Be Filled In Before Cycle Start"
                If myRequest.Client Is DummyClient AndAlso myRequest.QueryString.ContainsKey("IsOutgoing") AndAlso myRequest.QueryString("IsOutgoing").Equals("True") Then
                    ' This path is taken only for DummyClient requests marked IsOutgoing=True.
                    ' Scan items come from LoadScanItems and are filled from the query string, and
                    ' ValidateScan is never called on this path. For example, a query key "Model"
                    ' sets the value of the scan item named Model.
                    siOutGoing = LoadScanItems()


                    'add data that came in on the request to siOutgoing
                    For Each itm As ScanItem In siOutGoing
                        ' Scan items with no matching query key keep the value LoadScanItems gave
                        ' them.
                        If myRequest.QueryString.ContainsKey(itm.Name) Then itm.Value = CStr(myRequest.QueryString(itm.Name))
                    Next

                Else

                    ' isSecondPass is passed to both ValidateScan calls in this branch; the
                    ' customization check below switches it to False.
                    Dim isSecondPass As Boolean = True

                    If BeltadorCustomizations.CustomizationHandler.GetInstance().IsEnabled("MELREMEX_LAX_SALESORDERLOAD") Then
                        isSecondPass = False
                    End If

                    'Proceed with sent in scan items
                    If Not ValidateScan(myRequest, siOutGoing, strError, isSecondPass) Then
                        ' ValidateScan reports its failure through strError, which becomes the
                        ' reply text.
                        AllBeltadorLog.AddLogItem("Validate Scan Failed", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                        sbResponse.AppendLine(strError)
                        blnSuccess = False
                        ' Exit Sub still runs the Finally block, which sends the failure reply
                        ' built here.
                        Exit Sub
                    Else

                        'Add item to scanitems here if customization to allow user to select cycle type on cycle page is enabled
                        If GetEarlyConditionalScans()?.Length > 0 Then

                            ' Runs only when GetEarlyConditionalScans returns a non-empty array. A
                            ' Nothing result makes the ?.Length comparison Nothing, which If
                            ' treats as False. The conditional items are gathered against the
                            ' first configured cycle, with an empty recipe collection, before the
                            ' real cycles are resolved.
                            Dim blnConditionalScans As Boolean = Await GetVariableIncommingScanItems(myRequest, AllBeltadorCycles(0), siOutGoing, New RecipeCollection, Nothing, True)

                            'Fill OPID
                            For Each itm As ScanItem In siOutGoing
                                ' Items added by the conditional step are filled from the query
                                ' string the same way as the original ones.
                                If myRequest.QueryString.ContainsKey(itm.Name) Then itm.Value = CStr(myRequest.QueryString(itm.Name))
                            Next

                            ' The second validation runs only when the conditional step returned
                            ' True; a False result leaves the first validation's outcome standing.
                            If blnConditionalScans AndAlso Not ValidateScan(myRequest, siOutGoing, strError, isSecondPass) Then
                                AllBeltadorLog.AddLogItem("Validate Scan Failed", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                                sbResponse.AppendLine(strError)
                                blnSuccess = False
                                Exit Sub
                            End If
                        End If

                    End If

                    'Galradex Generate appropriate serial number.
                    If CustomizationHandler.GetInstance().IsEnabled("GalradexSerialCreate") OrElse CustomizationHandler.GetInstance().IsEnabled("GalradexSerialCreate_CondoPack") Then
                        AllBeltadorLog.AddLogItem("Running 'RunGalradexSerialLogic' - This should be first pass", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        ' Runs when either serial-creation customization is on. The called logic
                        ' signals failure by setting the "Serial Number" item to the text ERROR,
                        ' which is checked next.
                        RunGalradexSerialLogic(siOutGoing, myRequest)
                        If siOutGoing.Item("Serial Number").Value = "ERROR" Then
                            ' A failure here ends the whole request, not just one cycle.
                            AllBeltadorLog.AddLogItem("'ERROR' Ruturned From 'RunGalradexSerialLogic'", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                            sbResponse.AppendLine("Failure determining Unit ID, Invalid Scan")
                            blnSuccess = False
                            Exit Sub
                        End If
                    End If

                    'Carrier Model Number Transformation (try adding '-SER*' to the end of the model number)
                    If CustomizationHandler.GetInstance().IsEnabled("CarrierModelTransformation") Then
                        ' The converted "Model Number" value is written to the outgoing "Model"
                        ' item, so later recipe lookups see the transformed model.
                        siOutGoing.OutgoingItem("Model").Value = CStr(ConvertCarrierModelNumber(siOutGoing.Item("Model Number").Value))
                    End If

                End If

                ' Returns Nothing when no cycle applies, and strError then holds the reason that
                ' is added to the reply.
                Dim Cycles = StartCycle_GetCurrentCycle(myRequest, strError, siOutGoing)

                'check to see if cycles is empty here. If it is then exit gracefully with description.
                If Cycles Is Nothing Then
                    AllBeltadorLog.AddLogItem("Cycles is empty, CYCLE scan item did not evaluate.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    blnNoStartCycles = True
                    ' The reason from StartCycle_GetCurrentCycle is passed on in the reply text.
                    sbResponse.AppendLine(String.Format("No Cyles To Start - {0}", strError))
                    blnSuccess = False
                    Exit Sub
                End If

                AllBeltadorLog.AddLogItem($"Attempting StartCycle with Relevent Cycles Count: {Cycles.Count} and Scan Items: {siOutGoing.ToString()}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                ' There is one slot per cycle. A slot stays Nothing unless that cycle passes every
                ' check in the loop below, and the start loop afterwards only starts cycles whose
                ' incs slot was filled. Example: with 3 cycles where cycle 1 fails the step-number
                ' check, incs(0) and incs(2) are set, so only cycles 0 and 2 are started.
                Dim incs(Cycles.Count - 1) As IEnumerable(Of Circuit)
                Dim recs(Cycles.Count - 1) As RecipeCollection

                ' Cycles are checked from last to first, while the start loop further down runs
                ' from first to last.
                For i As Integer = Cycles.Count - 1 To 0 Step -1

                    ' Reset for each cycle, so a failure in one cycle does not stop the next cycle
                    ' from being checked.
                    blnNoStartCycles = False

                    Dim c As Cycle = Cycles(i)

                    'Need to get the circuit collection at a minimum.  Cycle and circuit tags?
                    Dim incomingCircuits = From cir As Circuit In c.Circuits Where Not String.IsNullOrEmpty(cir.StartOnScanTag)
                    ' Both are deferred LINQ queries over c.Circuits filtered on StartOnScanTag.
                    ' Each Count and index below evaluates them again against the current
                    ' circuits.
                    Dim conditionalIncommingCircuits = From cir As Circuit In c.Circuits Where Not String.IsNullOrEmpty(cir.StartOnScanTag)

                    'Perform GetRecipe for all circuits in the cycle based on StartOnScan enabled.
                    Dim recipes As New RecipeCollection

                    ' Each successful circuit adds exactly one entry to recipes, and a circuit
                    ' with an empty Recipe adds Nothing. This keeps recipes(x) lined up with
                    ' incomingCircuits(x), which the skip evaluation further down relies on.
                    For x As Integer = 0 To incomingCircuits.Count - 1

                        Dim r As Recipe = Nothing
                        If incomingCircuits(x).Recipe <> "" Then
                            Try
                                ' An exception from the lookup is logged and treated the same as a
                                ' Nothing result.
                                r = Startcycle_GetRecipe(incomingCircuits(x), siOutGoing, strError, myRequest, False)
                            Catch ex As Exception
                                r = Nothing
                                AllBeltadorLog.AddLogItem("Failed to get recipe", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                            End Try
                            If r Is Nothing Then
                                blnNoStartCycles = True
                                sbResponse.AppendLine(String.Format("Did Not Start {0} - {1}", c.Name, strError))
                                blnSuccess = False
                                ' Continue For here continues the inner circuit loop, not the
                                ' cycle loop. The failed circuit adds no recipe, and
                                ' blnNoStartCycles makes the cycle loop skip this cycle at the
                                ' check further down.
                                Continue For
                            End If
                        End If
                        recipes.Add(r)
                    Next

                    'Exactly like above but uses circuits that start on conditional scan.
                    If Not blnNoStartCycles Then
                        ' This pass only checks that each circuit yields a recipe. The recipes it
                        ' gets are discarded, and the first failure ends the pass.
                        For x As Integer = 0 To conditionalIncommingCircuits.Count - 1
                            If Startcycle_GetRecipe(conditionalIncommingCircuits(x), siOutGoing, strError, myRequest, False) Is Nothing Then
                                sbResponse.AppendLine(String.Format("Did Not Start {0} - {1}", c.Name, strError))
                                blnSuccess = False
                                blnNoStartCycles = True
                                Exit For
                            End If
                        Next
                    End If

                    ' Only the first serial-creation flag, not its condo-pack variant, generates a
                    ' serial here. It does so only when at least one recipe was collected and the
                    ' "Serial" item is blank.
                    If CustomizationHandler.GetInstance().IsEnabled("GalradexSerialCreate") Then
                        If recipes.Count > 0 Then
                            If siOutGoing.Item("Serial").Value = "" Then
                                AllBeltadorLog.AddLogItem("Generating Serial Number Because Serial Is Blank", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                Try
                                    GenerateGalradexSerialNumber(siOutGoing, myRequest)
                                Catch ex As Data.NoNullAllowedException
                                    AllBeltadorLog.AddLogItem("Failed to generate serial number.", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                End Try
                                ' Whether generation threw or just left the value blank, a blank
                                ' "Serial" ends the whole request, not only this cycle.
                                If siOutGoing.Item("Serial").Value = "" Then
                                    sbResponse.AppendLine(String.Format("Did Not Start {0} - Could not Generate Serial Number, See log for details.", c.Name))
                                    blnSuccess = False
                                    Exit Sub
                                End If
                            Else
                                AllBeltadorLog.AddLogItem("Not running 'GenerateGalradexSerialNumber' Because Serial Is Filled In", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            End If
                        End If
                    End If


                    'Begin Error Handling
                    'Begin Error Handling
                    'Begin Error Handling

                    If blnNoStartCycles Then
                        ' Every earlier per-cycle failure leaves the cycle here, after the serial
                        ' step above has already run.
                        Continue For
                    End If

                    If Cycles.Count = 0 Then
                        sbResponse.AppendLine(String.Format("{0} - {1}", c.Name, strError))
                        blnNoStartCycles = True
                        Continue For
                    End If

                    ' A cycle with no circuits at all is refused.
                    If c.Circuits.Count = 0 Then
                        AllBeltadorLog.AddLogItem(String.Format("Did Not Start {0} - {1}", c.Name, " Has no Circuits associated with it."), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                        sbResponse.AppendLine(String.Format("Did Not Start {0} - {1}", c.Name, " Has no Circuits associated with it."))
                        blnSuccess = False
                        blnNoStartCycles = True
                        Continue For
                    End If

                    'First if cycle is already running, do not start
                    If AllRunningCycles.Item(c.Name) IsNot Nothing Then
                        ' AllRunningCycles.Item gives Nothing for a name that is not running. A
                        ' non-Nothing result means this cycle is still running, so it is refused.
                        AllBeltadorLog.AddLogItem(String.Format("Did Not Start {0} - Is already in the list of Running Cycles.", c.Name), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                        sbResponse.AppendLine(String.Format("Did Not Start {0} - Is already in the list of Running Cycles.", c.Name))
                        blnSuccess = False
                        blnNoStartCycles = True
                        Continue For
                    End If

                    Dim slErrors As SpecialResult = Nothing

                    ' The EarlyWatchdogProcessing environment item switches on a watchdog check
                    ' before the conditional scans. Value is compared with both True and -1 so
                    ' that either a Boolean or a numeric stored value turns it on.
                    Dim objEI As DataservEnvironmentItem = AllBeltadorEnvironmentItems.Item("EarlyWatchdogProcessing")
                    If (objEI IsNot Nothing AndAlso (objEI.Value = True OrElse objEI.Value = -1)) Then
                        AllBeltadorLog.AddLogItem("Performing Watchdog Early.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        Dim blnCheckedOk As Boolean = False

                        Dim EarlyWatchdogCycleCatch As Tuple(Of SpecialResult, Boolean, String, Boolean, Boolean) = Nothing

                        Try
                            ' An exception from the check is swallowed. The tuple then stays
                            ' Nothing, none of the flags below change, and the cycle carries on.
                            EarlyWatchdogCycleCatch = Await PerformWatchdogCycleCheck(True, c, slErrors,
                                                                                 strError, myRequest, siOutGoing)

                        Catch ex As Exception

                        End Try

                        If Not EarlyWatchdogCycleCatch Is Nothing Then

                            ' Tuple fields: Item1 is the error result and Item2 makes the loop
                            ' skip the rest of this cycle. Item3 is text added to the reply, Item4
                            ' the new blnSuccess, and Item5 the new blnNoStartCycles.
                            slErrors = EarlyWatchdogCycleCatch.Item1
                            blnCheckedOk = EarlyWatchdogCycleCatch.Item2
                            sbResponse.AppendLine(EarlyWatchdogCycleCatch.Item3)
                            ' Item4 and Item5 replace blnSuccess and blnNoStartCycles outright
                            ' instead of combining with their earlier values.
                            blnSuccess = EarlyWatchdogCycleCatch.Item4
                            blnNoStartCycles = EarlyWatchdogCycleCatch.Item5
                        End If



                        If blnCheckedOk = True Then Continue For
                    End If

                    'Conditional processing
                    Dim blnCondCheck As Boolean = Await GetVariableIncommingScanItems(myRequest, c, siOutGoing, recipes, Nothing, False)


                    ' With the condo-pack flag on, a False result from the conditional step fails
                    ' the request. Before leaving, it copies KeyComponent.xml into the Log folder
                    ' under a name built from the "Scan Work Order" query value.
                    If blnCondCheck = False AndAlso CustomizationHandler.GetInstance().IsEnabled("GalradexSerialCreate_CondoPack") Then
                        AllBeltadorLog.AddLogItem("No Key Component Data, Station 8 requires that there be Key Components", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                        sbResponse.AppendLine("No Key Components Found to Check!")
                        blnSuccess = False
                        Dim strWO As String = CStr(myRequest.QueryString("Scan Work Order"))
                        Dim strLogFolder As String = Path.GetFullPath(Configuration.ConfigurationDataPath & "Log\")
                        ' GetFullPath resolves any ".." segments before the containment test
                        ' below.
                        Dim strSnapshotPath As String = Path.GetFullPath(Configuration.ConfigurationDataPath & "Log\" & strWO & "_KeyComponentSnapshot.xml")
                        ' The copy happens only when the resolved path still lies under the Log
                        ' folder. For example, a work order "..\x" resolves to
                        ' x_KeyComponentSnapshot.xml beside the Log folder, fails StartsWith, and
                        ' only the notice is logged. An existing snapshot of the same name is
                        ' overwritten.
                        If strSnapshotPath.StartsWith(strLogFolder, StringComparison.OrdinalIgnoreCase) Then
                            System.IO.File.Copy(Configuration.ConfigurationDataPath & "KeyComponent.xml", strSnapshotPath, True)
                        Else
                            AllBeltadorLog.AddLogItem("Key Component snapshot not written, work order does not name a file in the log folder.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                        End If
                        ' Exit Sub ends the whole request, not just this cycle; the Finally block
                        ' sends the failure text.
                        Exit Sub
                    End If

                    'Galradex Generate appropriate serial number for CONDO PACK.
                    If blnCondCheck = True Then


                        'Need to check for scan items again before we get to any checkes on serial numbers or models
                        'Intermittent issue wile in customer where parts wrong and failed on Serial form but partially loaded key component data
                        If ValidateScan(myRequest, siOutGoing, strError, False) = False Then
                            ' Scan items are checked again after the conditional step, with
                            ' isSecondPass False, because that step may have added or changed
                            ' items. A failure ends the request.
                            AllBeltadorLog.AddLogItem("Scan was not Validated, exiting start cycle routine", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            sbResponse.AppendLine(strError)
                            blnSuccess = False
                            Exit Sub
                        End If

                        If CustomizationHandler.GetInstance().IsEnabled("GalradexSerialCreate_CondoPack") Then
                            If recipes.Count > 0 Then
                                AllBeltadorLog.AddLogItem("Running 'RunGalradexSerialLogic' with scan items, second pass.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                ' Second pass of the serial logic with the scan items after the
                                ' conditional step. If "Serial" is still blank afterwards, one is
                                ' taken or generated below.
                                RunGalradexSerialLogic(siOutGoing, myRequest)
                                If siOutGoing.Item("Serial").Value = "" Then
                                    If siOutGoing.Item("Model Number").Value.Contains("-SER") Then
                                        ' A "Model Number" containing "-SER", such as "X-SER1",
                                        ' takes its serial from the "HeatModuleSerial" item
                                        ' without generating one.
                                        siOutGoing.Item("Serial").Value = siOutGoing.Item("HeatModuleSerial").Value
                                    Else
                                        AllBeltadorLog.AddLogItem("Generating Condo Pack Serial Number Because Serial is Blank", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                        Dim strGenError As String = ""
                                        Try
                                            GenerateGalradexSerialNumber(siOutGoing, myRequest)
                                        Catch ex As Data.NoNullAllowedException
                                            AllBeltadorLog.AddLogItem("Failed to generate Condo Pack serial number.", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                        End Try
                                        ' Three failure results are told apart: the item holding
                                        ' DBNull, a blank string, or the ERROR text. Each one
                                        ' logs, notifies all clients, sends a bad-command reply
                                        ' and leaves.
                                        If CObj(siOutGoing.Item("Serial").Value) Is System.DBNull.Value Then
                                            AllBeltadorLog.AddLogItem("Serial Generation Failed [NULL]: '" & strGenError & "'", LogItem.DataservEvents.CircuitProcessError, LogLevel.Info)
                                            NotifyAllClients("Serial Generation Failed: '" & strGenError & "'")
                                            ' RespondBadCommand replies here. Exit Sub then runs
                                            ' the Finally block, which also sends a reply based on
                                            ' blnSuccess and sbResponse.
                                            RespondBadCommand(myRequest, "Could not Generate Serial Number, See log for details.")
                                            Exit Sub
                                        ElseIf siOutGoing.Item("Serial").Value = "" Then
                                            AllBeltadorLog.AddLogItem("Serial Generation Failed [Blank]: '" & strGenError & "'", LogItem.DataservEvents.CircuitProcessError, LogLevel.Info)
                                            NotifyAllClients("Serial Generation Failed: '" & strGenError & "'")
                                            RespondBadCommand(myRequest, "Could not Generate Serial Number, See log for details.")
                                            Exit Sub
                                        ElseIf siOutGoing.Item("Serial").Value = "ERROR" Then
                                            AllBeltadorLog.AddLogItem("Serial Generation Failed [ERROR]: '" & strGenError & "'", LogItem.DataservEvents.CircuitProcessError, LogLevel.Info)
                                            NotifyAllClients("Serial Generation Failed: '" & strGenError & "'")
                                            RespondBadCommand(myRequest, "Could not Generate Serial Number, See log for details.")
                                            Exit Sub
                                        End If
                                    End If
                                Else
                                    AllBeltadorLog.AddLogItem("Not Generating Serial Number Because Serial is Filled In", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                End If
                            Else
                                AllBeltadorLog.AddLogItem("Skipped RunGalradexSerialLogic because there was no recipe.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            End If
                        End If

                        'To many lines to mock up with tests, quick fix for now to update the recipename with scan items. 
                        'conditional processing
                        Try
                            ' The recipe list is rebuilt from scratch because the conditional step
                            ' may have changed scan item values that recipe lookups use. The
                            ' rebuild keeps the same one-entry-per-circuit rule as the first pass.
                            recipes.Clear()
                            For x As Integer = 0 To incomingCircuits.Count - 1

                                Dim r As Recipe = Nothing
                                If incomingCircuits(x).Recipe <> "" Then
                                    Try
                                        r = Startcycle_GetRecipe(incomingCircuits(x), siOutGoing, strError, myRequest, False)
                                    Catch ex As Exception
                                        r = Nothing
                                        AllBeltadorLog.AddLogItem("Failed to get recipe", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                    End Try
                                    If r Is Nothing Then
                                        blnNoStartCycles = True
                                        sbResponse.AppendLine(String.Format("Did Not Start {0} - {1}", c.Name, strError))
                                        blnSuccess = False
                                        ' As in the first pass, this continues the circuit loop.
                                        ' The cycle itself is held back later only through
                                        ' blnNoStartCycles.
                                        Continue For
                                    End If
                                End If
                                recipes.Add(r)
                            Next
                        Catch ex As Exception
                            ' Lookup failures are caught per circuit above, so this Catch covers
                            ' the rest of the loop and ends the whole request.
                            AllBeltadorLog.AddLogItem(String.Format("Failed re-processing recipes after conditional incoming. Response from reprocess: '{0}'", strError), LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                            sbResponse.AppendLine(strError)
                            blnSuccess = False
                            Exit Sub
                        End Try

                    End If

                    'Update the last 10 scan items that have made it this far.
                    UpdateLast10ScanItems(c.Name, siOutGoing)

                    'Check if operator is enabled to change barcodeinformation
                    Dim oObj As Object = RegularExpression.Parse(c.BarcodePermissionTag, Nothing)

                    ' RegularExpression.Parse returns Nothing for a BarcodePermissionTag it cannot
                    ' resolve, and the cycle is refused. A resolved value stays in oObj for the
                    ' permission test after the watchdog.
                    If oObj Is Nothing Then
                        AllBeltadorLog.AddLogItem(String.Format("Did Not Start {0} - Has an invalid Scanner Enabled Tag defined.", c.Name), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                        sbResponse.AppendLine(String.Format("Did Not Start {0} - Has an invalid Scanner Enabled Tag defined.", c.Name))
                        blnSuccess = False
                        blnNoStartCycles = True
                        Continue For
                    End If

                    'watchdog evaluation
                    Dim blnPerformWatchDog As Boolean = True
                    ' Counts the incoming circuits that will not be skipped; each circuit whose
                    ' SkipConditional evaluates true lowers the count by one.
                    Dim intCircCount As Integer = incomingCircuits.Count

                    Try
                        For s As Integer = incomingCircuits.Count - 1 To 0 Step -1
                            Dim objCirc As Circuit = incomingCircuits(s)
                            ' Only conditions containing %% are evaluated. They are filled from
                            ' the scan items, the circuit and the recipe at the same index.
                            If objCirc.SkipConditional.Contains("%%") Then
                                AllBeltadorLog.AddLogItem("Evaluating if WatchDogShould Be Skipped.", LogItem.DataservEvents.WatchdogRuleLoadAttempted, LogLevel.Info)
                                Dim strTest As String = ParseSkipConditionalMetaInserts(siOutGoing, objCirc, recipes(s))
                                Dim objSkip As Object = RegularExpression.Parse(strTest, Nothing)

                                AllBeltadorLog.AddLogItem(String.Format("Potential Skip of {0} for '{1}' = '{2}'", objCirc.Name, strTest, objSkip), LogItem.DataservEvents.WatchdogRuleLoadAttempted, LogLevel.Info)

                                ' CBool throws on a result it cannot convert. The Catch below logs
                                ' it and keeps the count reached so far.
                                If CBool(objSkip) Then intCircCount = intCircCount - 1
                            End If
                        Next
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem("Failed early skipping.", LogItem.DataservEvents.WatchdogRuleEvaluationFailed, ex.Message, ex.StackTrace, LogLevel.Error)
                    End Try

                    ' Example: 3 incoming circuits where two skip conditions are true leaves 1, so
                    ' the watchdog still runs. If all three are true, the count is 0 and
                    ' blnPerformWatchDog becomes False.
                    If intCircCount <= 0 Then blnPerformWatchDog = False

                    'Start watchdog circuit
                    Dim blnWatchdogCheck As Boolean = False
                    Dim WatchDogCycleCatch As Tuple(Of SpecialResult, Boolean, String, Boolean, Boolean) = Nothing

                    Try
                        ' The check is always called, with blnPerformWatchDog as its first
                        ' argument; the early call above passes True. Exceptions are swallowed the
                        ' same way, leaving every flag unchanged.
                        WatchDogCycleCatch = Await PerformWatchdogCycleCheck(blnPerformWatchDog, c, slErrors,
                                                                             strError, myRequest, siOutGoing)
                    Catch ex As Exception

                    End Try

                    If WatchDogCycleCatch IsNot Nothing Then

                        slErrors = WatchDogCycleCatch.Item1
                        blnWatchdogCheck = WatchDogCycleCatch.Item2
                        sbResponse.AppendLine(WatchDogCycleCatch.Item3)
                        blnSuccess = WatchDogCycleCatch.Item4
                        blnNoStartCycles = WatchDogCycleCatch.Item5
                    End If

                    ' A True Item2 from this check ends this cycle here, before the permission and
                    ' PLC-state checks.
                    If blnWatchdogCheck Then Continue For

                    'Check is the bar code permission tag is off, if so error
                    Dim strCircPermission As String = ""

                    ' A Tag gives its live Value, and any other parsed result is used through
                    ' ToString. Only a value of exactly "0" means scanning is disabled and the
                    ' cycle is refused.
                    If TypeOf (oObj) Is Tag Then
                        strCircPermission = CStr(oObj.Value)
                    Else
                        strCircPermission = oObj.ToString
                    End If

                    If strCircPermission = "0" Then
                        ' The reply names the permission tag and the value that blocked the start.
                        sbResponse.AppendLine(String.Format("Did Not Start {0} - Cannot start Cycle, barcode scanning is disabled by the PLC, {1} = {2}", c.Name, oObj.Name, strCircPermission))
                        blnSuccess = False
                        blnNoStartCycles = True
                        Continue For
                    End If

                    'If there are no circuits here then abort.
                    If incomingCircuits.Count = 0 Then
                        ' With no circuits that start on scan there is nothing to start, even if
                        ' the cycle has other circuits. The message gives the total circuit count
                        ' for comparison.
                        AllBeltadorLog.AddLogItem(String.Format("Did Not Start {0} - Cannot start Cycle, No Circuits are configured to start on 'SCAN'.  Total Circuit Count = {1}", c.Name, c.Circuits.Count), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                        sbResponse.AppendLine(String.Format("Did Not Start {0} - Cannot start Cycle, No Circuits are configured to start on 'SCAN'.  Total Circuit Count = {1}", c.Name, c.Circuits.Count))
                        blnSuccess = False
                        blnNoStartCycles = True
                        Continue For
                    Else

                        Dim blnFinalDataTriggerOn As Boolean = False
                        Dim blnFinalDataResetTriggerOn As Boolean = False
                        Dim blnStepNumberGreaterThanZero As Boolean = False

                        ' Each circuit must show the PLC state reset from the last run: final data
                        ' trigger 0, writeback value 0, and step number not above 0. The first
                        ' failing circuit ends the loop. The z in messages is the zero-based
                        ' position among incoming circuits, so "Circuit # 0" is the first.
                        For z As Integer = 0 To incomingCircuits.Count - 1

                            'Check the Final Data Trigger Tag to make sure it is set to zero before starting a new cycle.
                            If incomingCircuits(z).FinalDataTrigger <> "" Then
                                ' A FinalDataTrigger name with no resolved FinalDataTriggerTag is
                                ' treated as a configuration error.
                                If incomingCircuits(z).FinalDataTriggerTag Is Nothing Then
                                    sbResponse.AppendLine(String.Format("Final Data Trigger Tag is set incorrectly for Circuit # {0}.", z))
                                    AllBeltadorLog.AddLogItem(String.Format("Final Data Trigger Tag is set incorrectly for Circuit # {0}.", z), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                                    blnSuccess = False
                                    blnNoStartCycles = True
                                    Exit For
                                End If

                                ' Compared as text, so only a value whose string form is exactly
                                ' "0" counts as reset.
                                If incomingCircuits(z).FinalDataTriggerTag.Value.ToString <> "0" Then
                                    blnFinalDataTriggerOn = True
                                    Exit For
                                End If
                            End If

                            Try
                                If incomingCircuits(z).FinalDataWriteback <> "" Then
                                    ' The writeback expression is resolved the same way as other
                                    ' tag expressions: a Tag gives its Value, anything else its
                                    ' ToString.
                                    Dim oObjFtag As Object = RegularExpression.Parse(incomingCircuits(z).FinalDataWriteback, Nothing)
                                    Dim strFinalTagValue As String = ""


                                    If oObjFtag Is Nothing Then
                                        sbResponse.AppendLine(String.Format("Final Data Trigger Reset Tag is set incorrectly for Circuit # {0}.", z))
                                        AllBeltadorLog.AddLogItem(String.Format("Final Data Trigger Reset Tag is set incorrectly for Circuit # {0}.", z), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                                        blnSuccess = False
                                        blnNoStartCycles = True
                                        Exit For
                                    Else
                                        If TypeOf (oObjFtag) Is Tag Then
                                            strFinalTagValue = CType(oObjFtag, Tag).Value.ToString
                                        Else
                                            strFinalTagValue = oObjFtag.ToString
                                        End If
                                    End If
                                    ' Convert.ToDecimal throws on non-numeric text. The Catch
                                    ' below logs it and fails the reply but does not set
                                    ' blnNoStartCycles.
                                    If Convert.ToDecimal(strFinalTagValue) <> 0 Then
                                        blnFinalDataResetTriggerOn = True
                                        Exit For
                                    End If
                                End If
                            Catch ex As Exception
                                AllBeltadorLog.AddLogItem("FDT Reset Processing Error", LogItem.DataservEvents.CircuitProcessError, LogLevel.Info)
                                sbResponse.AppendLine("FDT Reset Processing Error")
                                blnSuccess = False
                            End Try


                            Dim objVal As Object

                            'Check the Step Number Tag to make sure it is set to zero before starting a new cycle.
                            objVal = RegularExpression.Parse(incomingCircuits(z).StepNumberTag, Nothing)

                            ' Tested only when StepNumberTag is set and resolves. The result is
                            ' cast to Tag, so a non-Tag result throws to the outer Catch and ends
                            ' the request.
                            If incomingCircuits(z).StepNumberTag <> "" AndAlso objVal IsNot Nothing AndAlso CType(objVal, Tag).Value > 0 Then
                                blnStepNumberGreaterThanZero = True
                                sbResponse.AppendLine(String.Format("Step Number Tag is either set incorrectly or greater than zero at start for Circuit # {0}.", z))
                                AllBeltadorLog.AddLogItem(String.Format("Step Number Tag is either set incorrectly or greater than zero at start for Circuit # {0}.", z), LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                                blnSuccess = False
                                blnNoStartCycles = True
                                Exit For
                            End If

                        Next

                        ' Entered on a set trigger, a step number above zero, or any earlier
                        ' blnNoStartCycles. The reset-trigger flag is reported only when one of
                        ' these is already true. A cycle entering with only blnNoStartCycles set
                        ' matches neither branch and is not stored, so it is not started.
                        If blnFinalDataTriggerOn Or blnStepNumberGreaterThanZero Or blnNoStartCycles Then
                            If blnFinalDataTriggerOn OrElse blnFinalDataResetTriggerOn Then
                                AllBeltadorLog.AddLogItem("Final Data Trigger(s) are still on, PLC is in an inconsistent state.", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                                sbResponse.AppendLine(String.Format("Did Not Start {0} - {1}", c.Name, "Final Data Trigger(s) are still on, PLC is in an inconsistent state."))
                                blnSuccess = False
                                blnNoStartCycles = True
                                Continue For
                            ElseIf blnStepNumberGreaterThanZero Then
                                AllBeltadorLog.AddLogItem("Start Cycle called when Step Number greater than Zero", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                                sbResponse.AppendLine(String.Format("Did Not Start {0} - {1}", c.Name, "PLC State Shows Cycle Already In Progress"))
                                blnSuccess = False
                                blnNoStartCycles = True
                                Continue For
                            End If
                        Else

                            ' Filling both slots marks this cycle for the start loop below.
                            incs(i) = incomingCircuits
                            recs(i) = recipes

                        End If
                    End If
                Next

                ' Shared by every cycle in the start loop and never reset inside it. The notice
                ' after the loop depends on its value after the last check.
                Dim blnCONTINUEOK As Boolean = True

                For i As Integer = 0 To Cycles.Count - 1

                    Dim c As Cycle = Cycles(i)
                    Try
                        ' Passes the first circuit's Recipe with the RECIPE:: prefix removed; for
                        ' example, "RECIPE::A100" becomes "A100". blnCONTINUEOK is read back after
                        ' the call to decide whether this cycle is skipped.
                        Ellazo_ECS_AAS_CheckGoodToRun(myRequest, Replace(c.Circuits(0).Recipe, "RECIPE::", ""), blnCONTINUEOK)

                        ' This skips the start only for this cycle. If the check throws, the
                        ' failure is logged and the start attempt still goes ahead.
                        If Not blnCONTINUEOK Then Continue For
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem("Failure checking EllazoGoodToRun.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    End Try

                    Try
                        ' incs(i) selects the cycle; it is Nothing for each cycle that failed a
                        ' check above.
                        If incs(i) IsNot Nothing AndAlso recs IsNot Nothing Then

                            Dim strError2 As String = ""
                            Dim blnNoStartCycles2 As Boolean = False
                            'sub-procedure that performs cycle start functionality. 
                            StartCycle(myRequest, c, incs(i), recs(i), siOutGoing, strError2, blnNoStartCycles2)

                            ' StartCycle reports through strError2 and blnNoStartCycles2. Its text
                            ' is added without a line break, and a True flag fails the whole
                            ' reply.
                            sbResponse.Append(strError2)
                            If blnNoStartCycles2 = True Then blnSuccess = False
                        End If
                    Catch ex As Exception
                        ' A failed start is logged and announced to all clients but leaves
                        ' blnSuccess unchanged, and the loop moves on to the next cycle.
                        AllBeltadorLog.AddLogItem("Failed To Start Cycle", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                        NotifyAllClients("Could not start cycle '" & c.Name & "'" & vbCrLf & ex.Message & vbCrLf & vbCrLf & "See Beltador Engine logs for details.")
                    End Try
                Next

                If blnCONTINUEOK = False Then
                    ' Sent once after all cycles, not once per skipped cycle.
                    NotifyAllClients("Ellazo ECS-AAS was no longer in a State to Accept a Truck process, please Redo and Acknowledge Prompt.")
                    AllBeltadorLog.AddLogItem(String.Format("EllazoGoodToRun was '{0}', Operator must Redo through ECS.", blnCONTINUEOK), LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
                End If

            End If

        Catch ex As Exception
            ' Any exception not caught closer in ends all remaining cycle work; its message and
            ' stack trace become part of the reply.
            AllBeltadorLog.AddLogItem("Failed to StartCycle.", LogItem.DataservEvents.CycleProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
            sbResponse.Append(String.Format("Failed to StartCycle: {0} @ {1} ", ex.Message, ex.StackTrace))
            blnSuccess = False
        Finally
            Try
                ' Both branches build the same one-row Response DataSet for DummyClient requests;
                ' only the text and the reply method for other clients differ.
                If blnSuccess Then
                    ' Default text is used only when nothing else was added.
                    If sbResponse.Length = 0 Then sbResponse.Append("StartCycle Successfully Initiated.")
                    If myRequest.Client Is DummyClient Then
                        ' A DummyClient request is not answered directly: it is marked Satisfied
                        ' and its result is pushed to every HMI client instead.
                        myRequest.Satisfied = True
                        Dim objDSResponse As DataSet = CreateResponseDataSet()
                        Dim objNewRowResponseRow As DataRow = objDSResponse.Tables("Response").NewRow

                        objNewRowResponseRow.Item("OriginalRequest") = "N/A"
                        objNewRowResponseRow.Item("RequestGUID") = ""
                        ' ResponseStatus is 1 in both the success and failure branches, so the
                        ' ObjectData text is what carries the outcome.
                        objNewRowResponseRow.Item("ResponseStatus") = 1
                        objNewRowResponseRow.Item("ObjectClass") = "System.String"
                        ' ObjectClass names the type of ObjectData, which holds the trimmed reply
                        ' text, stored uncompressed.
                        objNewRowResponseRow.Item("ObjectData") = sbResponse.ToString.Trim
                        objNewRowResponseRow.Item("ObjectCompressed") = False

                        objDSResponse.Tables("Response").Rows.Add(objNewRowResponseRow)

                        ' Clients are selected by Type, so clients of other types receive nothing.
                        Dim clients As New List(Of Client)
                        For x As Integer = 0 To AllBeltadorClients.Count - 1
                            If AllBeltadorClients(x).Type = Components.Communications.Client.ClientType.HMI Then
                                clients.Add(AllBeltadorClients(x))
                            End If
                        Next

                        ' The response DataSet is serialized to Base64 and sent as the Message
                        ' parameter of a GET /SendDirect request. One UTF-8 byte array is shared
                        ' by every queued request.
                        Dim strMsg As String = "GET /SendDirect?Message=" & SerializeToBase64(objDSResponse)
                        Dim msg As Byte() = System.Text.Encoding.UTF8.GetBytes(strMsg)

                        For Each c As Client In clients
                            Try
                                ' Reading RemoteEndPoint on a disposed socket throws
                                ' ObjectDisposedException, so that client is skipped before any
                                ' request is queued for it.
                                AllBeltadorLog.AddLogItem("Sending Operation Prompt Request To '" & c.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                ' One outgoing request per HMI client is queued on
                                ' AllBeltadorRequests rather than written to the socket here.
                                AllBeltadorRequests.Add(New Request(c, msg, Request.PostContentTypes.IsGetNotPost), True)
                            Catch ex As ObjectDisposedException
                                ' A client whose socket is already disposed is skipped.
                            End Try
                        Next

                    Else
                        ' Success replies to other clients go straight back as plain XML.
                        RespondPlainXML(myRequest, sbResponse.ToString.Trim)
                    End If
                Else
                    If myRequest.Client Is DummyClient Then
                        ' Same broadcast as the success branch, carrying the failure text.
                        myRequest.Satisfied = True
                        Dim objDSResponse As DataSet = CreateResponseDataSet()
                        Dim objNewRowResponseRow As DataRow = objDSResponse.Tables("Response").NewRow

                        objNewRowResponseRow.Item("OriginalRequest") = "N/A"
                        objNewRowResponseRow.Item("RequestGUID") = ""
                        objNewRowResponseRow.Item("ResponseStatus") = 1
                        objNewRowResponseRow.Item("ObjectClass") = "System.String"
                        objNewRowResponseRow.Item("ObjectData") = sbResponse.ToString.Trim
                        objNewRowResponseRow.Item("ObjectCompressed") = False

                        objDSResponse.Tables("Response").Rows.Add(objNewRowResponseRow)

                        Dim clients As New List(Of Client)
                        For x As Integer = 0 To AllBeltadorClients.Count - 1
                            If AllBeltadorClients(x).Type = Components.Communications.Client.ClientType.HMI Then
                                clients.Add(AllBeltadorClients(x))
                            End If
                        Next

                        Dim strMsg As String = "GET /SendDirect?Message=" & SerializeToBase64(objDSResponse)
                        Dim msg As Byte() = System.Text.Encoding.UTF8.GetBytes(strMsg)

                        For Each c As Client In clients
                            Try
                                AllBeltadorLog.AddLogItem("Sending Operation Prompt Request To '" & c.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                AllBeltadorRequests.Add(New Request(c, msg, Request.PostContentTypes.IsGetNotPost), True)
                            Catch ex As ObjectDisposedException
                                ' A client whose socket is already disposed is skipped.
                            End Try
                        Next

                    Else
                        ' Other clients receive the failure text through RespondBadCommand.
                        RespondBadCommand(myRequest, sbResponse.ToString.Trim)
                    End If
                End If
            Catch ex As Exception
                ' An exception while replying is logged. The text added to sbResponse here is not
                ' sent anywhere after this point.
                AllBeltadorLog.AddLogItem("Failed to StartCycle.", LogItem.DataservEvents.CycleProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
                sbResponse.Append(String.Format("Failed to StartCycle: {0} @ {1} ", ex.Message, ex.StackTrace))
            End Try
        End Try
    End Sub


#End Region


End Module
