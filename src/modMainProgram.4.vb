' Starts and tracks the HMI executable instances, makes sure a required Windows service is
' running, and checks that table definitions are present in a dataset. LaunchHMI first rebuilds
' pHMI from HMI processes already running from this program's folder. It then uses a thread-pool
' thread to start the main instance under key "0" and up to ten more instances keyed "1" to "10",
' but only those that are missing or have exited. NotifyOnRequiredService tries to start a service
' directly; if that throws, it logs, tells all clients and falls back to ElevateAndLaunchService,
' which runs an elevated command prompt. VerifyMainTables_XML lets a set of table helpers add
' their definitions to a dataset and reports whether its XML changed.
Option Strict Off
Imports System.ServiceProcess
Imports DataservMessaging

Partial Public Module modMainProgram



    ''' <summary>
    ''' The method returns as soon as the work is queued, so pHMI does not yet hold the newly
    ''' started instances when it returns. Launch failures inside the queued work are logged and
    ''' shown through MessageDisplay, never raised to the caller.
    ''' </summary>
    Public Sub LaunchHMI()
        ' Clearing first means pHMI holds only processes found by the scan below plus whatever the
        ' background work starts, so entries for HMIs that have since closed are dropped.
        pHMI.Clear()

        Dim arProcess() As Process = Process.GetProcesses()

        For Each p As Process In arProcess
            ' Names containing "vhost" are skipped even though they contain "DataservHMI".
            If p.ProcessName.Contains("DataservHMI") AndAlso Not p.ProcessName.Contains("vhost") Then
                ' Only processes started from this program's own folder are adopted. For example,
                ' "C:\App\DataservHMI.exe" and the base directory "C:\App\" both reduce to
                ' "C:\App", so they match, while an HMI from another install folder is not
                ' tracked.
                Try
                    If System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(p.MainModule.FileName)) = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory)) Then
                        pHMI.Add(New BeltadorHMIProcess(p))
                    End If
                Catch ex As Exception
                    ' A process whose module path cannot be read is not tracked.
                End Try
            End If
        Next

        Try
            ' The delay and the per-slot pauses run on a pool thread so they do not block the
            ' caller. The outer Try only covers queuing the work itself.
            Threading.ThreadPool.QueueUserWorkItem(Sub()

                                                       'user request this option be avaialbe for low performance pcs, plc connectionss fail
                                                       'and get re-established by plc
                                                       If AllBeltadorEnvironmentItems("ControlHMIDelay") IsNot Nothing AndAlso AllBeltadorEnvironmentItems("ControlHMIDelay").Value <> 0 Then
                                                           ' Thread.Sleep takes the value as milliseconds, so a
                                                           ' value of 5000 holds every launch for five seconds.
                                                           ' A missing item or a value of zero skips the wait.
                                                           Threading.Thread.Sleep(AllBeltadorEnvironmentItems("ControlHMIDelay").Value)
                                                       End If

                                                       'always create the main hmi

                                                       Try
                                                           ' The main instance is started only when key "0" has
                                                           ' no entry, no process, or a process that has
                                                           ' exited.
                                                           If pHMI("0") IsNot Nothing AndAlso pHMI("0").Process IsNot Nothing AndAlso pHMI("0").Process.HasExited = False Then
                                                               'exists, no change but just move to display
                                                           Else

                                                               ' Example: with iListenPort 5000, both credentials
                                                               ' mapped, ControlHMIUseDiff False and DISPLAY mapped
                                                               ' to 2, the result is "/PORT:5000 /USERNAME:u
                                                               ' /PASSWORD:p /USEDIFF:0 /DISPLAY:2".
                                                               Dim sHmiArgs As String = "/PORT:" & iListenPort.ToString

                                                               If [Global].Args.Mappings.ContainsKey("USERNAME") AndAlso [Global].Args.Mappings.ContainsKey("PASSWORD") Then
                                                                   Dim sHMIUserName As String = [Global].Args.Mappings("USERNAME")
                                                                   Dim sHMIPassword As String = [Global].Args.Mappings("PASSWORD")

                                                                   ' Credentials are added only when both mappings
                                                                   ' exist and both are non-blank. If one value is
                                                                   ' blank, neither is passed.
                                                                   If String.IsNullOrWhiteSpace(sHMIUserName) = False AndAlso String.IsNullOrWhiteSpace(sHMIPassword) = False Then
                                                                       sHmiArgs += " /USERNAME:" & sHMIUserName & " /PASSWORD:" & sHMIPassword
                                                                   End If
                                                               End If

                                                               ' ControlHMIUseDiff set to False wins and gives mode
                                                               ' 0. Otherwise NewTaglistDiffStyle set to False
                                                               ' gives mode 1. Any other case, including both items
                                                               ' missing, gives mode 2.
                                                               If AllBeltadorEnvironmentItems("ControlHMIUseDiff") IsNot Nothing AndAlso AllBeltadorEnvironmentItems("ControlHMIUseDiff").Value = False Then
                                                                   sHmiArgs += " /USEDIFF:0"
                                                               ElseIf AllBeltadorEnvironmentItems("NewTaglistDiffStyle") IsNot Nothing AndAlso AllBeltadorEnvironmentItems("NewTaglistDiffStyle").Value = False Then
                                                                   sHmiArgs += " /USEDIFF:1"
                                                               Else
                                                                   sHmiArgs += " /USEDIFF:2"
                                                               End If

                                                               If [Global].Args.Mappings.ContainsKey("DISPLAY") Then
                                                                   sHmiArgs += " /DISPLAY:" & [Global].Args.Mappings("DISPLAY")
                                                               End If

                                                               ' The main instance always runs the original exe
                                                               ' from the startup path, unlike the numbered slots
                                                               ' below.
                                                               Dim phmi0 As New BeltadorHMIProcess(Process.Start(Application.StartupPath & "\DataservHMI.exe", sHmiArgs))

                                                               ' Replacing an existing entry instead of adding
                                                               ' keeps at most one tracked process under key "0".
                                                               If pHMI("0") Is Nothing Then
                                                                   pHMI.Add(phmi0)
                                                               Else
                                                                   pHMI("0") = phmi0
                                                               End If
                                                           End If
                                                       Catch ex As Exception
                                                           AllBeltadorLog.AddLogItem("Could not launch  HMI.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)

                                                           Dim msg As New MessageDisplay("Failure Launching HMI: . See log for additional info.", BeltadorMessaging.Theme.Themes.Error, ButtonType.Okay)
                                                       End Try

                                                       'now create additional hmi instances if environment items exist and have values
                                                       For i As Integer = 1 To 10
                                                           ' Each slot has its own Try, so a failure in one
                                                           ' slot is logged and shown, and the loop still goes
                                                           ' on to the next slot.
                                                           Try

                                                               ' A slot is considered only when both its screen and
                                                               ' display items exist. If either is missing, the
                                                               ' slot is skipped without a log entry; if both exist
                                                               ' but one is blank, the launch is skipped and
                                                               ' logged.
                                                               If AllBeltadorEnvironmentItems("HMIScreen_" & i.ToString) IsNot Nothing AndAlso AllBeltadorEnvironmentItems("HMIDisplay_" & i.ToString) IsNot Nothing Then
                                                                   If String.IsNullOrWhiteSpace(AllBeltadorEnvironmentItems("HMIScreen_" & i.ToString).Value) = False AndAlso String.IsNullOrWhiteSpace(AllBeltadorEnvironmentItems("HMIDisplay_" & i.ToString).Value) = False Then
                                                                       ' A slot is relaunched only when it is not tracked
                                                                       ' or its process has exited, so running instances
                                                                       ' are left alone.
                                                                       If pHMI(i.ToString) Is Nothing OrElse pHMI(i.ToString).Process.HasExited = True Then

                                                                           ' The pause happens once for every slot that needs
                                                                           ' launching, so three missing slots add thirty
                                                                           ' seconds before the last one starts.
                                                                           Threading.Thread.Sleep(10000) 'pause while models refresh and to allow time for other hmi to launch and possibly scan a file in, 
                                                                           'making a instance of the main program start up locked or do a switch screen re-location

                                                                           Dim sHmiArgs As String = "/PORT:" & iListenPort.ToString & " /SCREEN:" & AllBeltadorEnvironmentItems("HMIScreen_" & i.ToString).ToString & " /DISPLAY:" & AllBeltadorEnvironmentItems("HMIDisplay_" & i.ToString).ToString

                                                                           ' Uses the same diff-mode rules as the main
                                                                           ' instance, so every instance gets the same /USEDIFF
                                                                           ' value.
                                                                           If AllBeltadorEnvironmentItems("ControlHMIUseDiff") IsNot Nothing AndAlso AllBeltadorEnvironmentItems("ControlHMIUseDiff").Value = False Then
                                                                               sHmiArgs += " /USEDIFF:0"
                                                                           ElseIf AllBeltadorEnvironmentItems("NewTaglistDiffStyle") IsNot Nothing AndAlso AllBeltadorEnvironmentItems("NewTaglistDiffStyle").Value = False Then
                                                                               sHmiArgs += " /USEDIFF:1"
                                                                           Else
                                                                               sHmiArgs += " /USEDIFF:2"
                                                                           End If

                                                                           ' The service screen and settings arguments are
                                                                           ' appended whenever their items exist. Unlike screen
                                                                           ' and display, they are not checked for blank
                                                                           ' values.
                                                                           If AllBeltadorEnvironmentItems("HMIServiceScreen_" & i.ToString) IsNot Nothing Then
                                                                               sHmiArgs += String.Format(" /SERVICESCREEN:{0}", AllBeltadorEnvironmentItems("HMIServiceScreen_" & i.ToString).ToString)
                                                                           End If

                                                                           If AllBeltadorEnvironmentItems("HMISettings_" & i.ToString) IsNot Nothing Then
                                                                               sHmiArgs += String.Format(" /SETTINGS:{0}", AllBeltadorEnvironmentItems("HMISettings_" & i.ToString).ToString)
                                                                           End If

                                                                           ' Each slot runs its own copy of the exe, named
                                                                           ' DataservHMI_1.exe and so on. The copy overwrites
                                                                           ' any previous one, and these names still contain
                                                                           ' "DataservHMI", so the scan above picks them up.
                                                                           System.IO.File.Copy(Application.StartupPath & "\DataservHMI.exe", Application.StartupPath & "\DataservHMI_" & i.ToString & ".exe", True)

                                                                           ' Example: slot 3 starts DataservHMI_3.exe with
                                                                           ' "/PORT:5000 /SCREEN:x /DISPLAY:y /USEDIFF:2" plus
                                                                           ' any optional arguments.
                                                                           Dim phmii As New BeltadorHMIProcess(Process.Start(Application.StartupPath & "\DataservHMI_" & i.ToString & ".exe", sHmiArgs))

                                                                           ' The new process replaces any exited entry under
                                                                           ' the slot's key, so each key holds at most one
                                                                           ' tracked process.
                                                                           If pHMI(i.ToString) Is Nothing Then
                                                                               pHMI.Add(phmii)
                                                                           Else
                                                                               pHMI(i.ToString) = phmii
                                                                           End If
                                                                       End If
                                                                   Else
                                                                       AllBeltadorLog.AddLogItem(String.Format("HMI #{0} has environment items, but one or both items is blank, skipping launch.", i), LogItem.DataservEvents.Checkpoint)
                                                                   End If

                                                               End If
                                                           Catch ex As Exception
                                                               AllBeltadorLog.AddLogItem(String.Format("Could not launch addtional HMI #{0}.", i), LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)

                                                               Dim msg As New MessageDisplay(String.Format("Failure Launching Additional HMI: {0}. See log for additional info.", i), BeltadorMessaging.Theme.Themes.Error, ButtonType.Okay)
                                                           End Try


                                                       Next

                                                   End Sub)


        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed to launch HMI", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Start is requested only when the service is neither Running nor StartPending; other states,
    ''' such as Stopped, trigger it. The method does not wait for the service to reach Running. Any
    ''' exception from creating the controller, reading its status or starting it leads to the
    ''' fallback path.
    ''' </summary>
    Private Sub NotifyOnRequiredService(servicename As String)
        Try
            Using service As New ServiceController(servicename)
                If service.Status <> ServiceControllerStatus.Running AndAlso Not service.Status = ServiceControllerStatus.StartPending Then
                    AllBeltadorLog.AddLogItem(String.Format("Attempting to start '{0}' service.", servicename), LogItem.DataservEvents.Checkpoint)
                    service.Start()
                End If

            End Using
        Catch ex As Exception
            AllBeltadorLog.AddLogItem($"Could not start service '{servicename}' automatically, likly an elevation issue. Prompt user.", LogItem.DataservEvents.DatabaseConnectionFailed, ex.Message, ex.StackTrace)

            ' Clients are notified before the elevated attempt, so they see the message even if
            ' the user declines elevation.
            NotifyAllClients($"Required Service '{servicename}' is not running. Verify '{servicename}' serivice from `services.msc`")

            ElevateAndLaunchService(servicename)

        End Try
    End Sub


    Private Sub ElevateAndLaunchService(servicename As String)
        Try
            ' Names containing any of & | < > ^ " % are not launched, because the name is placed
            ' unquoted into the cmd command line built below.
            If servicename IsNot Nothing AndAlso servicename.IndexOfAny("&|<>^""%".ToCharArray()) >= 0 Then
                Exit Sub
            End If

            Dim processInfo As New ProcessStartInfo()
            ' ShellExecute with the "runas" verb asks Windows to run cmd elevated, which normally
            ' shows a consent prompt. If the user declines, Process.Start throws and the empty
            ' Catch ends the method without a log entry.
            processInfo.UseShellExecute = True
            processInfo.Verb = "runas"
            ' For a service named MySvc, cmd runs "sc start MySvc", pauses, sets DelayedAutostart
            ' to 0 under the MySvc service key, and pauses again. A single & runs the next command
            ' whatever the previous result; "&& exit" runs only if the last pause succeeds.
            processInfo.Arguments = String.Format("/c sc start {0} & pause & REG ADD ""HKLM\SYSTEM\CurrentControlSet\Services\{1}"" /f /t REG_DWORD /v DelayedAutostart /d 0 & pause && exit", servicename, servicename)
            processInfo.FileName = "cmd.exe"

            Process.Start(processInfo)
        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Returns True only when the definition helpers changed the dataset's XML. Helpers that fail
    ''' are reported to the user but do not change the return value.
    ''' </summary>
    Private Function VerifyMainTables_XML(DS As DataSet) As Boolean


        ' DataSet.Copy takes both schema and data, giving a baseline to compare the dataset
        ' against after the helpers run.
        Dim DSOrig As DataSet = DS.Copy

        Dim XMLChanged As Boolean = False

        ' This assignment runs on a separate task that the method does not wait for, so it may
        ' still be running when the method returns. Its effect on DS is not ordered with the
        ' helpers below.
        Task.Run(Sub()
                     AssignToCalLoadJobRecipeBatch(DS)
                 End Sub)
        Dim sNeedsToBeCreated As New List(Of String)


        ' Each helper that returns False adds a label to the list. Every helper runs even after an
        ' earlier one fails, so the message lists all failures at once.
        If Not DataservData.Table.AddCycleDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Cycle")
        End If

        If Not DataservData.Table.AddCircuitDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Circuit")
        End If

        If Not DataservData.Table.AddPrintedItemDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Printed Item")
        End If


        If Not DataservData.Table.AddRecipeRevisionDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Recipe Rev")
        End If


        If Not DataservData.Table.AddRecipeRevisionFieldChangesDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Recipe Rev Field Changes")
        End If


        If Not DataservData.Table.AddAdvancedFluidCalibrationDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Advanced Fluid Calibration")
        End If

        If Not DataservData.Table.AddAnalogCalibrationRecordDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Analog Calibration")
        End If


        If Not DataservData.Table.AddLeakLocationDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("Leak Location")
        End If

        If Not DataservData.Table.AddWatchdogResultDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("WatchDog")
        End If

        If Not DataservData.Table.AddFieldMappingDefinitionToTableDataset(DS) Then
            sNeedsToBeCreated.Add("FieldMapping")
        End If

        If Not DataservData.Table.AddBeltadorTableAnnotationToTableDataset(DS) Then
            sNeedsToBeCreated.Add("BeltadorTableAnnotation")
        End If

        ' The whole XML text is compared ignoring case, so a change only in letter case is not
        ' counted. Identical schema and data give False.
        XMLChanged = Not DSOrig.GetXml.Equals(DS.GetXml, StringComparison.CurrentCultureIgnoreCase)

        ' All failed tables are shown together in a single caution message, listed by their labels
        ' separated by commas.
        If sNeedsToBeCreated.Count > 0 Then
            Dim msg As New MessageDisplay("The following tables were Not able to establish a connection: ", String.Join(", ", sNeedsToBeCreated), BeltadorMessaging.Theme.Themes.Caution, ButtonType.Okay)

        End If

        Return XMLChanged
    End Function

End Module
