' Startup and runtime setup for the main program module. LoadConfiguration reads the configuration
' files into the shared global collections, and StartDataservTimers then starts an FTP server and
' a set of System.Timers timers whose Elapsed handlers do tag parsing, cycle processing, sampling,
' output caching, notifications and state saving on thread-pool threads. StartDataservTimers reads
' the stream-sampling and auto-start counts only once, so those collections must be filled before
' it is called; items added later do not start their timers. Other helpers stop a second instance
' by probing the listen port, offer to move the executable off the Desktop, add a tray icon and
' report the host's IPv4 address.
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports AlveZa.[Global]
Imports AlveZa.Customizations
Imports AlveZa.Notifications
Imports AlveZa.Sampling
Imports AlveZa.Components.Scanning
Imports System.Text
Imports AlveZa.FileTemplate
Imports AlveZa.Components.Tags
Imports AlveZa.Components.ScheduledTasks
Imports AlveZa.Components.Recipes
Imports AlveZa.Components.Compilers
Imports AlveZa.CommandLine
Imports System.Security.Policy
Imports System.Threading
Imports AlveZa.Components.Leakprompts
Imports AlveZa.Components.Cycles
Imports DataservEngineShared

Partial Module modMainProgram



#Region "Dataserv Runtime Initialization"
    ''' <summary>
    ''' Port 21 is the standard FTP control port. The server instance is kept in the shared
    ''' DataservFTP field.
    ''' </summary>
    Private Sub StartDataServFTPServer()
        DataservFTP = New FTPServer(21)
        DataservFTP.StartServer()
    End Sub
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so these handlers can run at the
    ''' same time as each other. An AutoReset timer can also start a new tick while its previous
    ''' tick is still running, if that tick takes longer than the interval.
    ''' </summary>
    Private Sub StartDataservTimers()

        ' Cycle state is saved every 5 seconds (5 * 1000 ms).
        StateTimer = New Timers.Timer
        StateTimer.Interval = 5 * 1000
        AddHandler StateTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf SaveCycleState)
        StateTimer.Start()

        ' Tags are parsed every 200 ms, which is up to five times a second.
        DataservTagTimer = New Timers.Timer
        DataservTagTimer.Interval = 200
        AddHandler DataservTagTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf ParseDataservTags)
        DataservTagTimer.Start()

        CycleTimer = New Timers.Timer
        ' With AutoReset False, ProcessCircuitsAndCycles fires once, 1 second after Start. Any
        ' later run depends on CycleTimer being started again, which this method does not do.
        CycleTimer.AutoReset = False
        CycleTimer.Interval = 1 * 1000
        AddHandler CycleTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf ProcessCircuitsAndCycles)
        CycleTimer.Start()

        ' The sampling timer is created only when stream samplings were loaded before this call.
        ' With zero samplings, DataservSampleTimer is not assigned here and ProcessStreamSamplings
        ' is never scheduled.
        If AllDataservStreamSamplings.Count > 0 Then
            DataservSampleTimer = New Timers.Timer
            DataservSampleTimer.Interval = 200
            AddHandler DataservSampleTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf ProcessStreamSamplings)
            DataservSampleTimer.Start()
        End If

        ' The handler is attached in every case, but the timer starts only when the license is not
        ' LimitedFunctionality. Under that license, a checkpoint is logged and the output cache is
        ' never processed by this timer.
        DataTimer = New Timers.Timer
        DataTimer.Interval = 5 * 1000
        AddHandler DataTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf ProcessOutputCache)
        If eLiveLicenseType = DataservSecurity.SecurityManager.LicenseTypes.LimitedFunctionality Then
            AllDataservLog.AddLogItem("DataTimer Cacher not started because of License Failure.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Else
            DataTimer.Start()
        End If

        ' Notifications are processed once a second.
        DataservNotificationTimer = New Timers.Timer
        DataservNotificationTimer.Interval = 1000
        AddHandler DataservNotificationTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf ProcessNotifications)
        DataservNotificationTimer.Start()


        'TASK: STARTUP Dataserv AutoStart Tasks
        If AllDataservAutoStarts.Count > 0 Then
            ' The auto-start timer is created on a background task after a 30 s delay, so startup
            ' is not blocked. The Is Nothing check keeps a timer that already exists from being
            ' replaced. Any exception inside the task is swallowed, and the auto-start timer is
            ' then simply not running.
            Dim autoStartTask As New Task(Sub()
                                              Try
                                                  System.Threading.Thread.Sleep(30000)
                                                  If DataservAutostartTimer Is Nothing Then
                                                      DataservAutostartTimer = New Timers.Timer
                                                      DataservAutostartTimer.Interval = 2500
                                                      ' After the delay, auto-starts are checked every 2.5
                                                      ' seconds.
                                                      AddHandler DataservAutostartTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf ProcessAutoStarts)
                                                      DataservAutostartTimer.Start()
                                                  End If
                                              Catch ex As Exception
                                              End Try
                                          End Sub)
            autoStartTask.Start()
        End If

        ' The token is passed only to the Task constructor, not to PerformSpotSampling. If the
        ' token is already canceled when Start is called, the task ends as Canceled and the
        ' sampling loop never runs. The time-sampling task below has no token.
        Dim spotSamplingTask As New Task(Sub() PerformSpotSampling(), _CancelationTokenSource.Token)
        spotSamplingTask.Start()

        Dim timeSamplingTask As New Task(Sub() PerformTimeSampling())
        timeSamplingTask.Start()


        'TASK: START Manual Cycle Monitor daemon
        'Detects when a Manual Cycle (as opposed to an Automated Cycle) is STARTED
        'Prompts for Scan Items & initializes the cycle with Scan Data
        modManualCycleMonitor.Initialize()


    End Sub

    Public Function GetIPv4Address() As String
        GetIPv4Address = String.Empty
        Dim strHostName As String
        strHostName = System.Net.Dns.GetHostName()
        Dim hostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strHostName)

        For Each address As System.Net.IPAddress In hostEntry.AddressList
            If address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                GetIPv4Address = address.ToString()
            End If
        Next
    End Function




#End Region


    ''' <summary>
    ''' Puts the form's icon in the notification area. The menu has a Show item wired to ShowHide
    ''' and an Exit item that calls the form's own exit handler with Nothing for sender and
    ''' arguments.
    ''' </summary>
    Private Sub AddTrayIcon()

        myNotifier = New System.Windows.Forms.NotifyIcon
        myNotifier.Icon = DataservForm.Icon.Clone

        Dim cmnuNotifierMenu As New System.Windows.Forms.ContextMenu

        Dim mnuShowHide As New System.Windows.Forms.MenuItem("Show", AddressOf ShowHide)
        mnuShowHide.Name = "mnuShowHide"
        cmnuNotifierMenu.MenuItems.Add(mnuShowHide)

        Dim mnuExit As New System.Windows.Forms.MenuItem("Exit")
        AddHandler mnuExit.Click, Sub()
                                      DataservForm.mnuExit_Click(Nothing, Nothing)
                                  End Sub
        cmnuNotifierMenu.MenuItems.Add(mnuExit)

        myNotifier.ContextMenu = cmnuNotifierMenu
        myNotifier.Visible = True

        ' ClearResources runs once, when the application exits. LogThread runs whenever a thread
        ' that ran a message loop exits.
        AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf ClearResources
        AddHandler System.Windows.Forms.Application.ThreadExit, Sub() LogThread()
    End Sub
    ''' <summary>
    ''' NoInlining and NoOptimization keep this method as its own unoptimized frame.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Private Sub CheckEnginePorts()
        ' A listener already on iListenPort is taken to be another running engine. That engine is
        ' asked over HTTP to launch its HMI, and this process exits with code 0 only if the reply
        ' contains ResponseStatus 1. Any request failure is swallowed and startup continues, as it
        ' also does when the status is anything else.
        Dim ipGlobalProperties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
        Dim tcpListeners() As System.Net.IPEndPoint = ipGlobalProperties.GetActiveTcpListeners()
        Dim iportInUse As Boolean = tcpListeners.Any(Function(listener) listener.Port = iListenPort)
        If iportInUse = True Then

            Try
                Using webClient As New Net.WebClient()
                    Dim response As String = webClient.DownloadString($"http://localhost:{iListenPort}/LaunchHMI?")

                    If response.Contains("<ResponseStatus>1</ResponseStatus>") Then
                        ' Environment.Exit ends the process, so the End statement after it is
                        ' never reached.
                        Environment.Exit(0)
                        End
                    End If
                End Using

            Catch ex As Exception

            End Try


        End If
    End Sub

    ''' <summary>
    ''' The check is case-sensitive and matches "Desktop" anywhere in the executable's full path.
    ''' The hidden AllowDesktopRun.ini marker next to the executable suppresses the prompt.
    ''' Answering No creates that marker, so the question is asked only once per folder.
    ''' </summary>
    Private Sub CheckLaunchDirectory()
        Dim currentPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, System.AppDomain.CurrentDomain.FriendlyName)
        Dim allowDesktopRunPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AllowDesktopRun.ini")
        Dim targetPath As String = Path.Combine("C:\rensanor\DSE 3.0", System.AppDomain.CurrentDomain.FriendlyName)
        If currentPath.IndexOf("Desktop") <> -1 AndAlso File.Exists(allowDesktopRunPath) = False Then

            Dim desktopNoticeResponse As New DataservMessaging.MessageDisplay("AlveZa is being run from the Desktop not a standard install location.",
                                                                                "Existing Configurations will not be used. Do you want to return to using the standard C:\RENSANOR\DSE 3.0 Install Location?", DataservMessaging.Theme.Themes.Caution, DataservMessaging.ButtonType.YesNo)
            If desktopNoticeResponse.DialogResult = DialogResult.Yes Then

                Try
                    ' An executable already present in the install folder is kept as it is and is
                    ' not overwritten by this copy.
                    If File.Exists(targetPath) = False Then
                        Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
                        File.Copy(currentPath, targetPath)
                    End If


                    Dim startInfo As New ProcessStartInfo

                    ' choice with /T 10 and default Y waits 10 seconds without asking the user,
                    ' then Del removes the Desktop copy. The wait lets this process exit and
                    ' release the file first.
                    startInfo.Arguments = String.Format("/C choice /C Y /N /D Y /T 10 & Del ""{0}"" ", currentPath)
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden
                    startInfo.CreateNoWindow = True
                    startInfo.FileName = "cmd.exe"
                    Process.Start(startInfo)
                    startInfo = New ProcessStartInfo

                    ' The second hidden shell waits 30 seconds before starting the installed copy.
                    ' By then the delete above has run and this process has exited.
                    startInfo.Arguments = String.Format("/C choice /C Y /N /D Y /T 30 & ""{0}"" ", targetPath)
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden
                    startInfo.CreateNoWindow = True
                    startInfo.FileName = "cmd.exe"
                    Process.Start(startInfo)

                    ' Exit happens right away, well before either delay ends, so the running file
                    ' is no longer locked when Del runs.
                    Environment.Exit(0)
                Catch ex As Exception
                    ' If the copy or a launch fails, the error dialog is shown and startup
                    ' continues from the Desktop location.
                    Dim errorMessage As New DataservMessaging.MessageDisplay($"Error Resetting Launch Configuration {ex.Message}", "Confirm AlveZa.exe is in 'C:\rensanor\DSE 3.0', and Create Shortcut.", DataservMessaging.Theme.Themes.Error, DataservMessaging.ButtonType.Okay)
                End Try
            Else
                Try
                    ' The marker is an empty file; only its existence is checked. OR-ing in Hidden
                    ' keeps the file's other attributes.
                    Dim allowDesktopRunStream As StreamWriter = File.CreateText(allowDesktopRunPath)
                    allowDesktopRunStream.Close()
                    File.SetAttributes(allowDesktopRunPath, File.GetAttributes(allowDesktopRunPath) Or FileAttributes.Hidden)
                Catch ex As Exception
                End Try

            End If

        End If



    End Sub

    ''' <summary>
    ''' Each loader runs in its own Try, so a failure is logged and the later loaders still run, in
    ''' the order written. A failed loader leaves its collection as it was. The special tags are
    ''' added last, after every other loader has run.
    ''' </summary>
    Private Sub LoadConfiguration()

        'TASK: LOAD Dataserv Configuration Directory
        Try
            ' If creating any folder or Notes.xml throws, the rest of this block is skipped. The
            ' logged message names the configuration path even when the documentation folder or
            ' the notes file was the step that failed.
            If Directory.Exists(Configuration.ConfigurationDataPath) = False Then
                AllDataservLog.AddLogItem("Attempting to create configuration data path '" & Configuration.ConfigurationDataPath & "'", LogItem.DataservEvents.FileOperationAttempted, LogLevel.Info)
                Directory.CreateDirectory(Configuration.ConfigurationDataPath)
                AllDataservLog.AddLogItem("Successfully created configuration data path '" & Configuration.ConfigurationDataPath & "'", LogItem.DataservEvents.FileOperationCompleted, LogLevel.Info)
            End If
            Dim documentationDataPath As String = IO.Path.Combine(Configuration.ConfigurationDataPath, "Documentation")
            If Directory.Exists(documentationDataPath) = False Then
                AllDataservLog.AddLogItem("Attempting to create Documentation data path '" & documentationDataPath & "'", LogItem.DataservEvents.FileOperationAttempted, LogLevel.Info)
                Directory.CreateDirectory(documentationDataPath)
                AllDataservLog.AddLogItem("Successfully created Documentation data path '" & documentationDataPath & "'", LogItem.DataservEvents.FileOperationCompleted, LogLevel.Info)
            End If
            If File.Exists(IO.Path.Combine(documentationDataPath, "Notes.xml")) = False Then
                Dim newNotesFileName As String = IO.Path.Combine(documentationDataPath, "Notes.xml")
                AllDataservLog.AddLogItem("Attempting to create Notes.xml file '" & newNotesFileName & "'", LogItem.DataservEvents.FileOperationAttempted, LogLevel.Info)
                ' The dataset gets the Notes schema but no rows. Writing it out creates a
                ' Notes.xml that contains no notes.
                With New DataSet
                    .ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""NewDataSet"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Notes"">          <xs:complexType>            <xs:sequence>              <xs:element name=""FileName"" type=""xs:string"" />              <xs:element name=""Note"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
                    .WriteXml(newNotesFileName)
                End With
                AllDataservLog.AddLogItem("Successfully created Notes.xml file '" & newNotesFileName & "'", LogItem.DataservEvents.FileOperationCompleted, LogLevel.Info)
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to create designated configuration data path '" & Configuration.ConfigurationDataPath & "'", LogItem.DataservEvents.FileOperationFailed,
                                      ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD DataservEnvironment
        Try
            LoadEnvironment()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Environment", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv AUTO-STARTs
        Try
            LoadAutoStarts()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Auto-Starts", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv PLCs
        Try
            LoadPLCs()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading PLCs", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Inficons
        Try
            LoadInficons()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Inficons", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Tags
        Try
            LoadTags()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Tags", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        Try
            AddHandler AllDataservTaglist.TaglistSaveRequestEvent, Sub()
                                                                       Try
                                                                       Catch ex As Exception

                                                                       End Try

                                                                   End Sub
        Catch ex As Exception

        End Try

        'TASK: LOAD Dataserv Modbus Devices
        Try
            ' CreateModbusTaggroup shares this Try, so it is skipped when LoadModbus throws.
            LoadModbus()
            CreateModbusTaggroup()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Modbus Devices", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Tables
        Try
            LoadTables()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Tables", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Sister Systems
        Try
            LoadSisterSystems()

        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Sister Systems", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Table Relations
        Try
            LoadTableRelations()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Table Relations", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD FILE TEMPLATES
        Try
            LoadFileTemplates()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading File Templates", LogItem.DataservEvents.LoadFileTemplatesFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Cycles
        Try
            LoadCycles()


        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Cycles", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try



        'TASK: LOAD Dataserv Lookups
        Try
            LoadLookups()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Lookups", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Recipes
        Try
            LoadRecipes()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error Loading Recipes", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv ScanItems
        Try
            ' If LoadScanItems throws, the assignment never happens and
            ' AllDataservScanItems_Reference keeps its previous value.
            AllDataservScanItems_Reference = LoadScanItems()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error Loading Scan Items", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv MANUAL OPERATIONS
        Try
            LoadManualOperations()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Sequences of Operation", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv FLOWMETERS
        Try
            LoadFlowmeters()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Flowmeters", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try


        'TASK: LOAD Dataserv Stream Samplings

        Try
            LoadStreamSamplings()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Stream Samplings", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Print Layouts
        Try
            LoadPrintLayouts()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Print Layouts", LogItem.DataservEvents.LoadPrintLayoutsFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Print Mappings
        Try
            LoadPrintMappings()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Print Mappings", LogItem.DataservEvents.LoadPrintMappingsFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Print Links
        Try
            LoadPrintLinks()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Print Links", LogItem.DataservEvents.LoadPrintMappingsFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Key Components
        Try
            LoadKeyComponents()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Key Components", LogItem.DataservEvents.KeyComponentLoadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        'TASK: LOAD Dataserv Scheduled Tasks
        Try
            LoadScheduledTasks()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Scheduled Tasks", LogItem.DataservEvents.LoadScheduledTasksFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Leak Prompts
        Try
            LoadLeakPrompts()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading Leak Prompts", LogItem.DataservEvents.LoadScheduledTasksFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: LOAD Dataserv Table Annotations
        Try
            LoadTableAnnotations()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error loading TableAnnotations", LogItem.DataservEvents.LoadScheduledTasksFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'TASK: ADD Dataserv Special Tags
        Try
            ' These three calls share one Try, so an exception in an earlier call skips the later
            ' ones. The logged message mentions only completion status tags, whichever call
            ' failed.
            AddSpecialTags()
            AddCompletionStatusTagsToTaglist()
            AddScanItemHistoryTagstoTaglist()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error adding completion status tags to taglist.", LogItem.DataservEvents.LoadScheduledTasksFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try


    End Sub

    ''' <summary>
    ''' The schema is loaded first so the LEAKPROMPT table and its string columns exist even when
    ''' the file is new or empty. Exceptions are not caught here; they reach LoadConfiguration,
    ''' which logs them.
    ''' </summary>
    Private Sub LoadLeakPrompts()
        Dim leakPromptData As New DataSet
        leakPromptData.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""LEAKLOCATIONS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LEAKPROMPT"">          <xs:complexType>            <xs:sequence>              <xs:element name=""PROMPTNAME"" type=""xs:string"" />              <xs:element name=""CIRCUIT"" type=""xs:string"" />              <xs:element name=""TRIGGERTAG"" type=""xs:string"" />              <xs:element name=""TRIGGERVALUE"" type=""xs:string"" />              <xs:element name=""RESPONSETAG"" type=""xs:string"" />              <xs:element name=""RESPONSEVALUE"" type=""xs:string"" />              <xs:element name=""LOCATION_LOOKUPLIST"" type=""xs:string"" />              <xs:element name=""DESCRIPTION_LOOKUPLIST"" type=""xs:string"" />              <xs:element name=""BASE64IMAGE"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Dim leakPromptFileName As String = IO.Path.Combine(Configuration.ConfigurationDataPath, Files.LEAKPROMPT)
        ' A missing file is created from the empty dataset and then read back, so the first run
        ' yields zero prompts and does not fail.
        If File.Exists(leakPromptFileName) = False Then leakPromptData.WriteXml(leakPromptFileName)
        leakPromptData.ReadXml(leakPromptFileName)
        ' Each LEAKPROMPT row becomes one LeakPrompt, appended to the shared list. Nothing is
        ' cleared first, so calling this twice adds every prompt twice.
        For Each leakPromptRow As DataRow In leakPromptData.Tables("LEAKPROMPT").Rows
            AllDataservLeakPrompts.Add(New DataservCycle.LeakPrompt(leakPromptRow))
        Next
    End Sub


End Module
