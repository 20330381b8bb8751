Imports System.IO
Imports System.Net
Imports System.Reflection ' Needed for working with assemblies
Imports System.Timers

Public Module modDataservUpdate

    ''' <summary>
    ''' Set by CheckForUpdate and cleared on a failed download in StartUpdateProcess; its value
    ''' drives whether the update menu item is shown.
    ''' </summary>
    Public HasDSUpdate As Boolean = False
    ''' <summary>
    ''' Read only when AddUpdateTimerHandler builds the timer, so changing it later has no effect on
    ''' a timer already running.
    ''' </summary>
    Dim UpdateTimerInterval = 300000
    ''' <summary>
    ''' StopTimer stops and disposes this timer but keeps the reference, so only a later
    ''' AddUpdateTimerHandler call brings checking back.
    ''' </summary>
    Dim DSUpdateCheckTimer As Timer
    ' ***** Add Event Handler for checking for updates *****
    Public Sub AddUpdateTimerHandler()
        ' Create the DS Update Check timer
        DSUpdateCheckTimer = New Timer()
        DSUpdateCheckTimer.Interval = UpdateTimerInterval ' 5 minutes
        ' CheckForUpdate takes no parameters; Visual Basic's relaxed delegate conversion still
        ' lets it handle Elapsed.
        AddHandler DSUpdateCheckTimer.Elapsed, AddressOf CheckForUpdate
        DSUpdateCheckTimer.Start()
    End Sub

    ' ***** Handler to Check for Updates *****
    Private Sub CheckForUpdate()
        ' Logic to perform to check for DS Update
        If modMainProgram.eLiveLicenseType = DataservSecurity.SecurityManager.LicenseTypes.LimitedFunctionality Then
            ' In this state checking ends for good: the timer is stopped and the menu item is left
            ' as it was, because the early return skips the Invoke below.
            AllDataservLog.AddLogItem("Limited Functionality state detected. Forgoing updates.", LogItem.DataservEvents.DSUpdateIgnoreAllUpdates, LogLevel.Info)
            HasDSUpdate = False
            StopTimer()
            Return
        End If
        ' IgnoreUpdates holds "All", one ignored version string, or empty; IgnoreDSVersionUpdate
        ' sets it and UpdateSoftware clears it.
        Dim ignoreUpdate As String = AllDataservEnvironmentItems("IgnoreUpdates").ToString.Trim()
        ' The match is exact and case-sensitive, so "all" is treated as a version string rather
        ' than as ignore-all.
        If ignoreUpdate.Equals("All") Then
            AllDataservLog.AddLogItem("User wants to ignore all updates", LogItem.DataservEvents.DSUpdateIgnoreAllUpdates, LogLevel.Info)
            HasDSUpdate = False
            StopTimer()
            Return
        End If

        ' The entry assembly's file on disk is used as the running executable, and its write time
        ' stands for when it was installed.
        Dim executablePath As String = System.Reflection.Assembly.GetEntryAssembly().Location
        Dim lastModifiedDate As DateTime = System.IO.File.GetLastWriteTime(executablePath)
        ' An executable written 3 days ago gives 3 < 7, so the check is culled and the timer
        ' stopped; after 8 days the check goes on.
        If (DateTime.Now.Subtract(lastModifiedDate).TotalDays < 7) Then
            ' Log that the update was culled
            AllDataservLog.AddLogItem("Update check culled — executable modified within the last 7 days.", LogItem.DataservEvents.DSUpdateCulled, LogLevel.Info)
            HasDSUpdate = False
            StopTimer()
            Return
        End If

        Dim remoteVer As String = GetRemoteVersion()
        ' Nothing or an empty string both land here, so a single failed download ends all checking
        ' until the timer is created again.
        If String.IsNullOrEmpty(remoteVer) Then
            AllDataservLog.AddLogItem("Could not retrieve the remote version.", LogItem.DataservEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
            HasDSUpdate = False
            StopTimer()
            Return
        End If

        HasDSUpdate = IsOutdated(remoteVer)

        If HasDSUpdate Then
            ' Only the exact ignored version is suppressed; when a newer, different version
            ' appears the menu is shown again. When an update exists and is not ignored, the timer
            ' keeps running and repeats the check every interval.
            If ignoreUpdate.Equals(remoteVer) Then
                HasDSUpdate = False
                StopTimer()
            End If
        End If

        ' The timer runs on a pool thread; the menu is changed on the console's own thread.
        DataservForm.Invoke(New MethodInvoker(Sub() DataservForm.mnuUpdateDS.Visible = HasDSUpdate))
    End Sub

    ' ***** Handler to check for the remote version *****
    Public Function GetRemoteVersion() As String
        ' Stays empty if the download returns nothing, which the caller treats the same as a
        ' failure.
        Dim ReturnValue As String = ""
        ' Construct the URL for the version.txt file
        Dim versionUrl = UpdateServerFolder() & "version.txt"
        Try
            Using client As New WebClient()
                ' Download the version.txt content
                ReturnValue = client.DownloadString(versionUrl)
            End Using
        Catch ex As Exception
            AllDataservLog.AddLogItem("Unable to check remote version of software. Update process terminated.", LogItem.DataservEvents.DSUpdateInfoMessage, LogLevel.Info)
            ' Any exception, network or URL, ends here; the caller's IsNullOrEmpty test catches
            ' this Nothing.
            Return Nothing
        End Try
        ' Trim any whitespace or newline characters from the version string
        Return ReturnValue.Trim()
    End Function

    ''' <summary>The update server's folder: /UPDATESERVER: on the command line, else the maker's server.</summary>
    Private Function UpdateServerFolder() As String
        Dim folder As String = Nothing
        ' An UPDATESERVER mapping given with an empty value is treated as absent, so the built-in
        ' folder is used.
        If Not [Global].Args.Mappings.TryGetValue("UPDATESERVER", folder) OrElse folder = "" Then folder = "https://softwareupdate.example/DSE%203.0%20Latest%20Binaries/"
        ' Normalises the ending so file names can be appended directly: "bin", "bin/" and "bin///"
        ' all become "bin/".
        Return folder.TrimEnd("/"c) & "/"
    End Function

    ' ***** Handler to See if software is outdated *****
    Private Function IsOutdated(remoteVersion As String) As Boolean
        ' Version.ToString yields the four-part form, so version.txt must hold the same four-part
        ' text to count as current.
        Dim assemblyVersion = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString()

        ' For simplicity, this just checks if the versions are different, not considering that the remote version could be older.
        Return Not remoteVersion.Equals(assemblyVersion)
    End Function

    ''' <summary>
    ''' Goes through this program's own HTTP listener on the local port rather than writing the
    ''' setting directly; success is judged only by the response containing the confirmation text. A
    ''' failed request throws out of this function to the caller.
    ''' </summary>
    Private Function SetAndSaveEnvironmentItem(name As String, value As String) As Boolean
        Dim c As WebClient = New WebClient
        Dim retVal As String = c.DownloadString(String.Format("http://localhost:{0}/UpdateEnvironmentItem?ITEMNAME={1}&ITEMVALUE={2}", DataservListener.Port, name, value))

        Return retVal.Contains("Environment Updated Successfully")
    End Function

    Public Function IgnoreDSVersionUpdate(version As String) As Boolean
        ' A blank version sends nothing to the listener and only logs an error.
        If String.IsNullOrWhiteSpace(version) Then
            AllDataservLog.AddLogItem("An error occurred while trying to ignore an update. Please contact administrator.", LogItem.DataservEvents.DSUpdateIgnoreAllUpdatesError, LogLevel.Info)
            Return False
        End If
        Dim success As Boolean = SetAndSaveEnvironmentItem("IgnoreUpdates", version)
        Dim ds As LogItem.DataservEvents
        Dim logMessage As String
        ' "All" selects the ignore-all log events; any other string is logged as a single ignored
        ' version.
        If version = "All" Then
            If success Then
                logMessage = "User chose to ignore all updates."
                ds = LogItem.DataservEvents.DSUpdateIgnoreAllUpdates
            Else
                logMessage = "Failed to set IgnoreUpdates environment variable and ignore all updates."
                ds = LogItem.DataservEvents.DSUpdateIgnoreAllUpdatesError
            End If
        Else
            If success Then
                logMessage = $"User chose to ignore version {version}."
                ds = LogItem.DataservEvents.DSUpdateIgnoreCurrentUpdate
            Else
                logMessage = "Failed to set IgnoreUpdates environment variable and ignore current update."
                ds = LogItem.DataservEvents.DSUpdateIgnoreCurrentUpdateError
            End If
        End If
        AllDataservLog.AddLogItem(logMessage, ds, LogLevel.Info)
        Return success
    End Function

    ' ***** Handler to Update Software *****
    Public Function UpdateSoftware() As Boolean
        ' True here means the downloads succeeded and the replacement script was queued, not that
        ' the swap has already finished.
        Dim success As Boolean = StartUpdateProcess() ' My Method to update DS
        If success Then
            ' Clears any ignore setting, so that later checks on the new build are not suppressed
            ' by an old choice.
            SetAndSaveEnvironmentItem("IgnoreUpdates", "")
        End If
        Return success
    End Function

    Private Function StartUpdateProcess() As Boolean

        ' Records the running version next to the executable before anything is replaced.
        WriteCurrentVersionFile()

        ' Both downloads run on separate lines, so the second is tried even when the first fails.
        Dim DSEngine3DownloadOK = DownloadUpdatedExec("AlveZa.exe")
        Dim DSHMIDownloadOK = DownloadUpdatedExec("DataservHMI.exe")
        If Not (DSEngine3DownloadOK And DSHMIDownloadOK) Then
            AllDataservLog.AddLogItem("There was an error downloading one or more of the updated DS Engine and the updated DS HMI binaries.", LogItem.DataservEvents.DSUpdateDownloadUpdatedBinaresError, LogLevel.Info)

            HasDSUpdate = False
            StopTimer()
            Return False
        End If
        ' Runs in the background and returns at once; the script it starts kills this process.
        Task.Run(Sub() RunBatchScript())
        Return True
    End Function

    Private Sub WriteCurrentVersionFile()
        Dim versionFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".version")
        Dim currentVersion As String = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString()
        File.WriteAllText(versionFilePath, currentVersion)
    End Sub

    Private Function DownloadUpdatedExec(executable As String) As Boolean
        ' Staged copies take a "+" prefix; the batch script later renames them into place.
        Dim saveLoc As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "+" & executable)
        ' A staged file left from an earlier attempt counts as downloaded, and its content is not
        ' checked.
        If File.Exists(saveLoc) Then
            Return True
        End If
        Dim downloadLoc = UpdateServerFolder() & executable
        Try
            Using client As New WebClient()
                client.DownloadFile(downloadLoc, saveLoc)
            End Using
        Catch ex As Exception
            AllDataservLog.AddLogItem("Unable to download remote version of software. Update process terminated.", LogItem.DataservEvents.DSUpdateInfoMessage, LogLevel.Info)
        End Try
        ' The result comes from whether the staged file exists, not from whether the download
        ' threw.
        Return File.Exists(saveLoc)
    End Function

    Private Function WriteUpdateBatchScript() As String
        Dim batchFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update_script.bat")
        Dim batchFileContent As String = "@echo off" & vbCrLf
        batchFileContent &= "set ""basePath=" & AppDomain.CurrentDomain.BaseDirectory & """" & vbCrLf

        ' Naming scheme per binary: "-" marks the backup, no prefix the live file, "+" the staged
        ' download.
        batchFileContent &= "set ""backup=%basePath%\-AlveZa.exe" & vbCrLf
        batchFileContent &= "set ""current=%basePath%\AlveZa.exe" & vbCrLf
        batchFileContent &= "set ""staged=%basePath%\+AlveZa.exe" & vbCrLf

        Dim pid As Integer = Process.GetCurrentProcess().Id
        ' This process is killed first so its executable is no longer locked and can be renamed.
        batchFileContent &= "TaskKill /F /pid " & pid & vbCrLf
        ' Order matters: the old backup is removed, live becomes backup, staged becomes live;
        ' without the delete the first rename would fail on the existing name.
        batchFileContent &= "if exist ""%backup%"" del ""%backup%""" & vbCrLf
        batchFileContent &= "ren ""%current%"" -AlveZa.exe" & vbCrLf
        batchFileContent &= "ren ""%staged%"" AlveZa.exe" & vbCrLf

        batchFileContent &= "set ""backup=%basePath%\-DataservHMI.exe" & vbCrLf
        batchFileContent &= "set ""current=%basePath%\DataservHMI.exe" & vbCrLf
        batchFileContent &= "set ""staged=%basePath%\+DataservHMI.exe" & vbCrLf
        ' Each still-running HMI process is killed so DataservHMI.exe can be renamed; exited ones
        ' are skipped.
        For Each hmi As DataservHMIProcess In pHMI
            If Not hmi.Process.HasExited Then
                batchFileContent &= "TaskKill /F /pid " & hmi.Process.Id & vbCrLf
            End If
        Next
        batchFileContent &= "if exist ""%backup%"" del ""%backup%""" & vbCrLf
        batchFileContent &= "ren ""%current%"" -DataservHMI.exe" & vbCrLf
        batchFileContent &= "ren ""%staged%"" DataservHMI.exe" & vbCrLf

        ' Relaunches the program with the same command line and arguments, now pointing at the
        ' swapped-in executable.
        batchFileContent &= Environment.CommandLine & vbCrLf
        batchFileContent &= "exit /b 0"

        File.WriteAllText(batchFilePath, batchFileContent)
        Return batchFilePath
    End Function

    Private Sub RunBatchScript()
        Dim batchFilePath = WriteUpdateBatchScript()
        Dim psi As New ProcessStartInfo()

        ' Change FileName to the batch file path
        psi.FileName = batchFilePath

        ' You should also set the WorkingDirectory to the directory where the batch file resides
        psi.WorkingDirectory = Path.GetDirectoryName(batchFilePath)


        ' Optional: Set the window style to hidden
        psi.WindowStyle = ProcessWindowStyle.Hidden

        ' Shell execution lets the .bat file be started directly and makes the hidden window style
        ' apply.
        psi.UseShellExecute = True

        ' Run the process
        Process.Start(psi)

    End Sub

    Public Sub StopTimer()
        ' Does nothing when AddUpdateTimerHandler has never run.
        If DSUpdateCheckTimer IsNot Nothing Then
            DSUpdateCheckTimer.Stop()
            DSUpdateCheckTimer.Dispose()
        End If
    End Sub


End Module
