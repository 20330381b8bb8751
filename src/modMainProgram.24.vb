' Holds the callback and delegate targets that the main module passes to threads, timers, tray
' menus, event handlers and LINQ queries: process launchers, exit and logging hooks, casts and
' pass-through selectors. LoadHmiInstance starts the primary HMI and up to ten more HMIs described
' by environment items. It stores each BeltadorHMIProcess in pHMI under a string key, so a repeat
' call only relaunches slots that are absent or have exited. Shared fields cache delegates bound
' to the shared Instance; each is built on first use and reused after that. DelayedAutostart and
' MonitorApplicationLoop both run on fixed sleeps or delays.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports DataservCycle
Imports DataservMessaging
Imports AlveZa.Components.Tags

Partial Public Module modMainProgram

    Partial Friend NotInheritable Class MainProgramCallbacks

        ''' <summary>
        ''' Receiver that every cached delegate below binds to, so LoadHmiInstanceFromState,
        ''' TrayClickExit and the Select methods call methods on this shared object rather than on
        ''' the current one.
        ''' </summary>
        Public Shared ReadOnly Instance As MainProgramCallbacks
        ''' <summary>
        ''' These delegate caches stay Nothing until the matching method first runs; after that,
        ''' every call reuses the same delegate object.
        ''' </summary>
        Public Shared loadHmiInstanceAction As Action
        Public Shared exitApplicationAction As Action
        Public Shared toCycleCircuitSelector As Func(Of Object, Circuit)
        Public Shared toRunningCircuitSelector As Func(Of Object, Circuit)

        ''' <summary>
        ''' Row predicate that is true when the Name column equals "SIQSerial"; because the column
        ''' is typed Object, the comparison uses VB late-bound equality.
        ''' </summary>
        Friend Function IsSiqSerialRow(dr As DataRow) As Boolean
            Return dr("Name") = "SIQSerial"
        End Function

        ''' <summary>
        ''' Projection that returns the Value column untyped and leaves any conversion to the
        ''' caller.
        ''' </summary>
        Friend Function GetRowValue(dr As DataRow) As Object
            Return dr("Value")
        End Function

        ''' <summary>
        ''' Only the file name is tested, not the full path, so the folder a DLL sits in has no
        ''' effect on the match.
        ''' </summary>
        Friend Function IsBeltadorLibrary(f As FileInfo) As Boolean
            ' The match ignores case because the name is lowercased, so "BeltadorCore.DLL"
            ' matches.
            Return f.Name.ToLower().StartsWith("beltador") AndAlso f.Name.ToLower().EndsWith(".dll")
        End Function

        ''' <summary>
        ''' Takes an Object state so it fits a thread-pool or timer callback signature; the state is
        ''' ignored.
        ''' </summary>
        Friend Sub LoadHmiInstanceFromState(state As Object)
            Dim launch As Action
            ' The delegate is built once, cached in loadHmiInstanceAction and reused on later calls.
            If loadHmiInstanceAction IsNot Nothing Then
                launch = loadHmiInstanceAction
            Else
                launch = AddressOf Instance.LoadHmiInstance
                loadHmiInstanceAction = launch
            End If
            launch.Invoke()
        End Sub

        Friend Sub LoadHmiInstance()

            ' Optional pause read from ControlHMIDelay and passed to Thread.Sleep, which blocks
            ' the calling thread; for example, a value of 3000 waits three seconds, while a
            ' missing item or zero skips the wait.
            If Not AllBeltadorEnvironmentItems("ControlHMIDelay") Is Nothing AndAlso AllBeltadorEnvironmentItems("ControlHMIDelay").Value <> 0 Then
                Thread.Sleep(AllBeltadorEnvironmentItems("ControlHMIDelay").Value)
            End If


            Try
                ' OrElse short-circuits, so HasExited is read only when slot "0" and its Process
                ' both exist; a missing slot, a missing process or an exited process all lead to a
                ' launch.
                If Not (pHMI("0") IsNot Nothing AndAlso pHMI("0").Process IsNot Nothing) OrElse pHMI("0").Process.HasExited Then
                    ' The port is always passed; credentials are added only when both mappings
                    ' exist and neither is blank.
                    Dim hmiArgs As String = "/PORT:" & iListenPort.ToString
                    If Args.Mappings.ContainsKey("USERNAME") AndAlso Args.Mappings.ContainsKey("PASSWORD") Then
                        Dim username As String = Args.Mappings("USERNAME")
                        Dim password As String = Args.Mappings("PASSWORD")
                        If Not String.IsNullOrWhiteSpace(username) AndAlso Not String.IsNullOrWhiteSpace(password) Then
                            hmiArgs &= " /USERNAME:" & username & " /PASSWORD:" & password
                        End If
                    End If
                    ' Chooses USEDIFF 0 when ControlHMIUseDiff exists and is False, otherwise 1
                    ' when NewTaglistDiffStyle exists and is False, otherwise 2; missing items
                    ' fall through to 2. For example, ControlHMIUseDiff True with
                    ' NewTaglistDiffStyle False gives /USEDIFF:1.
                    If Not AllBeltadorEnvironmentItems("ControlHMIUseDiff") Is Nothing AndAlso AllBeltadorEnvironmentItems("ControlHMIUseDiff").Value = False Then
                        hmiArgs &= " /USEDIFF:0"
                    ElseIf Not AllBeltadorEnvironmentItems("NewTaglistDiffStyle") Is Nothing AndAlso AllBeltadorEnvironmentItems("NewTaglistDiffStyle").Value = False Then
                        hmiArgs &= " /USEDIFF:1"
                    Else
                        hmiArgs &= " /USEDIFF:2"
                    End If

                    ' DISPLAY is appended whenever the mapping exists, even if its value is blank.
                    If Args.Mappings.ContainsKey("DISPLAY") Then hmiArgs &= " /DISPLAY:" & Args.Mappings("DISPLAY")
                    ' The primary HMI runs DataservHMI.exe itself, not a numbered copy.
                    Dim newProc As New BeltadorHMIProcess(System.Diagnostics.Process.Start(Application.StartupPath & "\DataservHMI.exe", hmiArgs))
                    ' When slot "0" reads as Nothing, the new process is added; otherwise the old
                    ' entry is replaced in place.
                    If pHMI("0") Is Nothing Then
                        pHMI.Add(newProc)
                    Else
                        pHMI("0") = newProc
                    End If
                End If
            Catch ex As Exception
                ' This Try ends before the loop, so a failure to launch the primary HMI still lets
                ' the additional slots be tried.
                AllBeltadorLog.AddLogItem("Could not launch  HMI.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                Dim dspl As New MessageDisplay("Failure Launching HMI: . See log for additional info.", Theme.Themes.Error, ButtonType.Okay, Nothing)
            End Try

            ' Slots 1 to 10 are handled one after another; each has its own Try, so a failing slot
            ' does not stop the later ones.
            For HMICount As Integer = 1 To 10
                Try
                    ' A slot launches only when both HMIScreen_n and HMIDisplay_n exist and are
                    ' non-blank; if either item is missing, the slot is skipped without a log
                    ' entry.
                    If Not AllBeltadorEnvironmentItems("HMIScreen_" & HMICount.ToString) Is Nothing AndAlso Not AllBeltadorEnvironmentItems("HMIDisplay_" & HMICount.ToString) Is Nothing Then
                        If Not String.IsNullOrWhiteSpace(AllBeltadorEnvironmentItems("HMIScreen_" & HMICount.ToString).Value) AndAlso Not String.IsNullOrWhiteSpace(AllBeltadorEnvironmentItems("HMIDisplay_" & HMICount.ToString).Value) Then
                            ' Only slots that are absent or whose process has exited are
                            ' relaunched, so calling this again leaves running HMIs alone.
                            If pHMI(HMICount.ToString) Is Nothing OrElse pHMI(HMICount.ToString).Process.HasExited Then
                                'launch proc
                                'we need to give enough time here for this batch processing to complete before launching the next. HMIs can be cash grabs sometimes, and we need to wait for I/O cache to be pooled, and wait for an available thread before tackling the 16ish threads required on a cold start.
                                Thread.Sleep(10000)
                                ' The screen and display arguments come from the environment
                                ' items' ToString, unlike the blank check above, which reads their
                                ' Value.
                                Dim HMIStartupString As String = "/PORT:" & iListenPort.ToString & " /SCREEN:" & AllBeltadorEnvironmentItems("HMIScreen_" & HMICount.ToString).ToString & " /DISPLAY:" & AllBeltadorEnvironmentItems("HMIDisplay_" & HMICount.ToString).ToString
                                ' Same USEDIFF selection as for the primary HMI, applied again for
                                ' each slot.
                                If Not AllBeltadorEnvironmentItems("ControlHMIUseDiff") Is Nothing AndAlso AllBeltadorEnvironmentItems("ControlHMIUseDiff").Value = False Then
                                    HMIStartupString &= " /USEDIFF:0"
                                ElseIf Not AllBeltadorEnvironmentItems("NewTaglistDiffStyle") Is Nothing AndAlso AllBeltadorEnvironmentItems("NewTaglistDiffStyle").Value = False Then
                                    HMIStartupString &= " /USEDIFF:1"
                                Else
                                    HMIStartupString &= " /USEDIFF:2"
                                End If

                                ' Service screen and settings arguments are appended only when
                                ' those items exist for this slot number.
                                If Not AllBeltadorEnvironmentItems("HMIServiceScreen_" & HMICount.ToString) Is Nothing Then HMIStartupString &= String.Format(" /SERVICESCREEN:{0}", AllBeltadorEnvironmentItems("HMIServiceScreen_" & HMICount.ToString).ToString)
                                If Not AllBeltadorEnvironmentItems("HMISettings_" & HMICount.ToString) Is Nothing Then HMIStartupString &= String.Format(" /SETTINGS:{0}", AllBeltadorEnvironmentItems("HMISettings_" & HMICount.ToString).ToString)


                                ' Each additional HMI runs from its own copy,
                                ' DataservHMI_n.exe, which is overwritten on every launch from
                                ' DataservHMI.exe. If that file is still in use, File.Copy
                                ' throws and the slot is logged as failed.
                                File.Copy(Application.StartupPath & "\DataservHMI.exe", Application.StartupPath & "\DataservHMI_" & HMICount.ToString & ".exe", True)
                                ' The slot number as a string is the pHMI key, so slot 3 is stored
                                ' under "3" and runs DataservHMI_3.exe.
                                Dim newProc As New BeltadorHMIProcess(System.Diagnostics.Process.Start(Application.StartupPath & "\DataservHMI_" & HMICount.ToString & ".exe", HMIStartupString))
                                If pHMI(HMICount.ToString) Is Nothing Then
                                    pHMI.Add(newProc)
                                Else
                                    pHMI(HMICount.ToString) = newProc
                                End If
                            Else
                                'we've already launched this one
                            End If
                        Else
                            ' Items that exist but are blank are logged at checkpoint level, so a
                            ' misconfigured slot can be told apart from an unmapped one.
                            AllBeltadorLog.AddLogItem($"HMI #{HMICount} has environment items, but one or both items is blank, skipping launch.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            'no screen listed. don't launch anything!
                        End If
                    Else
                        'This HMI is not mapped here and has no parameters
                    End If
                Catch ex As Exception
                    ' The log entry carries the slot number so the failing HMI can be identified.
                    AllBeltadorLog.AddLogItem($"Could not launch addtional HMI #{HMICount}.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                    Dim dspl As New MessageDisplay($"Failure Launching Additional HMI: {HMICount}. See log for additional info.", Theme.Themes.Error, ButtonType.Okay, Nothing)
                End Try
            Next

        End Sub

        ''' <summary>
        ''' Waits 30 seconds, then creates the autostart timer once; the Nothing check keeps a
        ''' second call from adding another timer and handler. The timer calls ProcessAutoStarts
        ''' every 2.5 seconds and, under System.Timers.Timer's default AutoReset, keeps repeating.
        ''' </summary>
        Friend Sub DelayedAutostart()
            Try

                Thread.Sleep(30000)
                If BeltadorAutostartTimer Is Nothing Then
                    BeltadorAutostartTimer = New System.Timers.Timer()
                    BeltadorAutostartTimer.Interval = 2500
                    AddHandler BeltadorAutostartTimer.Elapsed, AddressOf ProcessAutoStarts
                    BeltadorAutostartTimer.Start()
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Tray handler that passes False to ShowHide to hide the application.
        ''' </summary>
        Friend Sub HideBeltadorApplication(sender As Object, e As EventArgs)
            Call ShowHide(sender, e, False)
        End Sub

        ''' <summary>
        ''' Uses the same cached-delegate pattern as LoadHmiInstanceFromState, routing the exit
        ''' through the shared Instance.
        ''' </summary>
        Friend Sub TrayClickExit(sender As Object, e As EventArgs)
            Dim exitAction As Action
            ' The delegate is built once, cached in exitApplicationAction and reused on later calls.
            If exitApplicationAction IsNot Nothing Then
                exitAction = exitApplicationAction
            Else
                exitAction = AddressOf Instance.ExitApplication
                exitApplicationAction = exitAction
            End If
            exitAction.Invoke()
        End Sub

        ''' <summary>
        ''' Reuses the form's Exit menu handler, passing Nothing for both sender and arguments.
        ''' </summary>
        Friend Sub ExitApplication()
            BeltadorForm.mnuExit_Click(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Log event handler that ignores its arguments and runs LogThread.
        ''' </summary>
        Friend Sub LogsEventOccured(sender As Object, e As EventArgs)
            Call LogThread()
        End Sub

        Friend Function IsListenPort(listener As IPEndPoint) As Boolean
            Return listener.Port = iListenPort
        End Function

        ''' <summary>
        ''' The sender must be an Operation, because DirectCast throws InvalidCastException for any
        ''' other type.
        ''' </summary>
        Friend Sub ManualOperationFieldEvent(sender As Object, F As OperationField)
            AllBeltadorLog.AddLogItem("Required Manual Operation Field '" & F.Name & "' in operation '" & DirectCast(sender, Operation).Name & "' was not supplied.", LogItem.DataservEvents.ManualOperationFailed, LogLevel.Info)
        End Sub

        ''' <summary>
        ''' Runs in a fixed order: wait 250 ms, write 0 and then the recipe program number to the
        ''' program tag, wait 500 ms, then write 2 to the retest tag; the caller's thread is blocked
        ''' for at least 750 ms.
        ''' </summary>
        Friend Sub SpecialInficon_AfterSampleSync()
            System.Threading.Thread.Sleep(250)

            'Load iGuide program number
            WriteSpecificTag("TAGGROUP::Inficon_Inficon 1::TAG::InficonIGuideProgramSet", "0")
            ' The program number is resolved by parsing an expression for the active recipe of the
            ' running circuit named in BrineNexInficon_CircuitName, then converted with CStr
            ' before writing.
            WriteSpecificTag("TAGGROUP::Inficon_Inficon 1::TAG::InficonIGuideProgramSet", CStr(RegularExpression.Parse("RUNNINGCIRCUIT::" & BrineNexInficon_CircuitName & "::ACTIVERECIPETABLEVALUE::IProgramNumber", Nothing)))
            'Wait for load
            System.Threading.Thread.Sleep(500)
            'Start run
            WriteSpecificTag(BrineNexInficon_RetestTag, "2")
        End Sub

        ''' <summary>
        ''' Like the other To* helpers, this DirectCast throws InvalidCastException when the object
        ''' is not the target type, rather than returning Nothing.
        ''' </summary>
        Friend Function ToCircuit(cir As Object) As Circuit
            Return DirectCast(cir, Circuit)
        End Function

        ''' <summary>
        ''' Interpolation formats CircuitID with its default ToString.
        ''' </summary>
        Friend Function CircuitIdText(cir As Circuit) As String
            Return $"{cir.CircuitID}"
        End Function

        ''' <summary>
        ''' A failure to start is logged with the exception details and not rethrown, so callers
        ''' carry on without recording.
        ''' </summary>
        Friend Sub StartVideoRecording()
            Try


                Capture.Start(-1)
                Dim cont As Log = Log.GetInstance()
                cont.AddLogItem($"Video recording started for tag = {hitTag}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            Catch ex As Exception

                Dim cont As Log = Log.GetInstance()
                cont.AddLogItem("Video recording could not start.", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)

            End Try
        End Sub

        ''' <summary>
        ''' No Try here, so an exception from Capture.Stop reaches the caller, unlike
        ''' StartVideoRecording.
        ''' </summary>
        Friend Sub StopVideoRecording()
            Capture.Stop("")
            Dim cont As Log = Log.GetInstance()
            cont.AddLogItem($"Video recording finished for tag = {hitTag}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        End Sub

        Friend Function ToDatabase(tDBs As Object) As DataservData.DataservDatabase
            Return DirectCast(tDBs, DataservData.DataservDatabase)
        End Function

        Friend Function ToTagGroup(tGroup As Object) As TagGroup
            Return DirectCast(tGroup, TagGroup)
        End Function

        ''' <summary>
        ''' The error carries a long description, a short title and a source label; for example,
        ''' GroupName "Line1" with Source "PLC2" gives "Line1 - PLC2".
        ''' </summary>
        Friend Sub AggregateRedirectError(missingTag As Tag)
            Redirect.ErrorConsumer.Consume(New Redirect.DirectedError($"Tag: {missingTag.FullName} exists in config but not located in PLC", $"Missing in PLC: {missingTag.FullName}", missingTag.GroupName & " - " & missingTag.Source))
        End Sub

        ''' <summary>
        ''' Object-state signature for timer or thread-pool use; the state is ignored.
        ''' </summary>
        Friend Sub SweepOutputCacheCallback(state As Object)
            SweepOutputCache()
        End Sub

        Friend Function ToCycle(cy As Object) As Cycle
            Return DirectCast(cy, Cycle)
        End Function

        ''' <summary>
        ''' Enumerable.Cast and Select are lazy, so the cast to Circuit runs only when the result is
        ''' enumerated, and a non-Circuit item throws at that point rather than here.
        ''' </summary>
        Friend Function SelectCycleCircuits(cy As Cycle) As IEnumerable(Of Circuit)
            Dim items As IEnumerable(Of Object) = Enumerable.Cast(Of Object)(cy.Circuits)
            Dim selector As Func(Of Object, Circuit)
            ' The selector is built once, cached in toCycleCircuitSelector and reused on later calls.
            If toCycleCircuitSelector IsNot Nothing Then
                selector = toCycleCircuitSelector
            Else
                selector = New Func(Of Object, Circuit)(AddressOf Instance.ToCycleCircuit)
                toCycleCircuitSelector = selector
            End If
            Return Enumerable.Select(items, selector)
        End Function

        Friend Function ToCycleCircuit(cr As Object) As Circuit
            Return DirectCast(cr, Circuit)
        End Function

        ''' <summary>
        ''' Shaped as a result selector over a cycle and one of its circuits; returns the circuit
        ''' and ignores the cycle.
        ''' </summary>
        Friend Function PickCircuit(cy As Cycle, cr As Circuit) As Circuit
            Return cr
        End Function

        Friend Function ToRunningCycle(cy As Object) As Cycle
            Return DirectCast(cy, Cycle)
        End Function

        ''' <summary>
        ''' Same as SelectCycleCircuits but with its own cached selector.
        ''' </summary>
        Friend Function SelectRunningCycleCircuits(cy As Cycle) As IEnumerable(Of Circuit)
            Dim items As IEnumerable(Of Object) = Enumerable.Cast(Of Object)(cy.Circuits)
            Dim selector As Func(Of Object, Circuit)
            ' The selector is built once, cached in toRunningCircuitSelector and reused on later calls.
            If toRunningCircuitSelector IsNot Nothing Then
                selector = toRunningCircuitSelector
            Else
                selector = New Func(Of Object, Circuit)(AddressOf Instance.ToRunningCircuit)
                toRunningCircuitSelector = selector
            End If
            Return Enumerable.Select(items, selector)
        End Function

        Friend Function ToRunningCircuit(cr As Object) As Circuit
            Return DirectCast(cr, Circuit)
        End Function

        Friend Function PickRunningCircuit(cy As Cycle, cr As Circuit) As Circuit
            Return cr
        End Function

        ''' <summary>
        ''' Identity selector; this one and SelectCycle and SelectRecordCycle return their argument
        ''' unchanged.
        ''' </summary>
        Friend Function SelectCircuit(rc As Circuit) As Circuit
            Return rc
        End Function

        Friend Function ToListedCycle(cy As Object) As Cycle
            Return DirectCast(cy, Cycle)
        End Function

        Friend Function SelectCycle(cy As Cycle) As Cycle
            Return cy
        End Function

        Friend Function ToRecordCycle(rc As Object) As Cycle
            Return DirectCast(rc, Cycle)
        End Function

        Friend Function SelectRecordCycle(rc As Cycle) As Cycle
            Return rc
        End Function

        ''' <summary>
        ''' Async Sub returns to its caller at the first Await. Each pass calls
        ''' MonitorApplicationState and then waits 5 seconds. Cancellation is checked only at the
        ''' top of the loop and the delay is given no token, so a stop can take up to 5 seconds. An
        ''' exception in a pass is caught so the loop continues.
        ''' </summary>
        Friend Async Sub MonitorApplicationLoop()
            Do Until _CancelationTokenSource.IsCancellationRequested
                Try


                    MonitorApplicationState()
                    Await Task.Delay(5000)


                Catch ex As Exception


                End Try
            Loop
        End Sub
    End Class

End Module
