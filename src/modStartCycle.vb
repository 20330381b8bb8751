Imports DataservComponents
Imports DataservComponents.SnifferTests
Imports DataservCustomizations
Imports DataservCustomizations.BrineNex.Madison
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags
Imports AlveZa.[Global].Functions
Imports DataservKeyComponent
Imports DataservPlugin
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Module-level code shared by the cycle-start paths: scan validation, cycle lookup, recipe
''' building, skip and spawn handling, key-component checks and recipe writes to the PLCs. The only
''' module state is LastRecipeShow. Everything else goes through global collections such as
''' AllDataservCycles, AllRunningCycles and AllDataservTaglist, and through the Cycle and Circuit
''' tables.
''' </summary>
Module modStartCycle

    ''' <summary>
    ''' Time the recipe-loading image was last shown by Startcycle_GetRecipe. It lives at module
    ''' level so it persists across calls and limits the image to one showing per ten seconds.
    ''' Starting at midnight today means the first request after start-up is always far enough past
    ''' it to show the image.
    ''' </summary>
    Dim LastRecipeShow As DateTime = Date.Today

    ''' <summary>
    ''' Starts a cycle whose recipes come with the cycle and are matched to circuits by name. The
    ''' Cycle row is inserted first so its CycleID exists before any Circuit row refers to it.
    ''' Circuits are then cloned, given recipes, pruned by their skip rules, written to the Circuit
    ''' table and sent to the PLCs. Every path that returns answers the request through
    ''' RespondPlainXML. The cycle joins AllRunningCycles only when every recipe write succeeded.
    ''' </summary>
    Public Sub StartCycle_RunThisModel(myRequest As Request, myCycle As DataservCycle.Cycle, myCircuits As IEnumerable, myScanItems As ScanItemCollection)
        ' One timestamp taken at entry goes to every cloned circuit, so all circuits of this start
        ' share the same CircuitStartTime even when the database inserts take time.
        Dim StartTime = Now
        Dim ErrorResponse As String = ""
        Dim currentcycle = myCycle
        With currentcycle
            .Request = myRequest
            .ScanItems = myScanItems
            AllDataservLog.AddLogItem("StartCycle process initiated via 'RunThisModel'", LogItem.DataservEvents.CycleStartAttempted, LogLevel.Info)

            'Enter The Cycle Into The Database And Assign.
            Dim dsID = DataservSystemDatabase.QuickQuery("INSERT INTO Cycle (GUID, ScanItems, CycleName) Values('" & .GUID & "', '" & SerializeToBase64(myScanItems) & "','" & Replace(myCycle.Name, "'", "''") & "') SELECT @@IDENTITY")
            ' Without a Cycle row there is no CycleID for the circuit rows, so the start is
            ' abandoned with an exception before any circuit is touched.
            If dsID Is Nothing Then Throw New ApplicationException("Could not insert row into 'Cycle' Table")
            .CycleID = CLng(dsID.Tables(0).Rows(0).Item(0))

            ' Now assign the circuits.
            Dim tmpCircuits As New DataservCycle.CircuitCollection
            For Each c As DataservCycle.Circuit In myCircuits
                ' Circuits are taken from Clone, so the start time, recipe and skip changes below
                ' are made on the returned objects rather than on the items of myCircuits.
                Dim thiscircuit As DataservCycle.Circuit = Clone(c)
                thiscircuit.CircuitStartTime = StartTime
                tmpCircuits.Add(thiscircuit)
            Next
            AllDataservLog.AddLogItem(tmpCircuits.Count & " Circuits Added to Collection 'CircuitsToStart'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            'Now assign the recipes, remember that we can have circuits but no recipes if we elect that way.
            For i As Int32 = tmpCircuits.Count - 1 To 0 Step -1
                ' This will cause that circuit to skip.
                For Each rep As DataservCycle.Recipe In myCycle.RunThisModelRecipes
                    ' The outer loop walks tmpCircuits from the last index down because
                    ' CheckSkipAndSpawnedCircuits may remove the circuit at index i and append
                    ' spawned circuits at the end. Going backwards, a removal never shifts an
                    ' index still to be visited, and appended circuits are not revisited. A
                    ' circuit gets the first recipe whose RunThisModelCircuit equals its name
                    ' exactly. A circuit with no matching recipe keeps its cloned ActiveRecipe and
                    ' is never checked for skipping.
                    If rep.RunThisModelCircuit = tmpCircuits(i).Name Then
                        Dim thisCircuit = tmpCircuits(i)

                        thisCircuit.ActiveRecipe = rep

                        ' The skip decision is applied to tmpCircuits inside this call:
                        ' thisCircuit may be removed, and its on-skip spawned circuits may be
                        ' appended, each carrying the same recipe rep.
                        Dim SkipMe = CheckSkipAndSpawnedCircuits(currentcycle, thisCircuit, tmpCircuits, myScanItems, rep)
                        ' Exit For ends the search at the first matching recipe, so a second
                        ' recipe naming the same circuit is ignored.
                        Exit For
                    End If
                Next
            Next

            AllDataservLog.AddLogItem("Recipes Added", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            'Now the running circuits are all added, populate the circuit table and increment the values.

            'Next write all the recipes for the cycle to the database
            .RunningCircuits = tmpCircuits
            AllDataservLog.AddLogItem("Running Circuits Added to Cycle", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            ' Each surviving circuit gets its own Circuit row, keyed by the cycle's CycleID and
            ' holding its recipe serialized to Base64. The new identity becomes CircuitID before
            ' WriteRecipe runs, so a circuit ID tag written with the recipe carries the database
            ' value.
            For Each k As DataservCycle.Circuit In .RunningCircuits
                Try
                    Dim dsCircuitID = DataservSystemDatabase.QuickQuery("INSERT INTO Circuit (Cycle_Id, Recipe, CircuitName,InsertDate) VALUES(" & .CycleID.ToString & ", '" & SerializeToBase64(k.ActiveRecipe) & "','" & Replace(k.Name, "'", "''") & "',GetDate()) SELECT @@IDENTITY")
                    If dsCircuitID IsNot Nothing Then
                        k.CircuitID = CLng(dsCircuitID.Tables(0).Rows(0).Item(0))
                        ' The first failed recipe write ends the whole start. The request receives
                        ' the WriteRecipe error text and the Sub returns, so the cycle never
                        ' reaches AllRunningCycles. Rows already inserted for the cycle and for
                        ' earlier circuits stay in the database.
                        If WriteRecipe(k, myScanItems, ErrorResponse) = False Then
                            'Kill the entire cycle here: stop execution and return the error message.
                            RespondPlainXML(myRequest, ErrorResponse)
                            AllDataservLog.AddLogItem("Recipe Write failed for Circuit '" & k.Name & "', Response was '" & ErrorResponse & "'", LogItem.DataservEvents.RecipeWriteFailed, LogLevel.Info)
                            Exit Sub
                        End If
                    Else
                        ' A failed insert is only logged. The circuit stays in RunningCircuits
                        ' without a CircuitID and without a recipe write, and the loop moves on to
                        ' the next circuit.
                        AllDataservLog.AddLogItem("Failed to write row to 'Circuit' Table: '" & k.Name & "'", LogItem.DataservEvents.DatabaseWriteFailed, "Attempted to write: " & vbNewLine & "Cycle_Id : " & .CycleID.ToString & vbNewLine & "Recipe : " & SerializeToBase64(k.ActiveRecipe) & vbNewLine & "CircuitName : " & k.Name, "@ modStartcycle.vb LN 71", LogLevel.Info)
                    End If
                Catch ex As Exception
                    ' Any exception while inserting or writing for one circuit answers the request
                    ' with a failure and ends the start, the same way a failed recipe write does.
                    AllDataservLog.AddLogItem("Failed to write recipe for Circuit '" & k.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    RespondPlainXML(myRequest, "Failed to write recipe for Circuit '" & k.Name & "'")
                    Exit Sub
                End Try
            Next
            ' RunningCircuits is empty only when every circuit was skipped and no spawned circuit
            ' took its place. The Cycle row stays, but the cycle is not registered as running.
            If .RunningCircuits.Count = 0 Then
                ' Need to just cycle if no circuits.
                AllDataservLog.AddLogItem("Cycle '" & .Name & "' aborted due to all Circuits being skipped.", LogItem.DataservEvents.CycleStartCompleted, LogLevel.Info)
                RespondPlainXML(myRequest, $"Cycle '{.Name}' Aborted! All Circuits Have Been Skipped.")
            Else
                Try
                    ' Registering in AllRunningCycles and flagging the sniffer devices share one
                    ' Try. A failure here is logged, and the client is still told the cycle
                    ' started.
                    AllRunningCycles.Add(currentcycle)

                    For Each sniff As String In .Sniffers
                        ' Each name in Sniffers is a key into GbipDeviceCollection; InCycle marks
                        ' that device as taking part in a running cycle.
                        GbipDeviceCollection(sniff).InCycle = True
                    Next

                    AllDataservLog.AddLogItem("Cycle '" & .Name & "' Added to Running Cycles", LogItem.DataservEvents.CycleStartCompleted, LogLevel.Info)
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Failed to add Cycle'" & .Name & "' to All Running Cycles", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                ' Last respond with a well-formed xml
                RespondPlainXML(myRequest, "Cycle Started Successfully!")

                ' Plugins hear OnRunThisModel only after the success response has gone out, so
                ' their work does not delay the reply. Each call goes through HandlePluginErrors.
                PluginManager.Plugins.ForEach(Sub(p As AbstractPlugin) HandlePluginErrors(p, Sub() p.OnRunThisModel(currentcycle)))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Decides whether one circuit is skipped and, if so, replaces it in CircuitsToStart with its
    ''' on-skip spawned circuits. A circuit is skipped when its SkipConditional, after meta-insert
    ''' substitution, evaluates to True, or when any plugin asks for it. Spawned circuits are cloned
    ''' from the configured cycle with the same name as CycleToStart and receive the same recipe R.
    ''' Each spawn is checked by a recursive call, so a chain of skipped spawns resolves to the
    ''' first circuit that is not skipped. Returns True when currentCircuit was skipped.
    ''' </summary>
    Private Function CheckSkipAndSpawnedCircuits(ByRef CycleToStart As DataservCycle.Cycle, currentCircuit As DataservCycle.Circuit, ByRef CircuitsToStart As DataservCycle.CircuitCollection, myScanItems As ScanItemCollection, ByRef R As DataservCycle.Recipe)
        Dim SkipThisCircuit As Boolean = False
        ' Any stops at the first plugin that answers True, so later plugins are not asked once one
        ' has requested the skip.
        Dim PluginSkip As Boolean = PluginManager.Plugins.Any(Function(p As AbstractPlugin) CBool(HandlePluginErrors(p, Function() p.ShouldSkipCircuit(myScanItems, currentCircuit))))

        If currentCircuit.SkipConditional <> "" OrElse PluginSkip Then
            Try
                ' Parsing happens inside the Try. An unknown insert keyword, a missing recipe
                ' value or a failed evaluation is therefore logged, and the circuit is kept even
                ' when a plugin asked to skip it.
                Dim unparsedSkip As String = ParseSkipConditionalMetaInserts(myScanItems, currentCircuit)
                Dim skiptest = RegularExpression.Parse(unparsedSkip)

                ' When the conditional yields Nothing and no plugin asked to skip, nothing is
                ' logged and the circuit stays.
                If skiptest IsNot Nothing OrElse PluginSkip Then
                    ' CBool on the evaluated result makes the decision. A result CBool cannot
                    ' convert raises an exception, which the Catch below logs, and the circuit is
                    ' kept.
                    If CBool(skiptest) OrElse PluginSkip Then
                        SkipThisCircuit = True
                        AllDataservLog.AddLogItem("Removing Circuit '" & currentCircuit.Name & "' due to skip conditional evaluating as true.",
                                                  LogItem.DataservEvents.CircuitSkipped, LogLevel.Info)
                        ' We need to check for a spawned circuit here first and add back into the active list.
                        If currentCircuit.SpawnedCircuits.Count > 0 Then
                            For Each thisSpawn As DataservCycle.SpawnedCircuit In currentCircuit.SpawnedCircuits
                                ' Only the OnSkip and OnSkipAndAnyFinish styles act when the
                                ' parent is skipped; other spawn styles are ignored here.
                                If thisSpawn.SpawnStyle = DataservCycle.SpawnedCircuit.SpawnStyles.OnSkip OrElse thisSpawn.SpawnStyle = DataservCycle.SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinish Then
                                    ' Add him back into the process queue
                                    Dim CircuitToSpawn As DataservCycle.Circuit = Clone(AllDataservCycles(CycleToStart.Name).Circuits(thisSpawn.Name))
                                    CircuitToSpawn.ActiveRecipe = R
                                    ' When the spawn is itself skipped, the recursive call appends
                                    ' that spawn's own on-skip spawns. Only a spawn that passes
                                    ' its own check is added here. Recursion ends when a spawn is
                                    ' not skipped or has no on-skip spawns.
                                    Dim SpawnEvaluateSkip = CheckSkipAndSpawnedCircuits(CycleToStart, CircuitToSpawn, CircuitsToStart, myScanItems, R)
                                    If Not SpawnEvaluateSkip Then
                                        CircuitsToStart.Add(CircuitToSpawn)
                                    End If
                                End If
                            Next
                        End If

                        ' The circuit is removed only after its spawns have been added. The spawns
                        ' sit at the end of CircuitsToStart, beyond the caller's backward-moving
                        ' index, so they are not evaluated a second time.
                        CircuitsToStart.Remove(currentCircuit)
                        ' Each plugin hears OnCircuitSkipped after the circuit has left
                        ' CircuitsToStart.
                        PluginManager.Plugins.ForEach(Sub(p As AbstractPlugin) HandlePluginErrors(p, Sub() p.OnCircuitSkipped(currentCircuit)))
                    Else
                        ' If entering here we either evaluated to false or to a string "Literal::*truefalse*", see output of regex result.
                        AllDataservLog.AddLogItem("'" & unparsedSkip & "' evaluates to '" & skiptest.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End If
                End If
            Catch ex As Exception
                ' Evaluation error!
                AllDataservLog.AddLogItem("Failed to parse meta inserts: " & ex.Message, LogItem.DataservEvents.ParseValueException, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Else
            ' No skip conditional configured.
        End If

        Return SkipThisCircuit
    End Function

    ''' <summary>
    ''' Starts a cycle whose recipes arrive as a list matched to circuits by position. Work is done
    ''' on Clone results of the cycle and scan items. The Cycle row is inserted first, then skip
    ''' conditionals and spawns are resolved, each running circuit gets a Circuit row, key
    ''' components are validated once, and recipes are written to the PLCs. Circuits without recipe
    ''' fields, or whose key components fail, are collected for a forced data write. Nothing is sent
    ''' to the client here: the outcome goes back through ResponseMessage and ResponseIsBad.
    ''' </summary>
    Public Sub StartCycle(myRequest As Request, myCycle As DataservCycle.Cycle, myCircuits As IEnumerable, myRecipes As DataservCycle.RecipeCollection, myScanItems As ScanItemCollection, ByRef ResponseMessage As String, ByRef ResponseIsBad As Boolean)
        Dim SuccessfulStart As Boolean = True
        ' Set only when RunningCircuits ends up empty. It turns the final response into an
        ' informational message rather than a bad one.
        Dim AllCircuitsSkipped As Boolean = False
        ' Collects circuits that get no recipe write, either because their recipe has no fields or
        ' because key components failed. Once the cycle is registered, these circuits have their
        ' output data, print links and CloseDate processed at once.
        Dim additionalCircuits As New List(Of DataservCycle.Circuit)
        Dim StartTime = Now
        Dim ErrorResponse As String = ""
        Dim currentcycle As DataservCycle.Cycle = Clone(myCycle)
        'Assign some variables.
        With currentcycle
            .Request = myRequest
            .ScanItems = Clone(myScanItems)

            ' Plugins see the cycle through OnCycleProcessed before any database row exists, so
            ' CycleID is not yet set during that call.
            PluginManager.Plugins.ForEach(Sub(p As AbstractPlugin) HandlePluginErrors(p, Sub() p.OnCycleProcessed(currentcycle)))

            AllDataservLog.AddLogItem("StartCycle process initiated, Scan Items Set, Cycle Cloned", LogItem.DataservEvents.CycleStartAttempted, LogLevel.Info)

            'Enter The Cycle Into The Database And Assign.
            Dim dsID = DataservSystemDatabase.QuickQuery("INSERT INTO Cycle (GUID, ScanItems, CycleName) Values('" & .GUID & "', '" & SerializeToBase64(myScanItems) & "','" & Replace(myCycle.Name, "'", "''") & "'); SELECT @@IDENTITY")
            If dsID Is Nothing Then Throw New ApplicationException("Could not insert row into 'Cycle' Table")
            .CycleID = CLng(dsID.Tables(0).Rows(0).Item(0))

            'Update WatchdogResults table with CycleID in the 'Watchdog Models' cycle.
            Try
                ' Rows of WatchdogResults matching this cycle's GUID and quote-escaped name are
                ' linked to the new numeric Cycle_ID. A failure is only logged and does not stop
                ' the start.
                Dim query = $"UPDATE WatchdogResults SET Cycle_ID = {.CycleID} WHERE Cycle_GUID = '{.GUID}' AND Cycle_Name = '{Replace(.Name, "'", "''")}'"
                DataservSystemDatabase.QuickNonQuery(query)
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to update WatchdogResults with Cycle_ID.", LogItem.DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace)
            End Try

            ' Now assign the recipes to the actual circuits..
            Dim tmpRecipes As DataservCycle.RecipeCollection = Clone(myRecipes)

            Dim tmpCircuits As New DataservCycle.CircuitCollection
            For Each c As DataservCycle.Circuit In myCircuits
                Dim thiscircuit As DataservCycle.Circuit = Clone(c)
                thiscircuit.CircuitStartTime = StartTime
                tmpCircuits.Add(thiscircuit)
            Next
            AllDataservLog.AddLogItem(tmpCircuits.Count & " Circuits Added to Collection 'CircuitsToStart'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            'Now assign the recipes, remember that we can have circuits but no recipes if we elect that way.
            Dim recs As Int32 = tmpCircuits.Count - 1
            ' Recipes are assigned by position: circuit i gets recipe i. With three circuits and
            ' two recipes, circuits 0 and 1 get recipes 0 and 1, and circuit 2 keeps the
            ' ActiveRecipe it was cloned with. With no recipe collection at all, every circuit
            ' keeps its own.
            For i As Int32 = 0 To recs
                If Not tmpRecipes Is Nothing Then
                    If tmpRecipes.Count > i Then tmpCircuits(i).ActiveRecipe = tmpRecipes(i)
                End If
            Next

            ' Now resolve Skip conditionals and spawned circuits, they must be in a certain order.
            Dim SkipForceWrite As Boolean = False
            ' Skips are resolved from the last circuit down so that RemoveAt(i) never shifts an
            ' index still to be visited, and lead-in circuits appended at the end are not
            ' evaluated again. There is no Try around this evaluation. An exception from the
            ' meta-insert parser or from CBool leaves StartCycle after the Cycle row was inserted.
            For i As Int32 = tmpCircuits.Count - 1 To 0 Step -1
                Dim currentCircuit = tmpCircuits(i)
                ' A plugin may also ask for this circuit to be skipped.
                Dim PluginSkip As Boolean = PluginManager.Plugins.Any(Function(p As AbstractPlugin) CBool(HandlePluginErrors(p, Function() p.ShouldSkipCircuit(myScanItems, currentCircuit))))

                ' A circuit is removed when its SkipConditional evaluates to True or any plugin
                ' marks it. Every circuit is offered to the plugins, and Any stops at the first
                ' plugin that answers True.
                If CBool(RegularExpression.Parse(ParseSkipConditionalMetaInserts(myScanItems, currentCircuit))) OrElse PluginSkip Then
                    AllDataservLog.AddLogItem("Removing Circuit '" & currentCircuit.Name & "' due to skip conditional evaluating as true.", LogItem.DataservEvents.CircuitSkipped, LogLevel.Info)
                    ' We need to check for a spawned circuit here first and add back into the active list.
                    If currentCircuit.SpawnedCircuits.Count > 0 Then
                        ' Only the first spawned circuit is examined for this special case. When
                        ' it is OnAnyFinish and the recipe table holds Fill2Quantity or
                        ' PresetFillSize2 above zero, no lead-in circuit is spawned now;
                        ' SkipForceWrite instead requests the extra circuit handled after the
                        ' loop. In every other case StartCycle_FindCircuitToStartFromSkip supplies
                        ' the replacement circuits.
                        If currentCircuit.SpawnedCircuits(0).SpawnStyle = DataservCycle.SpawnedCircuit.SpawnStyles.OnAnyFinish AndAlso
                            ((currentCircuit.ActiveRecipe.RecipeTableValues.ContainsKey("Fill2Quantity") AndAlso currentCircuit.ActiveRecipe.RecipeTableValues("Fill2Quantity") > 0) OrElse
                            (currentCircuit.ActiveRecipe.RecipeTableValues.ContainsKey("PresetFillSize2") AndAlso currentCircuit.ActiveRecipe.RecipeTableValues("PresetFillSize2") > 0)) Then

                            ' The flag outlives the loop, so one qualifying skipped circuit
                            ' anywhere in the cycle triggers the single extra circuit below.
                            SkipForceWrite = True
                        Else
                            ' Will only consider One Spawned circuit at this stage (SpawnOnFinish on "Cycle")
                            Dim LeadInCircuits As List(Of DataservCycle.Circuit) = StartCycle_FindCircuitToStartFromSkip(currentcycle, currentCircuit)
                            For Each leadIn In LeadInCircuits
                                ' Appending keeps the lead-in circuits beyond the current index,
                                ' so the backward loop does not test them again.
                                tmpCircuits.Add(leadIn)
                            Next
                        End If
                    End If

                    ' Add that circuit to a new Collection if you need the circuits after the skip to know what the skipped circuit was.  Probably necessary for forced writes like AccumulatedAverage
                    tmpCircuits.RemoveAt(i)

                    PluginManager.Plugins.ForEach(Sub(p As AbstractPlugin) HandlePluginErrors(p, Sub() p.OnCircuitSkipped(currentCircuit)))

                End If
            Next

            ' Handle the custom case for BRIRARIA if SkipForceWrite is True
            If SkipForceWrite AndAlso CustomizationHandler.GetInstance().IsEnabled("BRIRARIA DB INTERFACE") Then
                ' Runs when the flag is set and the named customization is enabled. A fixed
                ' circuit called Refrigerant Circuit_2 is cloned from the configured cycle, given
                ' a recipe from Startcycle_GetRecipe and inserted into the Circuit table. It joins
                ' the running circuits unless its own skip conditional is True.
                Dim NewCircuit As DataservCycle.Circuit = Nothing
                Try
                    NewCircuit = Clone(AllDataservCycles(myCycle.Name).Circuits("Refrigerant Circuit_2"))
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Failed to Clone Cycle 'Refrigerant Circuit_2' from Dataserv Cycles Collection.", LogItem.DataservEvents.CycleStartFailed)
                    ResponseMessage = "Failed to Clone Cycle 'Refrigerant Circuit_2' from Dataserv Cycles Collection."
                    ResponseIsBad = True
                    ' A missing definition is not recovered from. ResponseMessage and
                    ' ResponseIsBad are set for the caller, and the exception leaves StartCycle
                    ' after the Cycle row was already inserted.
                    Throw ex
                End Try
                ' The empty string passed for the ByRef response means any error text from the
                ' recipe lookup is dropped, and the returned recipe may be Nothing.
                Dim Rep As DataservCycle.Recipe = Startcycle_GetRecipe(NewCircuit, myScanItems, "", myRequest)    ' This is ONLY for determining FILLIN test
                NewCircuit.CircuitStartTime = Now()
                NewCircuit.ActiveRecipe = Rep
                'Next write all the recipes for the cycle to the database
                Try
                    ' This insert gives NewCircuit a CircuitID. A failure only logs and marks the
                    ' response bad; the circuit can still be added below.
                    Dim dsCircuitID = DataservSystemDatabase.QuickQuery("INSERT INTO Circuit (Cycle_Id, Recipe, CircuitName,InsertDate) " & "VALUES(" & .CycleID & ", '" & SerializeToBase64(NewCircuit.ActiveRecipe) & "','" & Replace(NewCircuit.Name, "'", "''") & "',GetDate()) SELECT @@IDENTITY")
                    If dsCircuitID IsNot Nothing Then
                        NewCircuit.CircuitID = CLng(dsCircuitID.Tables(0).Rows(0).Item(0))
                    Else
                        AllDataservLog.AddLogItem("Failed to write row to 'Circuit' Table" & NewCircuit.Name & "'", LogItem.DataservEvents.DatabaseWriteFailed)
                    End If
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Failed to write recipe for Circuit '" & NewCircuit.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    ResponseMessage = "Failed to write recipe for Circuit '" & NewCircuit.Name & "'"
                    ResponseIsBad = True
                End Try

                ' The extra circuit's skip conditional is evaluated after its recipe is assigned,
                ' because THIS inserts that read recipe values take them from ActiveRecipe.
                If CBool(RegularExpression.Parse(ParseSkipConditionalMetaInserts(myScanItems, NewCircuit))) Then
                    '  Do NOT insert it into the tmpcircuits.
                Else
                    tmpCircuits.Add(NewCircuit)
                End If
            ElseIf SkipForceWrite AndAlso (Not CustomizationHandler.GetInstance().IsEnabled("BRIRARIA DB INTERFACE")) Then
                'Nothing for the time being.
            End If


            AllDataservLog.AddLogItem("Recipes Added", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            'Now the running circuits are all added, populate the circuit table and increment the values.

            'Next write all the recipes for the cycle to the database
            .RunningCircuits = tmpCircuits
            AllDataservLog.AddLogItem("Running Circuits Added to Cycle", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            Dim bKeyComponentsValidated As Boolean
            Dim KeyComponentsMessage As String = ""
            ' Key components are validated once per start, on the first circuit whose row insert
            ' succeeds, because KeyComponentsValidated covers every circuit of the cycle in one
            ' call. Its result is reused for all later circuits.
            Dim bKeyComponentsChecked As Boolean = False
            ' Main write loop. Each running circuit gets a Circuit row, and its identity is stored
            ' before the recipe write, so a circuit ID tag written with the recipe carries the
            ' database value.
            For Each k As DataservCycle.Circuit In .RunningCircuits
                Try
                    Dim dsCircuitID = DataservSystemDatabase.QuickQuery("INSERT INTO Circuit (Cycle_Id, Recipe, CircuitName,InsertDate) VALUES(" & .CycleID.ToString & ", '" & SerializeToBase64(k.ActiveRecipe) & "','" & Replace(k.Name, "'", "''") & "',GetDate()); SELECT @@IDENTITY")
                    If dsCircuitID IsNot Nothing Then
                        k.CircuitID = CLng(dsCircuitID.Tables(0).Rows(0).Item(0))

                        If Not bKeyComponentsChecked Then
                            bKeyComponentsValidated = KeyComponentsValidated(myScanItems, currentcycle, KeyComponentsMessage)
                            AllDataservLog.AddLogItem("Keycomponent Passed = " & bKeyComponentsValidated.ToString & vbNewLine & vbNewLine & KeyComponentsMessage, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            bKeyComponentsChecked = True
                        End If

                        ' Three outcomes per circuit. With valid key components and a recipe that
                        ' has fields, the recipe goes to the PLCs, and any failure ends the start
                        ' at once. With no recipe, or no fields, the circuit joins the
                        ' forced-write list. With failed key components the circuit also joins
                        ' that list, and both the circuit and the cycle are marked unverified,
                        ' which later turns the response into a verification failure.
                        If bKeyComponentsValidated Then
                            'this is the default condition.
                            If Not k.ActiveRecipe Is Nothing AndAlso k.ActiveRecipe.RecipeFields.Count > 0 Then
                                If WriteRecipe(k, myScanItems, ErrorResponse) = False Then
                                    'Kill the entire cycle here: stop execution and return the error message.
                                    ResponseMessage = ErrorResponse
                                    ResponseIsBad = True
                                    AllDataservLog.AddLogItem("Recipe Write failed for Circuit '" & k.Name & "', Response was '" & ErrorResponse & "'", LogItem.DataservEvents.RecipeWriteFailed, LogLevel.Info)
                                    ' Returning here keeps the cycle out of AllRunningCycles and
                                    ' skips the forced writes; rows already inserted stay in the
                                    ' database.
                                    Exit Sub
                                End If
                            Else
                                'Dont write any recipe, but write anyway as part of force write.
                                additionalCircuits.Add(k)
                            End If
                        Else
                            AllDataservLog.AddLogItem("Adding circuit '" & k.Name & "' to the list of circuits to force write due to Key COmponent Failure", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            additionalCircuits.Add(k)
                            k.KeyComponentsVerified = False
                            .KeyComponentsVerified = False
                        End If
                    Else
                        ' A missing identity marks the response bad but leaves SuccessfulStart
                        ' True, so the cycle can still be registered. Only an exception in this
                        ' loop clears SuccessfulStart.
                        ResponseMessage = $"Failed to initiate cycle on Circuit '{k.Name}'"
                        ResponseIsBad = True
                        AllDataservLog.AddLogItem("Failed to write row to 'Circuit' Table: '" & k.Name & "'", LogItem.DataservEvents.DatabaseWriteFailed, "Attempted to write: " & vbNewLine & "Cycle_Id : " & .CycleID.ToString & vbNewLine & "Recipe : " & SerializeToBase64(k.ActiveRecipe) & vbNewLine & "CircuitName : " & k.Name, "@ modStartcycle.vb", LogLevel.Info)

                    End If
                Catch ex As Exception
                    ' The loop continues after an exception, so later circuits are still inserted
                    ' and written, but the cycle will not be registered as running.
                    SuccessfulStart = False
                    ResponseMessage = $"Failed to initiate cycle on Circuit '{k.Name}'"
                    ResponseIsBad = True
                    AllDataservLog.AddLogItem("Failed to initiate cycle on Circuit '" & k.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try
            Next

            ' With no circuit left, the Cycle row is closed at once with CompletionStatus 1 so it
            ' does not stay open. The start is then reported as fully skipped rather than as
            ' failed.
            If .RunningCircuits.Count = 0 Then
                ' Need to just cycle if no circuits, clean up variable.
                DataservSystemDatabase.QuickNonQuery("UPDATE Cycle Set CloseDate=GetDate(),CompletionStatus='" & 1 & "' WHERE Cycle_ID=" & .CycleID & ";")
                AllDataservLog.AddLogItem("Cycle '" & .Name & "' aborted due to all Circuits being skipped.", LogItem.DataservEvents.CycleStartCompleted, LogLevel.Info)
                ResponseMessage = "Cycle Aborted! No Circuits to Run."
                SuccessfulStart = False
                AllCircuitsSkipped = True
            End If
            If SuccessfulStart Then
                Try
                    ' Same registration as in StartCycle_RunThisModel: a failure is logged and the
                    ' start continues.
                    AllRunningCycles.Add(currentcycle)

                    For Each sniff As String In .Sniffers
                        GbipDeviceCollection(sniff).InCycle = True
                    Next

                    AllDataservLog.AddLogItem("Cycle '" & .Name & "' Added to Running Cycles", LogItem.DataservEvents.CycleStartCompleted, LogLevel.Info)
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Failed to add Cycle'" & .Name & "' to All Running Cycles", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                'Current code to write data here.
                If additionalCircuits.Count > 0 Then
                    ' Make sure to force read the inputs here on all nonpolling groups.
                    ForceReadNonPollingTagGroups()

                    ' Non-polling tag groups are force-read once before the first forced write, as
                    ' the comment above asks. Each forced-write circuit is then finished at once.
                    ' Output data and print links run in separate Try blocks, so a mapping error
                    ' in one does not stop the other. Afterwards the Circuit row gets its
                    ' CloseDate, and the circuit is flagged Started and FinalDataWritten whether
                    ' or not those writes succeeded.
                    For Each runningciruit In additionalCircuits
                        AllDataservLog.AddLogItem("Writing data for forced-write circuit '" & runningciruit.Name & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        Try
                            ProcessOutgoingData(runningciruit)
                        Catch ex As Exception
                            NotifyAllClients("There was an error processing data for Circuit '" & runningciruit.Name & "' Started On '" & runningciruit.CircuitStartTime.ToString & "'!  There seems to be a problem with the output mapping.  Error was: " & ex.Message)
                            AllDataservLog.AddLogItem("Failed to process output data for Circuit '" & runningciruit.Name & "'", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                        End Try

                        'Current code to process printing here.
                        Try
                            ProcessPrintLinks(runningciruit)
                        Catch ex As Exception
                            NotifyAllClients("There was an error printing labels for Circuit '" & runningciruit.Name & "' Started On '" & runningciruit.CircuitStartTime.ToString & "'!  There seems to be a problem with the print mapping.  Error was: " & ex.Message)
                            AllDataservLog.AddLogItem("Failed to print labels for Circuit '" & runningciruit.Name & "'", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                        End Try

                        'We fall to here if we succeed on the writedata or not.
                        DataservSystemDatabase.QuickNonQuery("UPDATE Circuit SET CloseDate = GetDate() WHERE Circuit_ID = " & runningciruit.CircuitID)
                        runningciruit.Started = True
                        runningciruit.FinalDataWritten = True
                    Next
                End If

                ' KeyComponentsVerified on the cycle decides the final message. When verified,
                ' plugins receive OnCycleStarted. When not, no plugin is told the cycle started,
                ' even though it is already in AllRunningCycles and its forced writes have run.
                If .KeyComponentsVerified Then
                    ' Now we just need to let the client know the cycle was successfully assigned.
                    ResponseMessage = "Cycle Started Successfully!"

                    PluginManager.Plugins.ForEach(Sub(p As AbstractPlugin) HandlePluginErrors(p, Sub() p.OnCycleStarted(currentcycle)))

                    AllDataservLog.AddLogItem("Responding to client 'Start Cycle' Request with 'Success'", LogItem.DataservEvents.CycleStartCompleted, LogLevel.Info)
                Else
                    ResponseMessage = "Key Component Verification Failed"
                    ResponseIsBad = True
                End If
            Else
                ' This is the skip condition.
                If AllCircuitsSkipped Then
                    ' Reached when SuccessfulStart is False. A fully skipped start is reported as
                    ' not bad. Any other failure keeps the message set earlier in the loop, and
                    ' the charge-amount text is used only when no step set one.
                    ResponseMessage = $"All Circuits for Cycle '{.Name}' were skipped."
                    ResponseIsBad = False
                Else
                    If String.IsNullOrWhiteSpace(ResponseMessage) Then
                        ResponseMessage = "All Circuits Have Charge Amount Set As '0'. Unit/Circuit Must Be Reset To Be Re-run."
                        ResponseIsBad = True
                    End If
                End If

            End If

        End With
    End Sub
    ''' <summary>
    ''' Builds the circuits to run in place of a skipped circuit. Only OnSkip and OnSkipAndAnyFinish
    ''' spawns act now. Each one is cloned from the configured cycle, given a recipe from
    ''' Startcycle_GetRecipe using the cycle's scan items and request, stamped with the current time
    ''' and inserted into the Circuit table. If the spawn's own skip conditional is True, its spawns
    ''' are collected recursively in its place; otherwise the spawn itself is returned. Any
    ''' exception is logged and rethrown to StartCycle.
    ''' </summary>
    Private Function StartCycle_FindCircuitToStartFromSkip(PotentialCycle As DataservCycle.Cycle, SkippedCircuit As DataservCycle.Circuit) As List(Of DataservCycle.Circuit)
        Dim Lst As New List(Of DataservCycle.Circuit)

        For Each SpawnedCircuit As DataservCycle.SpawnedCircuit In SkippedCircuit.SpawnedCircuits
            ' This Select Case has no Case Else, so spawn styles other than the four named are
            ' passed over silently.
            Select Case SpawnedCircuit.SpawnStyle
                Case DataservCycle.SpawnedCircuit.SpawnStyles.OnAnyFinish, DataservCycle.SpawnedCircuit.SpawnStyles.OnCompletionOfCycle
                    ' Does not take effect yet.
                    Continue For
                Case DataservCycle.SpawnedCircuit.SpawnStyles.OnSkip, DataservCycle.SpawnedCircuit.SpawnStyles.OnSkipAndAnyFinish
                    ' Add him back into the process queue
                    Dim CircuitToSpawn As DataservCycle.Circuit = Nothing
                    Try
                        CircuitToSpawn = Clone(AllDataservCycles(PotentialCycle.Name).Circuits(SpawnedCircuit.Name))
                        ' The literal "" passed for the ByRef response is a temporary, so the
                        ' lookup's error text is lost. A recipe of Nothing is still assigned, and
                        ' the circuit is still inserted.
                        Dim rep As DataservCycle.Recipe = Startcycle_GetRecipe(CircuitToSpawn, PotentialCycle.ScanItems, "", PotentialCycle.Request)
                        CircuitToSpawn.CircuitStartTime = Now()
                        CircuitToSpawn.ActiveRecipe = rep
                        'Next write all the recipes for the cycle to the database
                        Try
                            Dim dsCircuitID = DataservSystemDatabase.QuickQuery("INSERT INTO Circuit (Cycle_Id, Recipe, CircuitName,InsertDate) " & "VALUES(" & PotentialCycle.CycleID & ", '" & SerializeToBase64(CircuitToSpawn.ActiveRecipe) & "','" & Replace(CircuitToSpawn.Name, "'", "''") & "',GetDate()) SELECT @@IDENTITY")
                            If dsCircuitID IsNot Nothing Then
                                CircuitToSpawn.CircuitID = CLng(dsCircuitID.Tables(0).Rows(0).Item(0))
                            Else
                                AllDataservLog.AddLogItem("Failed to write row to 'Circuit' Table" & CircuitToSpawn.Name & "'", LogItem.DataservEvents.DatabaseWriteFailed)
                            End If
                        Catch ex As Exception
                            AllDataservLog.AddLogItem("Failed to write recipe for Circuit '" & CircuitToSpawn.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace)
                        End Try

                        ' The spawn is tested after its recipe is set, because skip inserts read
                        ' values from ActiveRecipe. Recursion ends only when a spawn is not
                        ' skipped or has no on-skip spawns.
                        If CBool(RegularExpression.Parse(ParseSkipConditionalMetaInserts(PotentialCycle.ScanItems, CircuitToSpawn))) Then
                            Dim AdditionalSkippedCircuits As List(Of DataservCycle.Circuit) = StartCycle_FindCircuitToStartFromSkip(PotentialCycle, CircuitToSpawn)
                            Lst.AddRange(AdditionalSkippedCircuits)
                        Else
                            Lst.Add(CircuitToSpawn)
                        End If
                    Catch ex As Exception
                        ' Log the failure and pass it on.
                        AllDataservLog.AddLogItem($"Could not Process Find Circuit From Skip on '{SpawnedCircuit.Name}'.", LogItem.DataservEvents.CycleStartFailed)
                        Throw ex
                    End Try

            End Select
        Next

        Return Lst
    End Function

    ''' <summary>
    ''' Checks scanned key components against the key component model for each recipe of the cycle.
    ''' When the KeyComponentBypass environment item is true in any letter case, every circuit is
    ''' recorded as bypassed and True is returned. Otherwise each distinct recipe is checked once
    ''' against the model for the scanned Model, and a plugin may take over that check. Failing
    ''' component names are gathered into sMessage and into a per-recipe message shown on HMI tags.
    ''' A recipe without a matching model counts as valid.
    ''' </summary>
    Private Function KeyComponentsValidated(ScanItems As ScanItemCollection, Cycle As DataservCycle.Cycle, ByRef sMessage As String) As Boolean
        Dim Environ As DataservEnvironmentItem = AllDataservEnvironmentItems("KeyComponentBypass")
        If Environ IsNot Nothing Then
            ' The value is lower-cased and compared with "true", so True and TRUE bypass the check
            ' while -1 or 1 do not.
            If Environ.Value.ToString.ToLower = "true" Then
                ' Key Component Bypass
                sMessage = "Key Components Bypassed"
                For Each c As DataservCycle.Circuit In Cycle.Circuits
                    ' Each circuit's Recipe expression is resolved to a Recipe object only to get
                    ' its name, which keys the history tags.
                    Dim rcp = (CType(RegularExpression.Parse(c.Recipe), DataservCycle.Recipe)).Name
                    UpdateLast10KeyComponentResults(Cycle.Name, c.Name, rcp, sMessage, True)
                Next
                Return True
            End If
        End If
        'Now we need to put in the Key Component Validation as all "modcontinuecycle" commands run through here.
        Dim RecipeList As New List(Of String)
        Dim RecipeMessages As New Dictionary(Of String, String)
        'start keycomponents at true (valid) becuase if no Key Component file or no component found matching the recipe, we actually do not invalidate the start command.
        Dim KeyComponentsAreValid As Boolean = True
        ' All recipes of the cycle are matched against this one scanned model.
        Dim model As String = ScanItems("Model").Value

        For Each thisCircuit As DataservCycle.Circuit In Cycle.Circuits
            Dim thisKeyComponentMessages As String = ""
            Dim thisRecipe As String = CType(RegularExpression.Parse(thisCircuit.Recipe), DataservCycle.Recipe).Name

            ' RecipeList ensures each recipe name is checked only once. A later circuit with the
            ' same recipe reuses the message stored in RecipeMessages, so both circuits show the
            ' same result.
            If Not RecipeList.Contains(thisRecipe) Then

                RecipeList.Add(thisRecipe)

                'now get keycomponentmodel that matches current model
                Dim thisKeyComponent As KeyComponentModel = GetKeyComponentModel(model, thisRecipe)

                ' If the KeyComponent is set as nothing there is nothing to check, as KeyComponentsAreValid is already true
                If thisKeyComponent IsNot Nothing Then

                    ' Handle Plugin Based Confirmation.
                    If Not PluginManager.Plugins.Any(Function(p As AbstractPlugin) CBool(HandlePluginErrors(p, Function() p.OnKeyComponentsProcessed(Cycle, thisCircuit, thisKeyComponent)))) Then

                        ' This block runs only when no plugin's OnKeyComponentsProcessed returned
                        ' True. DoneKeyComponents holds names already handled: a name that occurs
                        ' several times in the model is handled for all its occurrences on its
                        ' first appearance, and later occurrences are skipped.
                        Dim DoneKeyComponents As New List(Of String)

                        For Each dupeKC As KeyComponent In thisKeyComponent.KeyComponents
                            If DoneKeyComponents.Contains(dupeKC.Name) Then
                                ' This key component is already processed as a duplicate, skip it.
                                Continue For
                            End If

                            ' A component with no scan item of the same name fails outright, since
                            ' there is no value to compare.
                            If ScanItems(dupeKC.Name) Is Nothing Then
                                ' Scan Item defintions are improperly configured if they do not exist in the ScanItem collection. 
                                AllDataservLog.AddLogItem($"Key Compoent Scan Items Incorrectly Configured. Model: '{model}' has Component: '{dupeKC.Name}' that does not have a scan item defined.", LogItem.DataservEvents.ScanItemValidationFailed, LogLevel.Info)
                                KeyComponentsAreValid = False
                                sMessage = sMessage & dupeKC.Name & ", "
                                thisKeyComponentMessages = thisKeyComponentMessages & dupeKC.Name & ", "
                                ' If the scan item isn't defined, we can skip duplicational lookups as it will have already failed
                            Else
                                Dim duplicateKCs As List(Of KeyComponent) = (From thiskc In thisKeyComponent.KeyComponents
                                                                             Where dupeKC.Name = thiskc.Name
                                                                             Select thiskc).ToList()
                                ' Single-occurrence case. The trimmed scan value must appear in
                                ' ValidValues, and an empty ValidValues list accepts any value.
                                ' With ValidValues {"A12","B7"}, " A12 " passes after trimming and
                                ' "A13" fails.
                                If duplicateKCs.Count = 1 Then
                                    ' all scanning for one component is comma delimited, therefor a single resulting duplicateKC will have comma delimited valid values.
                                    Dim scanValue As String = Trim(ScanItems(dupeKC.Name).Value.ToString)
                                    If dupeKC.ValidValues.Count > 0 AndAlso Not dupeKC.ValidValues.Contains(scanValue) Then
                                        ' Key Component Failed to validate against the single entry.
                                        AllDataservLog.AddLogItem("Key Component Failure, dupeKC.Count=1, Scanned Value=" & scanValue & ", Valid Values: " & String.Join(",", dupeKC.ValidValues.ToArray), LogItem.DataservEvents.ScanItemValidationFailed, LogLevel.Info)
                                        KeyComponentsAreValid = False
                                        sMessage = sMessage & dupeKC.Name & ", "
                                        thisKeyComponentMessages = thisKeyComponentMessages & dupeKC.Name & ", "
                                    End If
                                Else
                                    ' we get an array of items to match from one scan.  Each scanItemName maps to dupeKC based on position
                                    Dim scanValueString As String = Trim(ScanItems(dupeKC.Name).Value.ToString)
                                    ' Empty entries are dropped, but the parts are not trimmed.
                                    ' With two occurrences whose valid values are {"A"} and {"B"}:
                                    ' "A,B" passes; "B,A" fails at both positions; "A" fails the
                                    ' count check; and "A, B" fails because its second part is "
                                    ' B".
                                    Dim scanValues() As String = scanValueString.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                                    If scanValues.Count <> duplicateKCs.Count Then
                                        ' Total scanned values do not match total key components
                                        AllDataservLog.AddLogItem("Key Component Failure, scanValues.Count <> dupeKC.Count, Scanned Value=" & scanValueString & ", Valid Values: " & String.Join(",", scanValues), LogItem.DataservEvents.ScanItemValidationFailed, LogLevel.Info)
                                        KeyComponentsAreValid = False
                                        sMessage = sMessage & dupeKC.Name & ", "
                                        thisKeyComponentMessages = thisKeyComponentMessages & dupeKC.Name & ", "
                                    Else
                                        ' We have scan items for all key components
                                        For i = 0 To duplicateKCs.Count - 1
                                            Try
                                                Dim workingKC = duplicateKCs(i)
                                                ' Part i of the split scan is compared with the
                                                ' ValidValues of the i-th occurrence; an empty list
                                                ' accepts anything at that position.
                                                If workingKC.ValidValues.Count > 0 AndAlso Not workingKC.ValidValues.Contains(scanValues(i)) Then
                                                    AllDataservLog.AddLogItem("Key Component Failure, workingKC = dupeKC(i), Scanned Value=" & scanValueString & ", Valid Values: " & String.Join(",", scanValues), LogItem.DataservEvents.ScanItemValidationFailed, LogLevel.Info)
                                                    KeyComponentsAreValid = False
                                                    sMessage = sMessage & dupeKC.Name & ", "
                                                    thisKeyComponentMessages = thisKeyComponentMessages & dupeKC.Name & ", "
                                                End If
                                            Catch ex As Exception
                                                ' This is an error condition.  There should always be a KC found.  If there is not (there's an actual error)
                                                ' Since it's an error state, we assume the worst and kill the cycle with a failure. 
                                                KeyComponentsAreValid = False
                                                sMessage = sMessage & dupeKC.Name & ", "
                                                thisKeyComponentMessages = thisKeyComponentMessages & dupeKC.Name & ", "
                                                AllDataservLog.AddLogItem($"Failure Handling Duplicate Key Component of '{dupeKC.Name}'", LogItem.DataservEvents.KeyComponentLoadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                            End Try
                                        Next
                                    End If
                                End If
                            End If

                            ' The name is marked done after every branch, so its other occurrences
                            ' are never checked again.
                            DoneKeyComponents.Add(dupeKC.Name)
                        Next
                    End If
                End If

                ' Runs for every new recipe, whether or not a key component model was found. When
                ' the KeyComp_Info Error_Code tag is nonzero and Error_Response holds text, that
                ' text is added to both messages. KeyComponentsAreValid is left unchanged.
                Try
                    ' We need to see if there is a ConfirmationModule that returns the Response Value from the PLC.
                    ' This is at the point in time that the script is complete.
                    If (AllDataservTaglist.Tag("TAGGROUP::KeyComp_Info::TAG::Error_Code") IsNot Nothing) Then
                        ' ErrorCode exists
                        If AllDataservTaglist.Tag("TAGGROUP::KeyComp_Info::TAG::Error_Code").Value <> 0 Then
                            'Occured.  See if the response message exists.
                            If (AllDataservTaglist.Tag("TAGGROUP::KeyComp_Info::TAG::Error_Response") IsNot Nothing AndAlso
                                Not String.IsNullOrEmpty(AllDataservTaglist.Tag("TAGGROUP::KeyComp_Info::TAG::Error_Response").Value)) Then
                                sMessage &= AllDataservTaglist.Tag("TAGGROUP::KeyComp_Info::TAG::Error_Response").Value & ", "
                                thisKeyComponentMessages &= AllDataservTaglist.Tag("TAGGROUP::KeyComp_Info::TAG::Error_Response").Value & ", "
                            End If
                        End If
                    End If
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Key Component Message Update Throw an Exception.", LogItem.DataservEvents.KeyComponentLoadFailed, ex.Message, ex.StackTrace)
                End Try
                ' The stored per-recipe message still ends with ", " when non-empty. Trimming
                ' happens after this point, so cached and fresh messages are trimmed the same way.
                RecipeMessages(thisRecipe) = thisKeyComponentMessages
            Else
                thisKeyComponentMessages = RecipeMessages(thisRecipe)
            End If

            ' Each failure was appended as "name, ", so removing the last two characters drops the
            ' trailing separator: "Valve, Pump, " becomes "Valve, Pump". An empty message becomes
            ' the fixed verified text, which UpdateLast10KeyComponentResults recognises by an
            ' upper-case comparison.
            If thisKeyComponentMessages = "" Then thisKeyComponentMessages = "Key Components Verified" Else thisKeyComponentMessages = Left(thisKeyComponentMessages, thisKeyComponentMessages.Length - 2)

            ' Make a temp tag to display on HMI
            '------------------------------------------------------------------------------------------------
            UpdateLast10KeyComponentResults(Cycle.Name, thisCircuit.Name, thisRecipe, thisKeyComponentMessages)

        Next

        ' The combined message across all recipes is trimmed the same way. sMessage is ByRef and
        ' only appended to, so any text the caller passed in stays at the front.
        If sMessage = "" Then sMessage = "Key Components Verified" Else sMessage = Left(sMessage, sMessage.Length - 2)

        Return KeyComponentsAreValid

    End Function
    ''' <summary>
    ''' Records one key-component result per cycle, circuit and recipe on tags in the SpecialStreams
    ''' group. There is a current tag and a ten-slot history, each with foreground and background
    ''' colour tags. Missing tags are created first, the history is shifted down one slot, and the
    ''' new message goes into slot 1 and into the current tag. Any error is only logged.
    ''' </summary>
    Private Sub UpdateLast10KeyComponentResults(sCycleName As String, sCircuitName As String, sRecipeName As String, sMessage As String, Optional bypass As Boolean = False)
        Try
            ' Nothing is recorded when no key component model exists for the recipe under any
            ' model, so such recipes leave no history even when bypassed.
            If Not AllDataservKeyComponentModels.Any(Function(KCM As KeyComponentModel) KCM.Recipe = sRecipeName) Then
                AllDataservLog.AddLogItem("Key Component Model for this cycle does not exist, this usually represents a data error.  Should check this out.", LogItem.DataservEvents.Checkpoint, 1, LogLevel.Warn)
                Exit Sub
            End If

            ' Names follow cycle_circuit_recipe_KeyComponentResult. For example, cycle C1, circuit
            ' Left and recipe R2 give C1_Left_R2_KeyComponentResult, plus matching
            ' _ForegroundColor and _BackgroundColor tags.
            Dim tagNameBase As String = sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult"
            Dim tagNameForeColor As String = tagNameBase & "_ForegroundColor"
            Dim tagNameBackColor As String = tagNameBase & "_BackgroundColor"

            If AllDataservTaglist.TagGroups("SpecialStreams").Tags.Get(tagNameBase) Is Nothing Then AllDataservTaglist.TagGroups("SpecialStreams").Tags.Add(New Tag(tagNameBase, "SpecialStreams", "N/A", Tag.Tag_Type.Special))
            If AllDataservTaglist.TagGroups("SpecialStreams").Tags.Get(tagNameForeColor) Is Nothing Then AllDataservTaglist.TagGroups("SpecialStreams").Tags.Add(New Tag(tagNameForeColor, "SpecialStreams", "N/A", Tag.Tag_Type.Special))
            If AllDataservTaglist.TagGroups("SpecialStreams").Tags.Get(tagNameBackColor) Is Nothing Then AllDataservTaglist.TagGroups("SpecialStreams").Tags.Add(New Tag(tagNameBackColor, "SpecialStreams", "N/A", Tag.Tag_Type.Special))

            ' Creates any missing history slots _1 to _10 and their colour tags, so the shift
            ' below can address every slot.
            For i = 1 To 10
                tagNameBase = sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & i.ToString
                tagNameForeColor = tagNameBase & "_ForegroundColor"
                tagNameBackColor = tagNameBase & "_BackgroundColor"

                If AllDataservTaglist.TagGroups("SpecialStreams").Tags.Get(tagNameBase) Is Nothing Then AllDataservTaglist.TagGroups("SpecialStreams").Tags.Add(New Tag(tagNameBase, "SpecialStreams", "N/A", Tag.Tag_Type.Special))
                If AllDataservTaglist.TagGroups("SpecialStreams").Tags.Get(tagNameForeColor) Is Nothing Then AllDataservTaglist.TagGroups("SpecialStreams").Tags.Add(New Tag(tagNameForeColor, "SpecialStreams", "N/A", Tag.Tag_Type.Special))
                If AllDataservTaglist.TagGroups("SpecialStreams").Tags.Get(tagNameBackColor) Is Nothing Then AllDataservTaglist.TagGroups("SpecialStreams").Tags.Add(New Tag(tagNameBackColor, "SpecialStreams", "N/A", Tag.Tag_Type.Special))
            Next

            ' Copies run from slot 9 into slot 10 down to slot 1 into slot 2, so each value moves
            ' before its own slot is overwritten, and slot 10's old value is discarded. If slots 1
            ' and 2 held X and Y before the call, afterwards slot 2 holds X, slot 3 holds Y and
            ' slot 1 gets the new message.
            For i = 9 To 1 Step -1
                ' Tags are reached by resolving a TAGGROUP::SpecialStreams::TAG::name path through
                ' RegularExpression.Parse, and DirectCast throws if the path resolves to anything
                ' other than a Tag.
                DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & (i + 1).ToString), Tag).Value = DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & i.ToString), Tag).Value
                DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & (i + 1).ToString & "_ForegroundColor"), Tag).Value = DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & i.ToString & "_ForegroundColor"), Tag).Value
                DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & (i + 1).ToString & "_BackgroundColor"), Tag).Value = DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_" & i.ToString & "_BackgroundColor"), Tag).Value
            Next

            DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_1"), Tag).Value = sMessage
            DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_1_ForegroundColor"), Tag).Value = Color.FromArgb(236, 240, 241)
            ' The background follows the result: one colour when bypassed or when the message
            ' equals "Key Components Verified" ignoring case, another colour for any list of
            ' failures.
            DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_1_BackgroundColor"), Tag).Value = If(bypass OrElse sMessage.ToUpper = "KEY COMPONENTS VERIFIED", Color.FromArgb(22, 160, 133), Color.FromArgb(192, 57, 43))

            'Update the Start Cycle Key Component Tag as well.
            DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult"), Tag).Value = sMessage
            ' The current-result tag uses a fixed foreground colour different from the history
            ' slots, but the same background rule.
            DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_ForegroundColor"), Tag).Value = Color.LightYellow
            DirectCast(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & sCycleName & "_" & sCircuitName & "_" & sRecipeName & "_KeyComponentResult_BackgroundColor"), Tag).Value = If(bypass OrElse sMessage.ToUpper = "KEY COMPONENTS VERIFIED", Color.FromArgb(22, 160, 133), Color.FromArgb(192, 57, 43))

        Catch ex As Exception
            AllDataservLog.AddLogItem("Error Processing Last 10 Key Component Tag Items.", LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first model whose Recipe matches exactly and whose ModelNumber matches ignoring
    ''' case, or Nothing when none does. Because And does not short-circuit, both comparisons are
    ''' evaluated for every entry.
    ''' </summary>
    Function GetKeyComponentModel(sModel As String, sRecipe As String) As KeyComponentModel
        Dim foundKC As KeyComponentModel = Nothing

        For Each mdl In AllDataservKeyComponentModels
            If mdl.Recipe = sRecipe And mdl.ModelNumber.ToUpper = sModel.ToUpper Then
                foundKC = mdl
                Exit For
            End If
        Next

        Return foundKC
    End Function

    ''' <summary>
    ''' Replaces each %%...%% insert in the circuit's SkipConditional with a value, so
    ''' RegularExpression.Parse can evaluate the result. Only inserts that start with THIS are
    ''' accepted. THIS.name and THIS.RECIPEROW::name read recipe table values, from crep when it is
    ''' given and otherwise from the active recipe. THIS.RECIPEITEM::name reads a recipe field, and
    ''' THIS.SCANITEM::name inserts a scan item's raw value. Recipe values are prefixed with
    ''' LITERAL:: so the parser treats them as literal text.
    ''' </summary>
    Public Function ParseSkipConditionalMetaInserts(myScanItems As ScanItemCollection, myCircuit As DataservCycle.Circuit, Optional crep As DataservCycle.Recipe = Nothing) As String
        Dim baseText As String = myCircuit.SkipConditional
        Dim newstring = New Text.StringBuilder("")
        ' lastcheck stays 1, so each Mid reads from the start of the text that remains; baseText
        ' is cut back after every insert.
        Dim lastcheck As Integer = 1


        ' Trace for "x%%THIS.Q%%y" with table value Q = 5. lookstart is 1, so "x" is copied and
        ' the rest becomes "THIS.Q%%y". lookend is 6, so the insert is "THIS.Q" and the rest
        ' becomes "y". The result is "xLITERAL::5y". An opening %% with no closing one leaves
        ' lookend at -1, and Mid raises an exception for the negative length.
        Do Until baseText.Length = 0
            Dim lookstart = baseText.IndexOf("%%")
            If lookstart = -1 Then
                newstring.Append(baseText)
                baseText = ""
            Else
                Dim Text = Mid(baseText, lastcheck, (lookstart - lastcheck + 1))
                newstring.Append(Text)
                ' Mid is 1-based, so starting at lookstart + 3 skips the two % characters found at
                ' 0-based index lookstart, and the length takes everything after them.
                baseText = Mid(baseText, lookstart + 3, (baseText.Length - lookstart - 2))
                Dim lookend = baseText.IndexOf("%%")
                Dim TextInsert As String = Mid(baseText, 1, lookend)
                baseText = Mid(baseText, lookend + 3, (baseText.Length - lookend - 2))

                ' Split on "." separates the keyword from the reference. An insert with no dot
                ' yields a single element, and reading strx(1) then raises an exception.
                Dim strx = Split(TextInsert, ".")

                'we need to figure out what type of information is being inserted into the skip statment.
                Dim parsedMetaInsert As String = ""

                'If the first part is "THIS", then we are pulling an item from the process
                'within this scan
                If strx(0).ToUpper = "THIS" Then
                    If strx(1).Contains("::") Then
                        ' Split with "::" splits on the whole two-character delimiter, so
                        ' RECIPEROW::Fill2Quantity yields RECIPEROW and Fill2Quantity.
                        Dim OpenSource() As String = Split(strx(1), "::")

                        Select Case OpenSource(0).ToUpper()
                            Case "RECIPEROW"
                                ' Next, we need to see if a recipe exists.  If it does, we get our value from the recipe variable
                                ' otherwise, we get our value from the recipe table.
                                If crep IsNot Nothing Then
                                    parsedMetaInsert = "LITERAL::" & crep.RecipeTableValues(OpenSource(1))
                                Else
                                    parsedMetaInsert = "LITERAL::" & myCircuit.ActiveRecipe.RecipeTableValues(OpenSource(1))
                                End If
                            Case "RECIPEITEM"
                                parsedMetaInsert = "LITERAL::" & myCircuit.ActiveRecipe.RecipeFields(OpenSource(1)).Value
                            Case "SCANITEM"
                                ' Unlike the recipe sources, the scan value is inserted without
                                ' the LITERAL:: prefix, so the parser receives the scanned text as
                                ' part of the expression itself.
                                parsedMetaInsert = myScanItems(OpenSource(1)).Value()
                                AllDataservLog.AddLogItem("Scan Item '" & OpenSource(1) & "' evaluated to '" & parsedMetaInsert & "' in Skip Circuit Conditional Logic", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            Case Else
                                'not implemented error
                                Throw New NotImplementedException("Insert type '" & OpenSource(0) & "' not supported.")
                        End Select

                    Else
                        ' Without "::", THIS.name is a recipe table value. A missing key raises an
                        ' exception, which CheckSkipAndSpawnedCircuits logs and the StartCycle
                        ' paths let propagate.
                        If crep IsNot Nothing Then
                            If crep.RecipeTableValues.Keys.Contains(strx(1)) Then
                                parsedMetaInsert = "LITERAL::" & crep.RecipeTableValues(strx(1))
                            Else
                                ' not available.
                                Throw New Exception("Could not Retrive value for meta insert of " & strx(1) & " as it does not exist in the RecipeTableValues." & vbNewLine & "modStartCycle.vb ParseMetaInserts ~LN414.")
                            End If

                        Else
                            If myCircuit.ActiveRecipe.RecipeTableValues.Keys.Contains(strx(1)) Then
                                parsedMetaInsert = "LITERAL::" & myCircuit.ActiveRecipe.RecipeTableValues(strx(1))
                            Else
                                ' not available.
                                Throw New Exception("Could not Retrive value for meta insert of " & strx(1) & " as it does not exist in the RecipeTableValues." & vbNewLine & "modStartCycle.vb ParseMetaInserts ~LN414.")
                            End If
                        End If

                    End If
                Else
                    'not implemented error
                    Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End If

                newstring.Append(parsedMetaInsert)

            End If
        Loop

        Return newstring.ToString

    End Function
    ''' <summary>
    ''' Uses the same %%...%% scanner as ParseSkipConditionalMetaInserts, but THIS.name names a scan
    ''' item whose value is inserted with the LITERAL:: prefix. A missing scan item raises
    ''' NullReferenceException, and any keyword other than THIS raises NotImplementedException.
    ''' ConcatenateScanItems calls it for parts that contain inserts.
    ''' </summary>
    Private Function ParseConcatenationMetaInserts(sBaseText As String, myScanItems As ScanItemCollection) As String
        Dim baseText = sBaseText
        Dim newstring = New Text.StringBuilder("")
        Dim lastcheck As Integer = 1

        Do Until baseText.Length = 0
            Dim lookstart = baseText.IndexOf("%%")
            If lookstart = -1 Then
                newstring.Append(baseText)
                baseText = ""
            Else
                Dim Text = Mid(baseText, lastcheck, (lookstart - lastcheck + 1))
                newstring.Append(Text)
                baseText = Mid(baseText, lookstart + 3, (baseText.Length - lookstart - 2))
                Dim lookend = baseText.IndexOf("%%")
                Dim TextInsert As String = Mid(baseText, 1, lookend)
                baseText = Mid(baseText, lookend + 3, (baseText.Length - lookend - 2))

                Dim strx = Split(TextInsert, ".")
                'we need to figure out what type of information is being inserted into the skip statment.
                Dim parsedMetaInsert As String = ""

                'If the first part is "THIS", then we are pulling an item from the process
                'within this scan
                If strx(0).ToUpper = "THIS" Then
                    Dim thisSI As ScanItem = myScanItems(strx(1))
                    If thisSI IsNot Nothing Then
                        parsedMetaInsert = "LITERAL::" & thisSI.Value
                    Else
                        Throw New NullReferenceException("Missing Self-Reference, '" & TextInsert & "' supplied in scan item concatenation parse expression.")
                    End If
                Else
                    'not implemented error
                    Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End If

                newstring.Append(parsedMetaInsert)

            End If
        Loop

        Return newstring.ToString

    End Function
    ''' <summary>
    ''' Applies the same scanner to a branch scan item's BranchConditional. The only supported
    ''' insert is THIS.SOURCE: the value of the scan item named by the branch's Source.
    ''' </summary>
    Private Function ParseScanBranchMetaInserts(branchItem As ScanItem, myScanItems As ScanItemCollection) As String

        Dim baseText As String = branchItem.BranchConditional
        Dim newstring = New Text.StringBuilder("")
        Dim lastcheck As Integer = 1

        Do Until baseText.Length = 0

            Dim lookstart = baseText.IndexOf("%%")

            If lookstart = -1 Then
                newstring.Append(baseText)
                baseText = ""
            Else
                Dim Text = Mid(baseText, lastcheck, (lookstart - lastcheck + 1))
                newstring.Append(Text)
                baseText = Mid(baseText, lookstart + 3, (baseText.Length - lookstart - 2))
                Dim lookend = baseText.IndexOf("%%")
                Dim TextInsert As String = Mid(baseText, 1, lookend)
                baseText = Mid(baseText, lookend + 3, (baseText.Length - lookend - 2))

                Dim strx = Split(TextInsert, ".")

                'we need to figure out what type of information is being inserted into the skip statment.
                Dim parsedMetaInsert As String = ""

                'If the first part is "THIS", then we are pulling an item from the process
                'within this scan
                If strx(0).ToUpper = "THIS" Then
                    Select Case strx(1).ToUpper
                        Case "SOURCE"
                            Dim thisSI As ScanItem = myScanItems(branchItem.Source)
                            If thisSI Is Nothing Then Throw New NullReferenceException("Scan item '" & branchItem.Source & "' not found in current collection.")
                            ' The value is escaped with Uri.EscapeDataString, so characters such
                            ' as commas or spaces reach the parser percent-encoded; a scanned A,B
                            ' becomes A%2CB.
                            parsedMetaInsert = "LITERAL::" & Uri.EscapeDataString(thisSI.Value)
                        Case Else
                            Throw New NotSupportedException("Unsupport Self-Reference, '" & TextInsert & "' supplied in scan item branch conditional.")
                    End Select
                Else
                    'not implemented error
                    Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End If

                newstring.Append(parsedMetaInsert)

            End If
        Loop

        Return newstring.ToString

    End Function

    ''' <summary>
    ''' Fills and checks scan item values from the request's query string before a cycle starts.
    ''' Items are processed in collection order, and the loop stops at the first failure. Sub-items,
    ''' branch items and concatenations take their values from items already processed.
    ''' Customization overrides, an OPID fill-in and the plugins' OnScanItemsValidated run
    ''' afterwards. Returns True only when everything passes, with the reason in sResponse
    ''' otherwise. myScanItems is ByRef because LoadScanItems may replace it.
    ''' </summary>
    Public Function ValidateScan(myRequest As Request, ByRef myScanItems As ScanItemCollection, ByRef sResponse As String, bIgnoreConditional As Boolean) As Boolean
        ' The legacy processing always sends a scan items object for processing, so to maintain flow should scanitems be populated or not
        ' in the screen definition, we need to basically ignore the scanitem object sent from the request.

        Dim bValid As Boolean = True

        ' A missing or empty collection is replaced by the configured definitions, and the caller
        ' gets the loaded collection back through the ByRef parameter.
        If myScanItems Is Nothing OrElse myScanItems.Count < 1 Then
            myScanItems = LoadScanItems()
        End If

        AllDataservLog.AddLogItem("Starting Scan Validation", LogItem.DataservEvents.ScanItemValidationAttempted, LogLevel.Info)

        For Each si As ScanItem In myScanItems

            Try
                ' bValid is checked at the top because an Exit For inside the inner branch or
                ' sub-item loops leaves only that inner loop; the outer loop then stops on its
                ' next pass.
                If bValid = False Then
                    Exit For
                End If

                ' A missing key and a key with an empty value both give "", so a required item
                ' sent blank fails exactly like one not sent.
                Dim SearchResult = GetCaseInsensitiveQueryStringItem(si.Name, myRequest)

                ' CONDITIONAL_INCOMING items count as incoming unless bIgnoreConditional is set.
                ' Other item types skip validation here and reach only the concatenation step
                ' below.
                If si.Type.ToUpper = "INCOMING" OrElse (si.Type.ToUpper = "CONDITIONAL_INCOMING" AndAlso bIgnoreConditional = False) Then
                    ' We want to check ALL incomming values for exists and if they are "" then stop the process with a
                    ' flagged error.
                    If SearchResult = "" AndAlso si.Type.ToUpper = "INCOMING" Then
                        ' stop the process with an error.
                        AllDataservLog.AddLogItem($"Blank incoming item '{si.Name}' found, exiting.", LogItem.DataservEvents.ScanItemValidationFailed)
                        bValid = False
                        sResponse = $"Required Scan Item '{si.Name}' not found."
                        Exit For
                    End If

                    ' A CONDITIONAL_INCOMING item absent from the query string is set to "" and is
                    ' not validated. This test uses QueryString.Contains rather than the
                    ' case-insensitive lookup above.
                    If si.Type.ToUpper = "CONDITIONAL_INCOMING" AndAlso Not myRequest.QueryString.Contains(si.Name) Then
                        ' these are going to be used possibly as a terminal item in the operator scan.  It must exist in the stream as a STOP or something
                        si.Value = ""
                    Else
                        Dim esi As ScanItem = si

                        If esi.Validate(SearchResult) Then
                            esi.Value = SearchResult
                        Else
                            ' Basically, we found the scanned item, but it failed validation!!!  The action should handle the failure.
                            Select Case esi.ActionToPerform
                                ' Only Ignore keeps an invalid value. Discard, Prompt, Correct and
                                ' any unknown action all fail the scan with the same message.
                                Case ScanItemValidation.ValidationAction.Ignore                     ' This is a stupid option, but we process it all the same and just pass it on..
                                    esi.Value = SearchResult
                                Case ScanItemValidation.ValidationAction.Discard
                                    sResponse = SearchResult & " was not valid for " & si.Name
                                    bValid = False
                                    Exit For            ' We already have our error, so we can end the string collection therefore
                                Case ScanItemValidation.ValidationAction.Prompt
                                    sResponse = SearchResult & " was not valid for " & si.Name
                                    bValid = False
                                    Exit For            ' We already have our error, so we can end the string collection therefore
                                Case ScanItemValidation.ValidationAction.Correct
                                    sResponse = SearchResult & " was not valid for " & si.Name
                                    bValid = False
                                    Exit For            ' We already have our error, so we can end the string collection therefore
                                Case Else
                                    ' We should have handled the ValidationAction, but somehow it went past the end of conditional.
                                    ' treat this as a discard.  They have to fix their config.
                                    sResponse = SearchResult & " was not valid for " & si.Name
                                    bValid = False
                                    Exit For            ' We already have our error, so we can end the string collection therefore
                            End Select
                        End If

                        ' Now process all the branches for BRANCH statements.
                        Dim branchItems = From ThisItem As ScanItem In myScanItems
                                      Where ThisItem.Type.ToUpper = "BRANCH" And ThisItem.Source.ToUpper = esi.Name.ToUpper
                        ' Branch items are BRANCH items whose Source names this item, ignoring
                        ' case. Each branch's BranchConditional is filled through
                        ' ParseScanBranchMetaInserts and evaluated to a string. A non-empty result
                        ' selects the branch; an empty one means the branch does not apply.
                        Dim branchIndex As Integer

                        ' branchItems is a deferred query, so Count and every index re-run it
                        ' against myScanItems.
                        For branchIndex = 0 To branchItems.Count - 1
                            Dim SubItemParseString As String = ParseScanBranchMetaInserts(branchItems(branchIndex), myScanItems)
                            branchItems(branchIndex).BranchResult = DirectCast(RegularExpression.Parse(SubItemParseString), String)
                            AllDataservLog.AddLogItem($"Item '{branchItems(branchIndex).Name}', Evaluates to '{branchItems(branchIndex).BranchResult}'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                            If branchItems(branchIndex).BranchResult <> "" Then
                                Try
                                    AllDataservLog.AddLogItem($"Setting the value of branch scan item '{branchItems(branchIndex).Name}' to '{esi.GetSubItemValue(branchItems(branchIndex))}' from source value '{esi.Value}'", LogItem.DataservEvents.ScanSubItemValueParsed, LogLevel.Info)
                                    ' The branch item takes a substring of the source value chosen
                                    ' by its SubstringType. If exactly one OUTGOING item has
                                    ' Source BRANCH ITEM and a name equal to the branch result, it
                                    ' then takes its value from the branch item.
                                    branchItems(branchIndex).Value = esi.GetSubItemValue(branchItems(branchIndex), branchItems(branchIndex).SubstringType)
                                    'Be sure to add any outbound branch out to mimic the "outgoing" scans, which we bypass as they are found in the branch.
                                    Dim outBoundBranches = From ThisItem As ScanItem In myScanItems
                                                           Where ThisItem.Type.ToUpper = "OUTGOING" And ThisItem.Source.ToUpper = "BRANCH ITEM" And ThisItem.Name = branchItems(branchIndex).BranchResult
                                    If outBoundBranches.Count = 1 Then
                                        outBoundBranches(0).Value = branchItems(branchIndex).GetSubItemValue(outBoundBranches(0))
                                    End If
                                Catch ex As Exception
                                    ' An error here sets sResponse but not bValid, so the branch
                                    ' item is still validated below, and the scan continues if
                                    ' that validation passes.
                                    AllDataservLog.AddLogItem("An error occured parsing a branch sub item (" & branchItems(branchIndex).Name & ") from the start cycle command.", LogItem.DataservEvents.ScanItemValidationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                    sResponse = "An error occured parsing a branch sub item (" & branchItems(branchIndex).Name & ") from the start cycle command.  Error was '" & ex.Message & " " & ex.StackTrace & "'"
                                End Try
                                If Not branchItems(branchIndex).Validate Then
                                    sResponse = "Scanning Sub-Item " & branchItems(branchIndex).Name & " failed validation with value '" & branchItems(branchIndex).Value & "'."
                                    bValid = False
                                    ' Exit For leaves only the branch loop. The outgoing sub-items
                                    ' of this item are still processed, and the outer loop stops
                                    ' on its next pass.
                                    Exit For
                                End If
                            Else
                                ' This is NOT an error condition as it exists for the "ELSE" condition!  Example below.
                                ' Item.Branch = B1, Branch1 = "%%this.source, ==, 1%%", Branch2 = "%%this.source, >, 1%%".  This is why it is not an error condition.
                                AllDataservLog.AddLogItem(branchItems(branchIndex).Name & " Branch Result = '" & branchItems(branchIndex).BranchResult & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            End If
                        Next

                        ' OUTGOING items whose Source names this item are sub-items;
                        ' GetSubItemValue cuts their values out of the scanned value.
                        Dim si_ss = From ThisItem As ScanItem In myScanItems
                                    Where ThisItem.Type.ToUpper = "OUTGOING" And ThisItem.Source.ToUpper = esi.Name.ToUpper

                        ' Process the substituted items too.  In this case, the original item (Scan Item name) is the source and is part of
                        ' the actual scan text, but the configured items inside the item (from the same scan) are substring lookups and do not
                        ' need to be injected into the original outgoing string.
                        For csi As Int32 = 0 To si_ss.Count - 1
                            Try
                                Dim paramvalue As String = ""

                                ' Subitems of branch results take their value from the branch item.
                                If si_ss(csi).Source = "Branch Item" Then
                                    paramvalue = myScanItems.BranchItemFor(si_ss(csi).Name).GetSubItemValue(si_ss(csi))
                                Else
                                    paramvalue = esi.GetSubItemValue(si_ss(csi))
                                End If
                                si_ss(csi).Value = paramvalue
                            Catch exp As Exception
                                ' An grave error has occured here.  Log an message, stop the scan item process.
                                AllDataservLog.AddLogItem("An error occured parsing a sub item (" & si_ss(csi).Name & ") from the start cycle command.", LogItem.DataservEvents.ScanItemValidationFailed, exp.Message, exp.StackTrace, LogLevel.Info)
                                sResponse = "An error occured parsing a sub item (" & si_ss(csi).Name & ") from the start cycle command.  Error was '" & exp.Message & " " & exp.StackTrace & "'"
                                bValid = False
                                Exit For
                            End Try

                            If Not si_ss(csi).Validate Then
                                sResponse = "Scanning Sub-Item " & si_ss(csi).Name & " failed validation with value '" & si_ss(csi).Value & "'."
                                bValid = False
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Concatenation items read the current values of the items they name, so those
                ' parts must come earlier in the collection to have been filled during this pass.
                If si.Source = "Concatenation" Then
                    si.Value = ConcatenateScanItems(si, myScanItems)
                    AllDataservLog.AddLogItem("Setting the value of output scan item '" & si.Name & "' to '" & si.Value & "' from source value '" & si.BranchConditional & "'", LogItem.DataservEvents.ScanSubItemValueParsed, LogLevel.Info)
                End If

            Catch ex As Exception
                ' An grave error has occured here.  Log an message, stop the scan item process.
                AllDataservLog.AddLogItem("An error occured parsing  item (" & si.Name.ToString() & ") from the start cycle command.", LogItem.DataservEvents.ScanItemValidationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                ' The exception leaves bValid False, so the outer loop stops at the start of the
                ' next item.
                sResponse = "An error occured parsing a item (" & si.Name.ToString() & ") from the start cycle command.  Error was '" & ex.Message & " " & ex.StackTrace & "'"
                bValid = False
            End Try

        Next

        'Insert "OverRide" Code
        If CustomizationHandler.GetInstance().GetCustomization("GetSytanixSaltilloUnitStatus") IsNot Nothing Then
            ' With the unit-status customization present and enabled, the Serial scan value is
            ' looked up. If the unit may run, its outgoing Model value is replaced with the
            ' returned model number. Otherwise validation ends at once with the returned status,
            ' before the plugin checks.
            If CustomizationHandler.GetInstance().IsEnabled("GetSytanixSaltilloUnitStatus") Then
                Dim SytanixCheck As modEngineCustomizations.SytanixSaltilloUnitInformation = modEngineCustomizations.GetSytanixSaltilloUnitStatus(myScanItems("Serial").Value)
                If SytanixCheck.CanRuntest Then
                    For Each si As ScanItem In myScanItems
                        If si.Name.ToUpper = "MODEL" AndAlso si.Type.ToUpper = "OUTGOING" Then
                            'Rewite the model value
                            si.Type = "OUTGOING"
                            si.Name = "Model"
                            si.Value = SytanixCheck.ModelNumber
                        End If
                    Next
                Else
                    sResponse = SytanixCheck.ProcessStatus
                    Return False
                End If
            End If
        End If

        'Do the "SPECIAL CUSTOMIZATIONS"
        'Add a temp seçurity feature to the Tetra Check Write
        If CustomizationHandler.GetInstance().IsEnabled("TETRA WINDOW ENABLE") Then
            ' With this customization enabled, Serial must equal SerialCompare and Model must
            ' equal ModelCompare. A mismatch fails the scan, but the later steps still run.
            If myScanItems("Serial").Value <> myScanItems("SerialCompare").Value OrElse myScanItems("Model").Value <> myScanItems("ModelCompare").Value Then
                bValid = False
                sResponse = "Serial or Model do not Match"
            End If
        End If

        'OPID is part of the start cycle command string so the following tag group
        'member from cmdString can be picked up to populate OPID scan item.
        Try
            For Each si As ScanItem In myScanItems
                ' Only the first OUTGOING item whose Source is OPID is filled, from the OPID
                ' query-string value. If reading that value throws, a fixed marker is stored
                ' instead of failing validation.
                If si.Source.ToUpper = "OPID" And si.Type.ToUpper = "OUTGOING" Then
                    Try
                        si.Value = myRequest.QueryString("OPID")
                    Catch innerEx As Exception
                        si.Value = "UNKNOWN FROM ERROR"
                    End Try
                    Exit For
                End If
            Next

        Catch ex As Exception
            AllDataservLog.AddLogItem("An error occured parsing a sub item (OPID) from the start cycle command.", LogItem.DataservEvents.ScanItemValidationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            sResponse = "An error occured parsing a sub item (OPID) from the start cycle command.  Error was '" & ex.Message & " " & ex.StackTrace & "'"
            bValid = False
        End Try

        Dim ValidatedScanItems As ScanItemCollection = myScanItems
        ' Every plugin must return True from OnScanItemsValidated, and All stops at the first
        ' False. A plugin can only turn the result to False; when all agree, bValid is returned as
        ' it stands. An exception here returns False with the response "Model Not Found".
        If PluginManager.Plugins.Count > 0 Then
            Try
                If Not PluginManager.Plugins.All(Function(p As AbstractPlugin) CBool(HandlePluginErrors(p, Function() p.OnScanItemsValidated(ValidatedScanItems)))) Then
                    sResponse = "Scan Validation (Plugin) Failed. Check Log for more Details."
                    Return False
                End If
            Catch ex As Exception
                sResponse = "Model Not Found"
                '  Means a plugin was probably not enabled
                AllDataservLog.AddLogItem("Failed to run OnScanItemsValidated Plugin, returning 'False'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Return False
            End Try
        End If

        Return bValid

    End Function

    ''' <summary>
    ''' Builds an outgoing value by joining the parts named in si.BranchConditional. Parts are split
    ''' at top-level commas and trimmed. A part with %% inserts is rewritten first. A part
    ''' containing "::", including every rewritten insert since those carry LITERAL::, is resolved
    ''' through RegularExpression.Parse. Any other part must be a scan item name. "Model,
    ''' TAGGROUP::G::TAG::Line" joins the Model value directly with that tag's value, with nothing
    ''' between them.
    ''' </summary>
    Public Function ConcatenateScanItems(si As ScanItem, csi As ScanItemCollection) As String
        ' This function will take the string and parse out the "%%values%%" for substitution values which
        ' Should "Name" values of valid existing scan items.  I go through and replace all the substitute items
        ' From the scanItemCollection.

        Dim myString As String = ""

        Dim ParamNames() As String = SplitConcenatedScanItems(si.BranchConditional).ToArray

        For paramNo As Int32 = 0 To ParamNames.Length - 1
            Dim pname = Trim(ParamNames(paramNo))
            ' The main poiint of this is to handle the following situation.  An incoming scan item has some type of meta_insert in it
            ' That needs some type of substitution.  The values might or might not exist as SC but by definition we need to handle it.

            Dim thisSI As ScanItem = csi(pname)

            ' thisSI was looked up with the raw part, before rewriting; rewritten parts resolve
            ' through the "::" branch and never use it.
            If pname.Contains("%%") Then
                pname = ParseConcatenationMetaInserts(pname, csi)
            End If

            If pname.Contains("::") Then
                Dim thisTagvalue = RegularExpression.Parse(pname)
                ' A Tag result contributes its Value; any other result contributes its ToString.
                If TypeOf thisTagvalue Is Components.Tags.Tag Then
                    myString = myString & CType(thisTagvalue, Components.Tags.Tag).Value.ToString
                Else
                    myString = myString & thisTagvalue.ToString
                End If
            Else
                If thisSI Is Nothing Then
                    Throw New NullReferenceException("Scan Item '" & pname & "' does not exist.")
                Else
                    myString = myString & thisSI.Value
                End If
            End If

        Next

        Return myString

    End Function

    Private Function SplitConcenatedScanItems(toSplit As String) As List(Of String)
        Dim lst As New List(Of String)
        ' The pattern matches runs of characters that are either non-commas or a balanced
        ' parenthesised group. It relies on .NET balancing groups: (?<number>) pushes on "(",
        ' (?<-number>) pops on ")", and (?(number)(?!)) fails when a group is left open.
        ' "A,F(B,C),D" yields A, F(B,C) and D, and empty segments between adjacent commas produce
        ' no entry.
        Dim matchCollection As MatchCollection = System.Text.RegularExpressions.Regex.Matches(toSplit, "(?:(?:\((?>[^()]+|\((?<number>)|\)(?<-number>))*(?(number)(?!))\))|[^,])+")
        For Each m As Match In matchCollection
            lst.Add(m.Value)
        Next
        Return lst
    End Function
    ''' <summary>
    ''' Returns the value of the first query-string key equal to sKey ignoring case, or "" when no
    ''' key matches.
    ''' </summary>
    Private Function GetCaseInsensitiveQueryStringItem(sKey As String, myRequest As Request) As String
        Dim myResponse As String = ""
        For i As Int32 = 0 To myRequest.QueryString.Count - 1
            If myRequest.QueryString.Keys(i).ToString.ToUpper = sKey.ToUpper Then
                myResponse = myRequest.QueryString(myRequest.QueryString.Keys(i))
                Exit For
            End If
        Next

        Return myResponse
    End Function

    ''' <summary>
    ''' Finds the configured cycles whose StartCycleIdentity matches the value of the OUTGOING scan
    ''' item named Cycle. When that value is empty, it returns Nothing with a message. When no cycle
    ''' matches, it returns an empty list with a message, so callers must handle both cases.
    ''' </summary>
    Public Function StartCycle_GetCurrentCycle(myRequest As Request, ByRef sResponse As String, myScanItems As ScanItemCollection) As List(Of DataservCycle.Cycle)

        Dim myCurrentCycle As New List(Of DataservCycle.Cycle)
        ' Defaults to "1" when no OUTGOING Cycle item exists. The loop does not exit early, so
        ' with several such items the last one wins.
        Dim strCycleName As String = "1"
        For Each thisScanItem As ScanItem In myScanItems
            If thisScanItem.Name.ToUpper = "CYCLE" AndAlso thisScanItem.Type.ToUpper = "OUTGOING" Then
                strCycleName = thisScanItem.Value
            End If
        Next

        If strCycleName = "" Then
            myCurrentCycle = Nothing
            sResponse = "Required command line item 'Cycle' not supplied."
        Else
            For Each thisCycle As DataservCycle.Cycle In AllDataservCycles
                ' The identity text is resolved through RegularExpression.Parse. When it resolves
                ' to a Tag, the tag's current value is compared, so a cycle's identity can follow
                ' live tag data. The comparison ignores case, and every matching cycle is
                ' returned.
                Dim xCycle As Object = RegularExpression.Parse(thisCycle.StartCycleIdentity)

                ' Modification needed for the customization-driven STCY value.
                If xCycle.GetType() Is GetType(Tag) Then xCycle = DirectCast(xCycle, Components.Tags.Tag).Value
                'if the cycle identity is the same as the requested Cycle
                If xCycle.ToString.ToUpper = strCycleName.ToUpper Then
                    myCurrentCycle.Add(thisCycle)
                End If
            Next

            If myCurrentCycle.Count = 0 Then
                'bad news.
                sResponse = "No Cycle Exists with StartCycle Identity '" & strCycleName & "'"
            End If

        End If

        Return myCurrentCycle

    End Function

    ''' <summary>
    ''' Copies every column of the recipe row into RecipeTableValues under its column name, after
    ''' clearing earlier entries. Column names are unique within a DataTable, so Add does not
    ''' collide. One combined log entry lists each column with its value.
    ''' </summary>
    Private Sub ConvertRecipeRowToDictionary(dr As DataRow, R As DataservCycle.Recipe)
        '# we are previously putting extra information into this dictionary,
        'such as recipe_id and recipe name.  We will still need to take that into
        'account
        R.RecipeTableValues.Clear()

        'get all the recipe information out of that datatable and associated
        'row and put it into the --ahem-- associated dictionary
        AllDataservLog.AddLogItem("Putting Recipe Row into RecipeTableValues Dictionary.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Dim sb As New Text.StringBuilder
        For Each col As DataColumn In dr.Table.Columns
            sb.AppendLine("Adding data column '" & col.ColumnName & "' to RecipeTableValues with a value of '" & dr(col.ColumnName).ToString & "'")
            R.RecipeTableValues.Add(col.ColumnName, dr(col.ColumnName))
        Next
        AllDataservLog.AddLogItem(sb.ToString(), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Builds the recipe for a circuit from its configured Recipe expression and the scan. The
    ''' serial and model come from OUTGOING scan items, and several customization checks may stop
    ''' the lookup. The recipe row is read by model, or by a fixed FILLIN key when certain
    ''' customizations are enabled, and may be filled from external sources. Each recipe field is
    ''' resolved from the row or from an expression. Further customization checks and the plugins'
    ''' OnRecipeRead may still reject the recipe. Returns Nothing with sResponse set on failure;
    ''' myRequest may be replaced by plugin handling.
    ''' </summary>
    Public Function Startcycle_GetRecipe(myCircuit As DataservCycle.Circuit, myScanItems As ScanItemCollection, ByRef sResponse As String, ByRef myRequest As Request, Optional SuppressNotifyAllClients As Boolean = False) As DataservCycle.Recipe
        If myCircuit Is Nothing Then
            sResponse = "Cannot start Circuit, myCircuit is Nothing, likely a bad spawn mapping."
            Return Nothing
        End If

        ' RegularExpression.Parse resolves the circuit's Recipe expression to a Recipe object, and
        ' the table values and field values below are written into the object it returns.
        Dim R As DataservCycle.Recipe = RegularExpression.Parse(myCircuit.Recipe)

        If R Is Nothing Then
            sResponse = "Cannot start Cycle, Circuit '" + myCircuit.Name + "' is not assigned a valid recipe."
            Return Nothing
        End If

        'grab incoming serial and model from scan items.  Logic from old StartCycle () method
        Dim scanModel As String = ""        ' the model to be manipulated based on options
        ' OutgoingItems and the queries built on it are deferred, so each ItemSerial(0) or
        ' ItemModel(0) re-runs the query against the current scan items.
        Dim OutgoingItems = From Itm As ScanItem In myScanItems
                            Where Itm.Type.ToUpper = "OUTGOING"

        ' An empty SerialScanItem is set to SERIAL on the circuit itself, so the default is kept
        ' for later calls.
        If myCircuit.SerialScanItem = "" Then myCircuit.SerialScanItem = "SERIAL"

        Dim ItemSerial = From Itm In OutgoingItems
                         Where Itm.Name.ToUpper = myCircuit.SerialScanItem.ToUpper
        Dim ItemModel = From Itm In OutgoingItems
                        Where Itm.Name.ToUpper = "MODEL"

        ' Or evaluates both counts. A missing serial or model item ends the lookup before any
        ' customization runs.
        If ItemSerial.Count = 0 Or ItemModel.Count = 0 Then
            R = Nothing
            sResponse = "The ScanItem definition for Circuit '" & myCircuit.Name & "' does not contain the required outgoing items 'Serial' and 'Model'."
            Return Nothing
        End If

        ' Copies handed to the plugins when the recipe is read.
        Dim RecipeResponse As String = sResponse
        Dim RecipeRequest As Request = myRequest

        ' With this model-lookup customization, a leading S in either case is removed from the
        ' serial item's value before the model import, so S12345 becomes 12345. scanModel is read
        ' only after this block.
        If CustomizationHandler.GetInstance().IsEnabled("RalmeTec_Model_Lookup") Then
            Try
                If ItemSerial(0).Value.ToUpper().StartsWith("S") Then
                    ItemSerial(0).Value = ItemSerial(0).Value.Substring(1)
                End If
                modEngineCustomizations.ImportRalmeTecModel(ItemSerial(0).Value, myScanItems)
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to retrieve model number", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace)
            End Try
        End If
        scanModel = ItemModel(0).Value

        'check for the byPassOptionCodes flag
        Dim checkOptionCodeResultPass As Integer

        ' A request with ByPassOptionCodes=1 skips the option-code customization and takes the
        ' model from ByPassModel. Otherwise the customization decides, returning 1 for a pass.
        If myRequest IsNot Nothing AndAlso myRequest.QueryString("ByPassOptionCodes") = 1 Then
            checkOptionCodeResultPass = 1
            scanModel = myRequest.QueryString("ByPassModel")
        Else
            checkOptionCodeResultPass = modEngineCustomizations.CheckJDAATModelFromVINCustomization(ItemSerial(0).Value, scanModel, sResponse)
        End If

        If Not checkOptionCodeResultPass = 1 Then
            AllDataservLog.AddLogItem("Failure processing get model customization @ modStartCycle.vb LN 754 with Response: '" & sResponse & "'.", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            If SuppressNotifyAllClients = False Then NotifyAllClients(sResponse)
            Return Nothing
        End If

        ' Each of these customization checks returns 1 to pass; any other value ends the lookup
        ' with Nothing.
        Dim checkFTPModelResultPass = modEngineCustomizations.CheckMelremexFTPModelFromScannedModel(ItemSerial(0).Value, scanModel, sResponse)
        If Not checkFTPModelResultPass = 1 Then
            ' This check will give some strange output...
            ' We inject the message into the LogWindow, but we can notify anyone in NotifyAllClients.
            NotifyAllClients("Melremex Customization 'FTPModelFromScannedModel' failed on Serial: '" & ItemSerial(0).Value & "' Model: '" & scanModel & "'. Response: " & sResponse)
            Return Nothing
        End If

        'replace scan serial with encoded serial
        Dim encodedSerial As String = ""
        Dim encodedModel As String = ""
        ' Besides passing or failing, this check fills encodedSerial and encodedModel.
        ' encodedModel later replaces the Model scan value once the recipe row has been read.
        Dim checkOracleModelResultPass = modEngineCustomizations.CheckMelremexOracleModelFramScannedModel(ItemSerial(0).Value, scanModel, sResponse, encodedSerial, encodedModel)
        If Not checkOracleModelResultPass = 1 Then
            ' This check will give some strange output...

            If SuppressNotifyAllClients = False Then NotifyAllClients("Melremex Customization 'Melremex - Oracle Model Lookup' failed on Serial: '" & ItemSerial(0).Value & "' Model: '" & scanModel & "'. Response: " & sResponse)
            Return Nothing
        End If

        'Give this back to the original source and update the model with encodedModel
        Dim DTr As DataRow
        ' The first enabled customization in this chain chooses the row. The first four read the
        ' fixed FILLIN row rather than a model-specific one, and the first of them also writes
        ' PresetFillSize1, PresetFillSize2 and PresetFillType, fetched for the serial and model,
        ' into that row. When none is enabled, the row is looked up by scanModel.
        If CustomizationHandler.GetInstance().IsEnabled("BRIRARIA DB INTERFACE") Then
            DTr = GetRecipeRow(R.SourceTable, R.LookupField, "FILLIN", sResponse)

            Dim PresetFillSize1 As Single = 0
            Dim PresetFillSize2 As Single = 0
            Dim PresetFillType As Integer = 0

            Dim chargeResponse As String = modEngineCustomizations.GetChargeInfo(ItemSerial(0).Value, ItemModel(0).Value, PresetFillSize1, PresetFillSize2, PresetFillType, AllDataservEnvironmentItems("BRIRARIAConnectionString").Value.ToString())

            DTr("PresetFillSize1") = PresetFillSize1
            DTr("PresetFillSize2") = PresetFillSize2
            DTr("PresetFillType") = PresetFillType

        ElseIf CustomizationHandler.GetInstance().IsEnabled("RalmeTec_Model_Lookup") Then
            DTr = GetRecipeRow(R.SourceTable, R.LookupField, "FILLIN", sResponse)
        ElseIf CustomizationHandler.GetInstance().IsEnabled("Drarivia_AMS") Then
            DTr = GetRecipeRow(R.SourceTable, R.LookupField, "FILLIN", sResponse)
        ElseIf CustomizationHandler.GetInstance().IsEnabled("USE FILLIN MODEL") Then
            DTr = GetRecipeRow(R.SourceTable, R.LookupField, "FILLIN", sResponse)
        Else
            DTr = GetRecipeRow(R.SourceTable, R.LookupField, scanModel, sResponse)
            If myRequest IsNot Nothing Then
                ' Fallbacks apply when the request carries them. In pilot mode, a missing row is
                ' replaced by an empty row holding only the model. ByPassModel replaces the row
                ' even when one was found. DefaultModel is tried only when no row was found.
                ' sResponse is cleared before each retry so an earlier not-found message does not
                ' stick.
                If myRequest.QueryString.ContainsKey("IsPilotMode") AndAlso myRequest.QueryString("IsPilotMode") = "1" AndAlso DTr Is Nothing Then
                    DTr = GetRecipeRow_CreateEmpty(R.SourceTable, R.LookupField, scanModel, sResponse)
                ElseIf myRequest.QueryString.ContainsKey("ByPassModel") Then
                    'This should possibly be configured to be a select statement on the MODEL SOURCE.  If the source was a PLC, this 
                    'would automatically select the model from the PLC instead of the DB.
                    Dim DefaultModel As String = myRequest.QueryString("ByPassModel")
                    sResponse = ""
                    DTr = GetRecipeRow(R.SourceTable, R.LookupField, DefaultModel, sResponse)

                ElseIf myRequest.QueryString.ContainsKey("DefaultModel") AndAlso DTr Is Nothing Then
                    'This should possibly be configured to be a select statement on the MODEL SOURCE.  If the source was a PLC, this 
                    'would automatically select the model from the PLC instead of the DB.
                    Dim DefaultModel As String = myRequest.QueryString("DefaultModel")
                    sResponse = ""
                    DTr = GetRecipeRow(R.SourceTable, R.LookupField, DefaultModel, sResponse)

                End If
            End If
        End If

        ' Added here to replace the model with Oracle version after recipes have been loaded.  This allows the recipes to be keyed off of the
        ' Encoded scan instead of the Oracle version.  We won't replace the "ScanModel" variable used in the subsequent KC, etc calls.
        If CustomizationHandler.GetInstance().IsEnabled("Melremex - Oracle Model Lookup") AndAlso AllDataservTaglist.Tag("TAGGROUP::Stream::TAG::Program:MainProgram.StreamMelremexScanMode").Value = 1 Then
            AllDataservLog.AddLogItem("Putting value '" & encodedModel & "' into 'Model' ScanItem", LogItem.DataservEvents.Checkpoint)
            ' The Model scan value is replaced only after the recipe row has been read, so the row
            ' was keyed on the scanned model while later readers of the scan items see the encoded
            ' one. scanModel keeps the scanned value for the checks below.
            myScanItems("Model").Value = encodedModel
            AllDataservLog.AddLogItem("ResultingSerial was '" & encodedSerial & "'", LogItem.DataservEvents.Checkpoint)
        End If

        ' This customization asks an external service whether the serial may be tested and for
        ' recipe values. Its CustomData must hold exactly five |-separated parts: server,
        ' application name, product name, key and version. The service calls block through
        ' .Result, and any exception ends the lookup with Nothing.
        If CustomizationHandler.GetInstance().IsEnabled("Drarivia_AMS") Then
            Dim RevisionScanItem = From Itm In OutgoingItems
                                   Where Itm.Name.ToUpper = "MODELREVISION"

            If AllDataservEnvironmentItems("AmsTimeout") IsNot Nothing Then
                DataservCustomizations.Drarivia.Texas.AmsTools.DefaultTimeout = CType(AllDataservEnvironmentItems("AmsTimeout").Value, Integer)
            End If

            Try
                Dim CustomizationItem = CustomizationHandler.GetInstance().GetCustomization("Drarivia_AMS")

                Dim Err As String = ""
                ' When RequireLicense returns False, the whole block is passed over and the FILLIN
                ' row chosen earlier is used unchanged.
                If modEngineCustomizations.RequireLicense(CustomizationItem, Err) Then
                    Dim CustomizationData = CustomizationItem.CustomData.Split({"|"c}, StringSplitOptions.None)
                    If CustomizationData.Length <> 5 Then
                        Err = "Customization Data for 'Drarivia_AMS' is Malformed."
                        Log.GetInstance().AddLogItem(Err, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        Return Nothing
                    End If

                    Dim Server As String = CustomizationData(0)
                    Dim ApplicationName As String = CustomizationData(1)
                    Dim ProductName As String = CustomizationData(2)
                    Dim Key As String = CustomizationData(3)
                    Dim Version As String = CustomizationData(4)

                    Dim OKtoTest As Integer = DataservCustomizations.Drarivia.Texas.AmsTools.IsOKToTest(Server, ApplicationName, ItemSerial(0).Value, Key, ProductName).Result
                    Dim FailReason As New Dictionary(Of Integer, String)
                    FailReason.Add(0, "API Execution Failed")
                    FailReason.Add(1, "OK TO TEST")
                    FailReason.Add(2, "Missing required Step in AMS")
                    FailReason.Add(3, "SERIALNO not recognized")
                    FailReason.Add(11, "Too many prior failures")
                    FailReason.Add(12, "Minimum elapsed time not met")
                    FailReason.Add(13, "Maximum elapsed time exceeded")
                    FailReason.Add(14, "Operator lacks certifications")
                    FailReason.Add(15, "Invalid or Missing TestID")

                    ' A code with no entry in FailReason is shown as UNKNOWN RETURN CODE with its
                    ' number. The message is written to its DATASERVTAGS tag, which is created if
                    ' missing, before the pass test.
                    Dim ResultMessage = If(FailReason.ContainsKey(OKtoTest), FailReason(OKtoTest), $"UNKNOWN RETURN CODE {OKtoTest}")
                    If AllDataservTaglist.TagGroups("DATASERVTAGS").Tags("AMS_Message") Is Nothing Then AllDataservTaglist.TagGroups("DATASERVTAGS").Tags.Add(New Tag("AMS_Message", "DATASERVTAGS", "", Tag.Tag_Type.STR, 0, Nothing))
                    Dim AMS_Message As Tag = AllDataservTaglist.TagGroups("DATASERVTAGS").Tags("AMS_Message")
                    AMS_Message.Value = ResultMessage
                    WriteSpecificTag(AMS_Message)

                    ' Any code other than 1 ends the lookup. Code 2, or an absent detailed answer,
                    ' is reported as the server being unreachable; any other code is reported with
                    ' its number and message.
                    If OKtoTest <> 1 Then
                        Dim Detailed = DataservCustomizations.Drarivia.Texas.AmsTools.IsOKToTestDetailed(Server, ApplicationName, ItemSerial(0).Value, Key, ProductName).Result
                        If OKtoTest = 2 Or Detailed Is Nothing Then
                            Log.GetInstance.AddLogItem("AMS Server unreachable", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                            sResponse = "AMS Server is unreachable"
                            R = Nothing
                            Return Nothing
                        Else
                            Log.GetInstance.AddLogItem($"AMS Server responded {OKtoTest}, {ResultMessage}", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                            sResponse = $"AMS Server responded {OKtoTest}, {ResultMessage}"
                            R = Nothing
                            Return Nothing
                        End If
                    Else
                        Log.GetInstance.AddLogItem("AMS Server has marked configuration OK to test.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End If

                    ' A missing MODELREVISION item makes RevisionScanItem(0) Nothing, and the
                    ' resulting exception ends the lookup through the Catch below.
                    Dim RecipeData As Dictionary(Of String, String) = DataservCustomizations.Drarivia.Texas.AmsTools.GetRecipeData(Server, ApplicationName, ItemSerial(0).Value, ItemModel(0).Value, RevisionScanItem(0).Value, Key, Version, ProductName).Result
                    If RecipeData Is Nothing Then
                        Dim failresult = DataservCustomizations.Drarivia.Texas.AmsTools.GetRecipeFailure(Server, ApplicationName, ItemSerial(0).Value, ItemModel(0).Value, RevisionScanItem(0).Value, Key, Version, ProductName).Result
                        Log.GetInstance.AddLogItem($"AMS Server has responded with {failresult(0)}, {failresult(1)}", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        sResponse = $"AMS Server has responded with {failresult(0)}, {failresult(1)}"
                        R = Nothing
                        Return Nothing
                    End If

                    ' Only keys that match a column of the FILLIN row are copied. The log shows
                    ' how many were set, so 12/15 means three keys had no column.
                    DTr = GetRecipeRow(R.SourceTable, R.LookupField, "FILLIN", sResponse)

                    Dim ItemsSet As Integer = 0
                    For Each kvp As KeyValuePair(Of String, String) In RecipeData
                        If DTr.Table.Columns.Contains(kvp.Key) Then
                            DTr(kvp.Key) = kvp.Value
                            ItemsSet += 1
                        End If
                    Next
                    Log.GetInstance.AddLogItem($"AMS Server has responded with Recipe. {ItemsSet}/{RecipeData.Count} items from JSON have been set.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                End If
            Catch ex As Exception
                Log.GetInstance.AddLogItem("Failure in AMS Recipe Retrieval", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                R = Nothing
                Return Nothing
            End Try
        End If

        ' With the sniffer recipe customization, leak-test state is reset and a result XML dataset
        ' is started with unit and station rows. The leak detector's live reading must be
        ' available. A guide is then chosen, and its program, gas and leak limits are written into
        ' the recipe row.
        If CustomizationHandler.GetInstance.IsEnabled("BrinenexRecipeTest") Then
            ' We need to retrieve several properties on this Cycle and populate the tags for what is read from the iGuide.
            Try
                ' Resetting the failure tags is best-effort: an error here is ignored and the
                ' start continues.
                AllDataservTaglist.Tag(modEngineCustomizations.BrineNexInficonFailurePoint).Value = (0).ToString()
                AllDataservTaglist.Tag(modEngineCustomizations.BrineNexInficonFailureRate).Value = (0).ToString()
            Catch ex As Exception
            End Try
            modEngineCustomizations.BrineNexInficon_TestPerformed = False
            BrinenexSnifferXml.Clear()

            Dim SnifferConfig As SnifferSettings
            Dim Models As List(Of Model)

            Try
                'This is where the JSON is read from the file system and into the sniffer settings.
                SnifferConfig = SnifferSettings.GetSettings(CStr(AllDataservEnvironmentItems("Settings File").Value))
                'The models are read from the XML file.
                Models = Sniffer.GetModels(CStr(AllDataservEnvironmentItems("XmlFile").Value))
            Catch ex As Exception
                AllDataservLog.AddLogItem("Check configuration for data and settings file. Unable to read.", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                sResponse = "Check configuration for data and settings file. Unable to read."
                Return Nothing
            End Try

            Dim SerialValue As String = (From Itm As ScanItem In myScanItems
                                         Where Itm.Name.ToUpper = "SERIAL")(0).Value
            Dim OperatorID As String = (From Itm As ScanItem In myScanItems
                                        Where Itm.Name.ToUpper = "OPERATOR")(0).Value

            ' The schema is loaded before any row is added, so the UUT_INFO and TEST_STATION
            ' tables exist with their columns. The station row starts with Status FAIL.
            BrinenexSnifferXml.ReadXmlSchema(New IO.StringReader(modEngineCustomizations.SnifferSchema))
            Dim DrUUTINFO As DataRow = BrinenexSnifferXml.Tables("UUT_INFO").NewRow()
            DrUUTINFO("type") = (From Itm As ScanItem In myScanItems
                                 Where Itm.Name.ToUpper = "MODEL")(0).Value
            DrUUTINFO("TA") = SerialValue
            BrinenexSnifferXml.Tables("UUT_INFO").Rows.Add(DrUUTINFO)
            Dim DrTestStation As DataRow = BrinenexSnifferXml.Tables("TEST_STATION").NewRow()
            DrTestStation("code") = SnifferConfig.StationCode
            DrTestStation("Operator") = OperatorID.ToString
            DrTestStation("Status") = "FAIL"
            BrinenexSnifferXml.Tables("TEST_STATION").Rows.Add(DrTestStation)

            'Empty status and failure point from tags
            Dim oServerMachine As DataservPLC.Device.AbstractGbipDevice = GbipDeviceCollection(0)

            ' The live reading of the first device in GbipDeviceCollection shows whether the
            ' detector is connected; DISABLED or [NULL] ends the lookup.
            Dim InficonPresent As Object = AllDataservTaglist.Tag("Inficon_" & oServerMachine.Name, "InficonLiveReading").Value
            If InficonPresent = "DISABLED" OrElse InficonPresent = "[NULL]" Then
                AllDataservLog.AddLogItem("Failed to start cycle -- no communications with inficon.", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                sResponse = "Failed to start cycle -- no communications with inficon."
                Return Nothing
            End If


            AllDataservTaglist.TagGroups("DATASERVTAGS").Tags("LEAKSTATUS").Value = "PASS"

            ' DSEDisableZero is set to 1 when the settings disable zeroing and to 2 otherwise.
            AllDataservTaglist.TagGroups("DATASERVTAGS").Tags("DSEDisableZero").Value = If(SnifferConfig.DisableZero, 1, 2)

            ' The probe button is written OFF to the device from a Clone of its tag. The zero tag
            ' is written the same way when zeroing is disabled.
            Dim InficonProbeButton = Clone(AllDataservTaglist.Tag("Inficon_" & oServerMachine.Name, "InficonProbeButton"))
            InficonProbeButton.Value = "OFF"
            oServerMachine.WriteTag(InficonProbeButton)
            If SnifferConfig.DisableZero Then
                Dim InficonSnifferZero = Clone(AllDataservTaglist.Tag("Inficon_" & oServerMachine.Name, "InficonSnifferZero"))
                InficonSnifferZero.Value = "OFF"
                oServerMachine.WriteTag(InficonSnifferZero)
            End If

            ' MO and SKU are optional OUTGOING items. The null-conditional operators yield Nothing
            ' when the item is absent, which lets the selection below fall through to the next
            ' rule.
            Dim CurrentMOtoGuide As String = (From Itm In OutgoingItems
                                              Where Itm.Name.ToUpper = "MO")?(0)?.Value

            Dim CurrentSKUtoGuide As String = (From Itm In OutgoingItems
                                               Where Itm.Name.ToUpper = "SKU")?(0)?.Value

            Dim Guides = New List(Of IGuide)
            For Each m As Model In Sniffer.GetModels(CStr(AllDataservEnvironmentItems("XmlFile").Value))
                Guides.Add(m.Guide)
            Next

            Dim CurrentIGuide As IGuide

            ' The iGuide is resolved from the MO mapping first, then the SKU mapping, then the model number.
            If CurrentMOtoGuide IsNot Nothing AndAlso SnifferConfig.MoMappings.ContainsKey(CurrentMOtoGuide) Then
                ' Guides are chosen in this order. First, an MO with an entry in MoMappings picks
                ' the guide by its mapped name. Otherwise an SKU with an entry in SkuMappings does
                ' the same. Otherwise the first model whose Types contain scanModel supplies its
                ' guide. An MO or SKU that maps to an unknown guide is only logged and does not
                ' fall through to the next rule.
                Dim SearchMo = From guide As IGuide In Guides
                               Where guide.Name = SnifferConfig.MoMappings(CurrentMOtoGuide)
                If SearchMo Is Nothing OrElse SearchMo.Count = 0 Then
                    AllDataservLog.AddLogItem($"The MO {CurrentMOtoGuide} does not have a valid iguide match in the xml file", LogItem.DataservEvents.Checkpoint)
                Else
                    CurrentIGuide = SearchMo(0)
                End If

            ElseIf CurrentSKUtoGuide IsNot Nothing AndAlso SnifferConfig.SkuMappings.ContainsKey(CurrentSKUtoGuide) Then
                Dim SearchSku = From guide As IGuide In Guides
                                Where guide.Name = SnifferConfig.SkuMappings(CurrentSKUtoGuide)
                If SearchSku Is Nothing OrElse SearchSku.Count = 0 Then
                    AllDataservLog.AddLogItem($"The SKU {CurrentSKUtoGuide} does not have a valid iguide match in the xml file", LogItem.DataservEvents.Checkpoint)
                Else
                    CurrentIGuide = SearchSku(0)
                End If
            Else
                Dim SearchType = From itm As Model In Models
                                 Where Array.IndexOf(itm.Types, scanModel) >= 0
                If SearchType Is Nothing OrElse
                    SearchType.Count = 0 Then
                    AllDataservLog.AddLogItem($"The Model Number {scanModel} does not have a valid iguide match in the xml file", LogItem.DataservEvents.Checkpoint)

                Else
                    Dim FoundModel As Model = SearchType(0)
                    CurrentIGuide = FoundModel.Guide
                End If
            End If

            ' CurrentIGuide is still Nothing when no rule found a guide, and the lookup ends.
            If CurrentIGuide Is Nothing Then
                sResponse = "No valid iguide match found in the xml file."
                Return Nothing
            End If

            DTr("IProgramNumber") = CurrentIGuide.ProgramNumber
            DTr("IName") = CurrentIGuide.Name
            DTr("INumberOfJoints") = CurrentIGuide.NumberOfJoints
            DTr("IMeasureTime") = CurrentIGuide.MeasureTime.ToString("0.0")
            DTr("IWaitTime") = CurrentIGuide.WaitTime.ToString("0.0")
            DTr("IGasA") = CurrentIGuide.GasA
            DTr("IGasANumber") = CurrentIGuide.GasNumber
            DTr("GlobalRateLow") = CurrentIGuide.GlobalLow
            DTr("GlobalRateHigh") = CurrentIGuide.GlobalHigh

            ' The two loops fill the LeakRate columns. With NumberOfJoints 3, the first loop
            ' writes LeakRate1 to LeakRate4 from limit indexes 0 to 3. The second writes 999 into
            ' LeakRate4 to LeakRate99, overwriting LeakRate4. Joints 1 to 3 therefore keep their
            ' limits, and slots 4 to 99 hold 999.
            For Idx As Integer = 0 To CurrentIGuide.NumberOfJoints
                DTr($"LeakRate{(Idx + 1)}Low") = CurrentIGuide.LowLimits(Idx)
                DTr($"LeakRate{(Idx + 1)}High") = CurrentIGuide.HighLimits(Idx)
            Next

            For Idx As Integer = CurrentIGuide.NumberOfJoints To 98
                DTr($"LeakRate{(Idx + 1)}Low") = 999
                DTr($"LeakRate{(Idx + 1)}High") = 999
            Next
        End If

        If CustomizationHandler.GetInstance().IsEnabled("GalradexHypot") Then

        End If

        ' A missing row gives Nothing. Otherwise the row is copied into RecipeTableValues before
        ' the fields are resolved, because skip conditionals and later checks read those values.
        If DTr Is Nothing Then
            R = Nothing
        Else
            ConvertRecipeRowToDictionary(DTr, R)
            Dim logIt As New Text.StringBuilder
            For i As Int32 = 0 To R.RecipeFields.Count - 1
                Try
                    Dim src As String = R.RecipeFields(i).Source
                    ' A field whose Source is a column takes that column's value. Any other Source
                    ' is an expression: %% inserts are replaced first, then
                    ' RegularExpression.Parse resolves it. Environment items and tags give their
                    ' Value, while strings, decimals and integers are used as they are. Any other
                    ' type fails the recipe.
                    If Not DTr.Table.Columns.Contains(R.RecipeFields(i).Source) Then
                        ' Going to assume that the recipe is of a type that needs a
                        ' different value set by DB
                        If (R.RecipeFields(i).Source.Contains("%%")) Then src = ParseRecipeMetaInserts(R.RecipeFields(i).Source, DTr, myScanItems)
                        Dim _RecipeValue = RegularExpression.Parse(src)

                        Select Case _RecipeValue.GetType
                            Case GetType(DataservEnvironmentItem)
                                R.RecipeFields(i).Value = CType(_RecipeValue, DataservEnvironmentItem).Value
                            Case GetType(AlveZa.Components.Tags.Tag)
                                R.RecipeFields(i).Value = CType(_RecipeValue, AlveZa.Components.Tags.Tag).Value
                            Case GetType(String)
                                R.RecipeFields(i).Value = _RecipeValue
                            Case GetType(Decimal)
                                R.RecipeFields(i).Value = _RecipeValue
                            Case GetType(Integer)
                                R.RecipeFields(i).Value = _RecipeValue
                            Case Else
                                AllDataservLog.AddLogItem("Recipe Field '" & R.RecipeFields(i).Destination & "' resolves to unsupported type '" & _RecipeValue.GetType().ToString() & "'", LogItem.DataservEvents.RecipeConfigurationInvalid)
                                Throw New NotImplementedException("Recipe Field '" & R.RecipeFields(i).Destination & "' resolves to unsupported type '" & _RecipeValue.GetType().ToString() & "'")
                        End Select
                    Else
                        R.RecipeFields(i).Value = DTr(R.RecipeFields(i).Source)
                    End If
                    logIt.AppendLine("Recipe Field '" & R.RecipeFields(i).Destination & "' set to '" & R.RecipeFields(i).Value & "' from source '" & R.RecipeFields(i).Source & "'")
                Catch ex As Exception
                    ' The first field that fails makes the whole recipe Nothing. The remaining
                    ' fields are not resolved, and the field log is not written.
                    AllDataservLog.AddLogItem("Failure populating recipe field '" & R.RecipeFields(i).Source, LogItem.DataservEvents.RecipeConfigurationInvalid, ex.Message, ex.StackTrace, LogLevel.Info)
                    sResponse = "Failure populating recipe field '" & R.RecipeFields(i).Source & "'.  Error was: " & ex.Message & ex.StackTrace
                    R = Nothing
                    Exit For
                End Try
            Next
            If R IsNot Nothing Then AllDataservLog.AddLogItem(logIt.ToString(), LogItem.DataservEvents.RecipeFieldValueAssigned, LogLevel.Info)
        End If

        'at this point we need to try to figure out if there are option codes in the model that modify the model number

        Dim checkOptionCodeResult As Integer = modEngineCustomizations.CheckOptionCodes(ItemSerial(0).Value, scanModel, R, myCircuit, sResponse, myRequest)
        ' Each of the four customization checks that follow receives R and passes with 1, or with
        ' DONE for the last one. All four run even after an earlier one has set R to Nothing. Any
        ' failure sets R to Nothing and notifies clients unless SuppressNotifyAllClients is set.
        If Not checkOptionCodeResult = 1 Then
            AllDataservLog.AddLogItem($"Option Code Processing Failed for '{ItemSerial(0).Value}'. Response: {sResponse}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            If SuppressNotifyAllClients = False Then NotifyAllClients("Option Code Processing Failed for '" & ItemSerial(0).Value & "'. Response: " & sResponse)
            R = Nothing
        End If

        Dim checkEcsAasResult = modEngineCustomizations.CheckEllazo_ECS_AAS(ItemSerial(0).Value, scanModel, R, myCircuit, sResponse, myRequest)
        If Not checkEcsAasResult = 1 Then
            AllDataservLog.AddLogItem($"Ellazo Truck ECS_AAS Processing Failed for '{ItemSerial(0).Value}'. Response: {sResponse}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            If SuppressNotifyAllClients = False Then NotifyAllClients("PLC Read Start Interface Processing Failed for '" & ItemSerial(0).Value & "'. Response: " & sResponse)
            R = Nothing
        End If

        'Check ContinueCycle for the Melremex - Model Lookups
        Dim EngineCheckContinueCycle = modEngineCustomizations.CheckMelremexContinueCycle(ItemSerial(0).Value, scanModel, R, myCircuit, sResponse, myRequest)
        If Not EngineCheckContinueCycle = 1 Then
            AllDataservLog.AddLogItem($"Melremex Continue Cycle Processing Failed for '{ItemSerial(0).Value}'. Response: {sResponse}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            If Not SuppressNotifyAllClients Then NotifyAllClients("Melremex Customization 'ContinueCycle' failed on Serial: '" & ItemSerial(0).Value & "' Model: '" & scanModel & "'. Response: " & sResponse)
            R = Nothing
        End If

        'Run MISATIX Interface logic here.
        Dim MISATIXRecipeResult = modEngineCustomizations_MISATIX.GetMISATIXRecipe(ItemSerial(0).Value, scanModel, R, sResponse)
        If Not MISATIXRecipeResult = Intellisense.DONE Then
            AllDataservLog.AddLogItem($"MISATIX MES Interface Processing Failed for '{ItemSerial(0).Value}'. Response: {sResponse}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            If SuppressNotifyAllClients = False Then NotifyAllClients("MISATIX MES Interface Processing Failed for '" & ItemSerial(0).Value & "'. Response: " & sResponse)
            R = Nothing
        End If

        ' The first plugin with ShowRecipeLoading shows a loading image saved from the application
        ' resources into the application folder. LastRecipeShow limits the showing to once every
        ' ten seconds across calls. The image is closed after the plugin checks below.
        Dim LoadingPlugin As AbstractPlugin = PluginManager.Plugins.FirstOrDefault(Function(p As AbstractPlugin) p.ShowRecipeLoading)

        Try
            If LoadingPlugin IsNot Nothing AndAlso (DateTime.Now - LastRecipeShow).TotalSeconds > 10 Then

                Dim ImageFile As System.Drawing.Bitmap = My.Resources.recipe_loading
                Dim CurrentPath As String = AppDomain.CurrentDomain.BaseDirectory
                Dim LoadImageToShow As String = IO.Path.Combine(CurrentPath, "recipe_loading.gif")

                ImageFile.Save(LoadImageToShow, ImageFormat.Gif)
                LoadingPlugin.ShowImageToUser("", LoadImageToShow, False)
                LastRecipeShow = DateTime.Now
            End If

        Catch ex As Exception
            LoadingPlugin.CloseImages()

        End Try

        ' Handle Plugin Based Recipe Modification.
        If Not PluginManager.Plugins.All(Function(p As AbstractPlugin) CBool(HandlePluginErrors(p, Function() p.OnRecipeRead(R, myCircuit, myScanItems, RecipeResponse, RecipeRequest)))) Then
            ' Reached when a plugin's OnRecipeRead returned False; All stops at that plugin. The
            ' caller's request becomes RecipeRequest, and sResponse takes the plugin's message or
            ' a default text.
            myRequest = RecipeRequest
            ' Get Recipe Errors
            If String.IsNullOrEmpty(RecipeResponse) Then sResponse = "Plugin exited reading the recipe" Else sResponse = RecipeResponse
            R = Nothing
        End If

        If LoadingPlugin IsNot Nothing Then LoadingPlugin.CloseImages()

        Return R
    End Function

    ''' <summary>
    ''' Resolves %% inserts in a recipe field source against the recipe row and the scan items.
    ''' THIS.column and THIS.RECIPEROW::column give the row value, and THIS.SCANITEM::name gives the
    ''' scan value, each prefixed with LITERAL::. RAWSCANITEM.name inserts the scan value without
    ''' the prefix, so the parser reads it as expression text. A RAWSCANITEM name with no matching
    ''' item inserts nothing.
    ''' </summary>
    Private Function ParseRecipeMetaInserts(sBaseText As String, dr As DataRow, myScanItems As ScanItemCollection) As String
        Dim baseText = sBaseText
        Dim newstring = New Text.StringBuilder("")
        Dim lastcheck As Integer = 1

        Do Until baseText.Length = 0
            Dim lookstart = baseText.IndexOf("%%")
            If lookstart = -1 Then
                newstring.Append(baseText)
                baseText = ""
            Else
                Dim Text = Mid(baseText, lastcheck, (lookstart - lastcheck + 1))
                newstring.Append(Text)
                baseText = Mid(baseText, lookstart + 3, (baseText.Length - lookstart - 2))
                Dim lookend = baseText.IndexOf("%%")
                Dim TextInsert As String = Mid(baseText, 1, lookend)
                baseText = Mid(baseText, lookend + 3, (baseText.Length - lookend - 2))

                Dim strx = Split(TextInsert, ".")
                'we need to figure out what type of information is being inserted into the skip statment.
                Dim parsedMetaInsert As String = ""

                'If the first part of text is "THIS", then we are pulling an item from the process
                'within this scan
                If strx(0).ToUpper = "THIS" Then
                    If strx(1).Contains("::") Then
                        Dim OpenSource() As String = Split(strx(1), "::")

                        'parse out the specific value from the recipe
                        Select Case OpenSource(0).ToUpper
                            Case "RECIPEROW"
                                parsedMetaInsert = "LITERAL::" & dr(OpenSource(1)).ToString()
                            Case "SCANITEM"
                                parsedMetaInsert = "LITERAL::" & myScanItems(OpenSource(1)).Value
                                AllDataservLog.AddLogItem("Scan Item " & OpenSource(1) & " is '" & parsedMetaInsert & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            Case Else
                                'not implemented error
                                Throw New NotImplementedException("Insert type '" & OpenSource(0) & "' not supported.")
                        End Select
                    Else
                        parsedMetaInsert = "LITERAL::" & dr(strx(1)).ToString()
                    End If

                ElseIf strx(0).ToUpper = "RAWSCANITEM" Then
                    Dim sItem As ScanItem
                    For Each siItem As ScanItem In myScanItems
                        If siItem.Name.ToUpper = strx(1).ToUpper Then
                            sItem = siItem
                            parsedMetaInsert = sItem.Value
                            Exit For
                        End If
                    Next
                Else
                    'not implemented error
                    Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End If

                newstring.Append(parsedMetaInsert)

            End If
        Loop

        Return newstring.ToString

    End Function

    ''' <summary>
    ''' Reads one row from a configured table where sLookupField equals sValue. When sTableSource
    ''' contains "::" it is resolved as an expression; any other name is looked up in
    ''' AllDataservTables. A missing row is retried with the base model from GetCrossRefModel. With
    ''' no row either way, Nothing is returned and sResponse names the model. Read errors are
    ''' logged, set sResponse and return Nothing.
    ''' </summary>
    Private Function GetRecipeRow(sTableSource As String, sLookupField As String, sValue As String, ByRef sResponse As String) As DataRow
        Dim dr As DataRow = Nothing
        Dim T As DataservData.Table = If(sTableSource.Contains("::"), RegularExpression.Parse(sTableSource), AllDataservTables(sTableSource))

        If T Is Nothing Then
            sResponse = "Unable to find the table '" & sTableSource & "' in the list of dataserv tables."
            Return Nothing
        End If

        Dim cns As New DataservData.CriterionCollection
        cns.Add(New DataservData.Criterion(T.Fields(sLookupField), DataservData.Criterion.CompareType.Equal, sValue))
        Try
            dr = T.Database.GetSingleRow(T, cns, T.CommandType)
            If dr Is Nothing Then
                'We could have a CrossRefModel exist.
                AllDataservLog.AddLogItem($"Scanned Model '{sValue}' was not found, checking ModelCrossRef.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Dim ReferenceModel As Tuple(Of Boolean, String) = GetCrossRefModel(sValue)
                ' Scanning R2 when the cross-reference file lists R2 under base model B1 retries
                ' the lookup with B1 and returns B1's row.
                If ReferenceModel.Item1 = True Then
                    'We have a RefModel that exists, let's try again.
                    AllDataservLog.AddLogItem($"Scanned Model '{sValue}' is Reference Model of '{ReferenceModel.Item2}'.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    cns.Clear()
                    cns.Add(New DataservData.Criterion(T.Fields(sLookupField), DataservData.Criterion.CompareType.Equal, ReferenceModel.Item2))
                    dr = T.Database.GetSingleRow(T, cns, T.CommandType)
                End If
                If dr Is Nothing Then
                    sResponse = "No entry found for model '" & sValue & "'"
                    'A message is also displayed at the end of the cycle.
                    AllDataservLog.AddLogItem("No entry found for model '" & sValue & "'", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)

                End If
            End If
        Catch ex As Exception
            sResponse = $"Failure Retrieving Recipe from table '{T.Name}', see log for details."
            AllDataservLog.AddLogItem($"Failure Retrieving Recipe from table '{T.Name}' : '" & ex.Message & " " & ex.StackTrace & "'", LogItem.DataservEvents.DatabaseReadFailed, LogLevel.Info)
        End Try

        Return dr

    End Function

    ''' <summary>
    ''' Creates a new row with the table's columns and only the lookup field set; it is used in
    ''' pilot mode when the model has no row. The row is not added to any table, and its other
    ''' columns keep their default values.
    ''' </summary>
    Private Function GetRecipeRow_CreateEmpty(sTableSource As String, sLookupField As String, sValue As String, ByRef sResponse As String) As DataRow
        Dim dr As DataRow = Nothing
        Dim T As DataservData.Table = If(sTableSource.Contains("::"), RegularExpression.Parse(sTableSource), AllDataservTables(sTableSource))
        If T Is Nothing Then
            sResponse = "Unable to find the table '" & sTableSource & "' in the list of dataserv tables."
            Return Nothing
        End If
        Try
            dr = T.ToDataTable.NewRow()
            dr.SetField(sLookupField, sValue)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failure Creating Empty Recipe: '" & ex.Message & " " & ex.StackTrace & "'", LogItem.DataservEvents.DatabaseReadFailed, LogLevel.Info)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Searches the ModelCrossRef XML file in the configuration folder for a RefModelName equal to
    ''' SearchModel, and returns True with the BaseModelName that precedes it. Returns (False, "")
    ''' when the file is missing, nothing matches or reading fails. After each BaseModelName, the
    ''' following RefModelName siblings are read, so with B1 followed by R1 and R2, searching for R2
    ''' returns (True, B1).
    ''' </summary>
    Private Function GetCrossRefModel(ByVal SearchModel As Object) As Tuple(Of Boolean, String)
        Dim CrossModelAndBase As Tuple(Of Boolean, String) = New Tuple(Of Boolean, String)(False, "")

        Dim ModelCrossRefPath = IO.Path.Combine([Global].Configuration.ConfigurationDataPath, Files.MODELCROSSREF)

        If IO.File.Exists(ModelCrossRefPath) Then
            Try
                Dim ModelCrossRefSettings As New XmlReaderSettings
                ModelCrossRefSettings.Async = True
                Using CrossModelRefReader As XmlReader = XmlReader.Create(ModelCrossRefPath)
                    Do While CrossModelRefReader.ReadToFollowing("BaseModelName")
                        Dim BaseModelName = CrossModelRefReader.ReadElementContentAsString("BaseModelName", CrossModelRefReader.NamespaceURI)
                        Do While CrossModelRefReader.ReadToNextSibling("RefModelName")
                            Dim RefModelName = CrossModelRefReader.ReadElementContentAsString("RefModelName", CrossModelRefReader.NamespaceURI)
                            ' String.Equals(Object) is ordinal and case-sensitive, and it returns
                            ' False when SearchModel is not a String.
                            If (RefModelName.Equals(SearchModel)) Then
                                CrossModelAndBase = New Tuple(Of Boolean, String)(True, BaseModelName)
                            End If
                            If CrossModelAndBase.Item1 = True Then
                                Exit Do
                            End If
                        Loop
                        If CrossModelAndBase.Item1 = True Then
                            Exit Do
                        End If
                    Loop
                End Using
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failure Processing ModelCrossRef.", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Else
            ' No processing is necessary, nothing in 'ModelCrossRef'.
        End If

        Return CrossModelAndBase
    End Function

    ''' <summary>
    ''' Makes sure DATASERVTAGS has a TestNumber tag when the SnifferTestEnabled environment item is
    ''' -1 or True, so WriteSnifferPresetsIfEnabled has somewhere to store the test ID. The text
    ''' comparison is exact, so "true" in lower case does not count.
    ''' </summary>
    Public Sub AddSnifferTestTags()
        Dim snifferTestEnabled = AllDataservEnvironmentItems("SnifferTestEnabled")
        If snifferTestEnabled IsNot Nothing AndAlso (snifferTestEnabled.Value.ToString().Equals("-1") OrElse snifferTestEnabled.Value.ToString().Equals("True")) Then
            Dim dstags = AllDataservTaglist.TagGroups("DATASERVTAGS")
            If dstags.Tags("TestNumber") Is Nothing Then dstags.Tags.Add(New Tag("TestNumber", "DATASERVTAGS", "", Tag.Tag_Type.STR, 0))
        End If
    End Sub


    ''' <summary>
    ''' True when the tag's group exists and its GroupSource resolves to a PLC object. WriteRecipe
    ''' uses it to limit the read-back comparison to values written to PLCs.
    ''' </summary>
    Private Function TagGroupIsPlc(checkTag As Tag) As Boolean
        Dim tg = AllDataservTaglist.TagGroups(checkTag.GroupName)

        If tg Is Nothing Then
            Return False
        End If

        Dim src = RegularExpression.Parse(tg.GroupSource)

        Return src IsNot Nothing AndAlso src.GetType() Is GetType(DataservPLC.PLC)
    End Function

    ''' <summary>
    ''' Writes a circuit's recipe to its destination tags and then fires the trigger, and plugins
    ''' can veto the write first. Field values go straight into DATASERVTAGS tags. Tags of other
    ''' groups are cloned with the value and batched by group source, so each source is written
    ''' once. Sniffer presets and an optional circuit ID tag come next. The batches are then written
    ''' and, unless validation is disabled, read back and rewritten until they match. The trigger
    ''' tag is written only when all of that succeeded, so the PLC sees it last.
    ''' </summary>
    Public Function WriteRecipe(myCircuit As DataservCycle.Circuit, myScanItems As ScanItemCollection, ByRef sResponse As String) As Boolean
        ' Let the plugins inspect or stop the recipe write first.
        If Not PluginManager.Plugins.All(Function(p As AbstractPlugin) CBool(HandlePluginErrors(p, Function() p.OnRecipeWrite(myCircuit.ActiveRecipe.RecipeFields, myCircuit, myScanItems)))) Then
            sResponse = "Plugin exited writing the recipe"
            Return False
        End If

        AddSnifferTestTags()

        Dim WriteTagsSuccessful As Boolean = True
        Dim PLCErrorCode As Int32 = 0
        Dim TriggerTag As AlveZa.Components.Tags.Tag = Nothing

        Dim intersection As New Dictionary(Of String, List(Of Tag))
        For Each RF As DataservCycle.RecipeField In myCircuit.ActiveRecipe.RecipeFields

            ' The field whose Destination equals TriggerField is held back, so it is written only
            ' after every other tag is in place and verified.
            If (RF.Destination = myCircuit.ActiveRecipe.TriggerField) Then
                ' Handle at the end.  I should already be defined with the Body as an "Escaped" PLC Descriptor.
                TriggerTag = Clone(RegularExpression.Parse(RF.Destination))
                TriggerTag.Value = RF.Value
                Continue For
            End If

            Dim strTest As String = RF.Destination

            ' Destinations containing %% inserts are rewritten by ParseRunThisModelMetaInserts
            ' before being resolved to a tag.
            If RF.Destination.Contains("%%") Then
                strTest = ParseRunThisModelMetaInserts(RF.Destination, myCircuit.ActiveRecipe, myScanItems, True)
            End If

            Dim thisTag As Tag = RegularExpression.Parse(strTest)
            'The tags are grouped by their tag group source so all the recipe items of one PLC are written together.

            'First we need to validate the ActuralDestinationTag

            If thisTag Is Nothing OrElse RF.Value Is Nothing Then
                AllDataservLog.AddLogItem("The Recipe Field '" & RF.Display & "' Is not configured correctly.  Please check source and destination settings.", LogItem.DataservEvents.TagValueAssignmentFailed, LogLevel.Info)
            End If

            ' A destination that resolves to no tag stops the loop. Tags already batched are still
            ' written below, but the trigger is not.
            If thisTag Is Nothing Then
                WriteTagsSuccessful = False
                sResponse = "The Tag '" & RF.Destination & "' reference in the recipe field '" & RF.Source & "' does not exist."
                Exit For
            End If

            ' DATASERVTAGS tags are set in place; they are never batched, written to a PLC or read
            ' back.
            If thisTag.GroupName = "DATASERVTAGS" Then
                ' Just write the value and continue.  No need for clone.
                thisTag.Value = RF.Value
            Else
                Dim ActualDestinationTag As Tag = Clone(thisTag)
                'this clone needs to carry the recipe value into it's main value.

                If ActualDestinationTag Is Nothing Then
                    WriteTagsSuccessful = False
                    sResponse = "The Tag '" & RF.Destination & "' reference in the recipe field '" & RF.Source & "' does not exist."
                    Exit For
                Else
                    Try
                        '##########################################
                        'This tag is written and or appended to it's resepective TAG GROUP by value, for further batch operations.
                        '-------------------------------------------------------------------------------------------------------------------------------------
                        ActualDestinationTag.Value = RF.Value
                        Dim groupSource = AllDataservTaglist.TagGroups(ActualDestinationTag.GroupName).GroupSource

                        ' intersection maps each group source string to its list of cloned tags.
                        ' Fields on two groups fed by the same source end up in one list and are
                        ' sent in one WriteListOfTagsToPLC call.
                        If intersection.ContainsKey(groupSource) Then
                            intersection(groupSource).Add(ActualDestinationTag)
                        Else
                            Dim newlist As New List(Of Tag)
                            newlist.Add(ActualDestinationTag)
                            intersection.Add(groupSource, newlist)
                        End If

                        If PLCErrorCode <> 0 Then
                            WriteTagsSuccessful = False
                            sResponse = "Failed to write tag '" & ActualDestinationTag.Name & "'"
                            Exit For
                        End If
                    Catch ex As InvalidCastException
                        WriteTagsSuccessful = False
                        sResponse = "Invalid cast exception (meaning incorrect value for selected data type) was thrown for " & ActualDestinationTag.Name & " for a value of " & RF.Value.ToString & "."
                        AllDataservLog.AddLogItem("Error while writing tag '" & ActualDestinationTag.ToString() & "' in recipe for circuit '" & myCircuit.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace)
                        Exit For
                    Catch ex As Exception
                        WriteTagsSuccessful = False
                        sResponse = "Failed to write tag '" & ActualDestinationTag.Name & "'"
                        AllDataservLog.AddLogItem("Error while writing tag '" & ActualDestinationTag.ToString() & "' in recipe for circuit '" & myCircuit.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace)
                        Exit For
                    End Try
                End If
            End If
        Next

        ' Sniffer presets are checked before any batch is written, so a failure here returns
        ' without sending a single batched recipe value or the trigger.
        Dim strPresetTestResult As String = WriteSnifferPresetsIfEnabled(myCircuit.ActiveRecipe)

        If strPresetTestResult IsNot Nothing Then
            sResponse = strPresetTestResult
            Return False
        End If


        ' Write possibly an alternate circuitID value to the recipe tags.
        Try
            ' An optional CircuitIDTag receives the database CircuitID and joins the same batches
            ' as the recipe values. A missing tag fails the write, while errors other than a bad
            ' cast are ignored.
            If Not String.IsNullOrEmpty(myCircuit.CircuitIDTag) Then

                Dim thisTag As Tag = RegularExpression.Parse(myCircuit.CircuitIDTag)
                If thisTag Is Nothing Then
                    AllDataservLog.AddLogItem("The Circuit ID Tag '" & myCircuit.CircuitIDTag & "' Is not configured correctly.  Please check source and destination settings.", LogItem.DataservEvents.TagValueAssignmentFailed, LogLevel.Info)
                End If

                Dim actualDestinationTag As Tag = Clone(thisTag)

                If actualDestinationTag Is Nothing Then
                    WriteTagsSuccessful = False
                    sResponse = "Circuit ID Tag '" & myCircuit.CircuitIDTag & "' reference in the Circuit Config Does Not Exist."
                Else

                    Try

                        actualDestinationTag.Value = myCircuit.CircuitID

                        Dim groupSource = AllDataservTaglist.TagGroups(actualDestinationTag.GroupName).GroupSource

                        If intersection.ContainsKey(groupSource) Then
                            intersection(groupSource).Add(actualDestinationTag)
                        Else
                            Dim newlist As New List(Of Tag)
                            newlist.Add(actualDestinationTag)
                            intersection.Add(groupSource, newlist)
                        End If

                    Catch ex As InvalidCastException
                        WriteTagsSuccessful = False
                        sResponse = "Invalid cast exception (meaning incorrect value for selected data type) was thrown for " & actualDestinationTag.Name & " for a value of " & myCircuit.CircuitID & "."
                        AllDataservLog.AddLogItem("Error while writing tag '" & actualDestinationTag.ToString() & "' in recipe for circuit '" & myCircuit.Name & "'", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace)

                    Catch ex As Exception
                        'Do nothing.
                    End Try

                End If
            End If

        Catch ex As Exception

        End Try

        ' Each group source is written in one call. A nonzero code from any batch marks the write
        ' as failed, but the remaining batches are still written.
        For Each l As List(Of Tag) In intersection.Values
            Dim sw As New Stopwatch()

            sw.Start()
            PLCErrorCode = WriteListOfTagsToPLC(l)

            sw.Stop()

            If PLCErrorCode <> 0 Then
                sResponse = "Failed to write recipe group."
                WriteTagsSuccessful = False
            End If

        Next

        Try
            Dim DisableWriteValidation = AllDataservEnvironmentItems("PLCRecipeWriteValidationDisable")
            ' Read-back verification runs unless the PLCRecipeWriteValidationDisable item is true
            ' or -1, ignoring case.
            If DisableWriteValidation Is Nothing OrElse (DisableWriteValidation IsNot Nothing AndAlso (DisableWriteValidation.Value.ToString.ToLower <> "true" AndAlso DisableWriteValidation.Value.ToString.ToLower <> "-1")) Then
                Dim WriteValidationSuccessful As Boolean = False
                Dim WriteValidationTimeout As Boolean = False
                Dim Counter As Integer = 0
                Dim tagsToVerify As New List(Of String)

                ' Collects each PLC-backed tag group path once, taken from group 1 of
                ' TagGroupRegEx matched against the tag's full name; the second "::" part of that
                ' path names the tag group. A group that cannot be resolved is simply left out.
                For Each lst As List(Of Tag) In intersection.Values
                    For Each recipeTag As Tag In lst
                        Dim VerifyTagGroupHasPLC = TagGroupRegEx.Match(recipeTag.FullName)
                        If VerifyTagGroupHasPLC.Success Then
                            Try
                                If AllDataservTaglist.TagGroups(Split(VerifyTagGroupHasPLC.Groups(1).Value, "::")(1)) IsNot Nothing AndAlso
                            RegularExpression.Parse(AllDataservTaglist.TagGroups(Split(VerifyTagGroupHasPLC.Groups(1).Value, "::")(1)).GroupSource) IsNot Nothing Then
                                    If Not tagsToVerify.Contains(VerifyTagGroupHasPLC.Groups(1).Value) AndAlso
                                RegularExpression.Parse(AllDataservTaglist.TagGroups(Split(VerifyTagGroupHasPLC.Groups(1).Value, "::")(1)).GroupSource).GetType() Is GetType(DataservPLC.PLC) Then
                                        tagsToVerify.Add(VerifyTagGroupHasPLC.Groups(1).Value)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                Next

                ' Each round waits one second, rereads the PLC groups and compares every written
                ' PLC tag with the live tag list. DataWritePass is True when at least one value
                ' differs, and any difference rewrites all batches. After ten rounds with a
                ' mismatch, about ten seconds of waiting, the loop gives up with the validation
                ' failure message.
                Do While (Not WriteValidationSuccessful AndAlso Not WriteValidationTimeout)
                    Threading.Thread.Sleep(1000)

                    ForceReadSpecificTagGroups(tagsToVerify)

                    Dim DataWritePass As Boolean = False

                    For Each lst In intersection.Values.ToList()
                        ' AddressOf TagGroupIsPlc keeps tags of groups not fed by a PLC out of the
                        ' comparison.
                        For Each writtenTag As Tag In lst.Where(AddressOf TagGroupIsPlc)
                            If Not writtenTag.Value.Equals(AllDataservTaglist.Tag(writtenTag.FullName).Value) Then
                                AllDataservLog.AddLogItem($"Recipe Write Validation Failed for '{writtenTag.FullName}' with '{writtenTag.Value.ToString()}' != '{AllDataservTaglist.Tag(writtenTag.FullName).Value.ToString()}'.", LogItem.DataservEvents.RecipeWriteFailed)
                                DataWritePass = True
                            End If
                        Next
                    Next

                    If DataWritePass = False Then
                        WriteValidationSuccessful = True
                    Else
                        Counter += 1

                        If Counter >= 10 Then
                            WriteValidationTimeout = True
                        Else
                            For Each lst In intersection.Values
                                PLCErrorCode = WriteListOfTagsToPLC(lst)
                                If PLCErrorCode <> 0 Then
                                    sResponse = "Failed to write recipe group."
                                    WriteTagsSuccessful = False
                                End If
                            Next
                        End If
                    End If

                Loop

                If WriteValidationTimeout AndAlso Not WriteValidationSuccessful Then
                    sResponse = "Failed to validate recipe write to PLC(s)."
                    WriteTagsSuccessful = False
                End If
            End If

        Catch ex As Exception
            sResponse = "Failed to validate recipe write to PLC(s)."
            AllDataservLog.AddLogItem(sResponse, LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace)

            WriteTagsSuccessful = False
        End Try

        Try
            ' The trigger is written only when every earlier step succeeded. Otherwise the PLC
            ' keeps the recipe values but never receives the trigger.
            If WriteTagsSuccessful Then
                PLCErrorCode = WriteSpecificTag(TriggerTag)
            Else
                AllDataservLog.AddLogItem("Trigger Write Skipped for Failure in WriteRecipe", LogItem.DataservEvents.RecipeWriteFailed)
            End If
        Catch ex As Exception
            PLCErrorCode = 1
            sResponse = "Trigger tag is set incorrectly."
            WriteTagsSuccessful = False
        End Try

        If PLCErrorCode <> 0 Then
            sResponse = "Failed to write triggger tag '" & TriggerTag.Name & "' while starting cycle."
            WriteTagsSuccessful = False
        End If

        ' CircuitRecipeWriteTime is recorded only when the whole write succeeded.
        If WriteTagsSuccessful Then myCircuit.CircuitRecipeWriteTime = Now
        Return WriteTagsSuccessful

    End Function

    ''' <summary>
    ''' Writes the sniffer test presets named by the recipe's SnifferTest field when sniffer testing
    ''' is enabled. Returns Nothing when testing is disabled or the write is done. Returns a message
    ''' when the recipe names no known test or a step throws, and WriteRecipe treats that message as
    ''' a failure.
    ''' </summary>
    Public Function WriteSnifferPresetsIfEnabled(activeRecipe As DataservCycle.Recipe) As String
        Try
            ' The environment value is compared late-bound with True, so values such as True or -1
            ' pass. A missing item gives Nothing through ?. and the test is skipped.
            If AllDataservEnvironmentItems("SnifferTestEnabled")?.Value = True Then

                'Entering the SNIFF TEST
                Log.GetInstance().AddLogItem("Entering SniffTest Method", LogItem.DataservEvents.Checkpoint)

                Dim dstags = AllDataservTaglist.TagGroups("DATASERVTAGS")
                If Not dstags Is Nothing Then
                    ' The SnifferTest field holds the test Id as text. A field that is missing or
                    ' not numeric throws here and leads to the general error text.
                    Dim idx = Long.Parse(activeRecipe.RecipeFields("SnifferTest").Value)
                    Dim test As SnifferTest = AllDataservSnifferTests.Values.FirstOrDefault(Function(t As SnifferTest) t.Id = idx)
                    If Not test Is Nothing Then
                        Dim irdisable As Tag = dstags.Tags("IGuideSnifferTestEnabled")
                        ' When this DATASERVTAGS tag is true, presets are left to plugin control
                        ' and nothing is written to the PLC, but TestNumber is still set.
                        If Not irdisable Is Nothing AndAlso irdisable.Value = True Then
                            ' Do nothing, we are in the plugin control scenario
                            Log.GetInstance().AddLogItem("Sniffer Test skipping PLC write, plugin control", LogItem.DataservEvents.Checkpoint)
                        Else
                            Log.GetInstance().AddLogItem("Test: " + test.Id.ToString(), LogItem.DataservEvents.Checkpoint)
                            ' WritePresets is given WriteListOfTagsToPLC as its writer, so presets
                            ' reach the PLC through the same call used for recipe batches.
                            SnifferTestHelpers.WritePresets(test, AllDataservTaglist, AddressOf WriteListOfTagsToPLC)
                        End If

                        Dim ttag = dstags.Tags("TestNumber")
                        If Not ttag Is Nothing Then
                            ttag.Value = test.Id.ToString()
                        End If
                        Log.GetInstance().AddLogItem("Set sniff test ID", LogItem.DataservEvents.Checkpoint)
                    Else
                        'means we failed to write down the critical presets.
                        AllDataservLog.AddLogItem("Failed to write down critical presets", LogItem.DataservEvents.RecipeWriteFailed)
                        Return "Current Model does not have a sniffer test, check recipe!"
                    End If
                End If
            End If

            Return Nothing
        Catch ex As Exception
            Log.GetInstance().AddLogItem("Unable to write critical elements", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace)
            Return "Sniffer Test - General Error"
        End Try


    End Function

End Module
