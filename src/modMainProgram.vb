' Holds the engine's process-wide state as shared module fields (PLCs, tags, cycles, clients,
' requests, databases and other configured items) and runs startup work the first time the module
' is touched. The module constructor applies a listen-port override and starts logging and request
' handling. It can also extract and launch a local update server and a default HTTP page service,
' loads video trigger pairs, and hands the shared tag list to UI and lookup components.
' GetEngineContext passes these same shared instances to plugins in a context object. Other
' helpers log network and PLC MAC details and read early conditional scan names from the scanner
' configuration.
#Region " Imports "

Imports System.IO
Imports System.Net

Imports DataservAdministration
Imports DataservComponents.Engine.CriticalConfiguration
Imports DataservData
Imports DataservComponents.SnifferTests
Imports DataservKeyComponent
Imports DataservNeighborhood
Imports DataservNotification
Imports DataservPLC
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags
Imports DataservComponents
Imports DataservComponents.CustomerComponents
Imports DataservTag
Imports DataservLookup
Imports DataservCycle
Imports DataservSampling
Imports DataservGraphics
Imports DataservScheduledTasks
Imports DataservFileTemplate
Imports AlveZa.Global

#End Region

Partial Public Module modMainProgram

	''' <summary>
	''' Evaluated once, when the module's fields are initialized, so it marks module start rather
	''' than the moment any later startup step finishes.
	''' </summary>
	Public StartTime As Date = Now
	''' <summary>
	''' Assigning Nothing to a Date gives its default value (the minimum date), so both timestamps
	''' read as that value until set.
	''' </summary>
	Private _LastParseDataservTagsStart As Date = Nothing
	Private _LastParseDataservTagsStop As Date = Nothing
    Private _ParseDataservTagsMonitorState As Tag
    Private _CancelationTokenSource As New System.Threading.CancellationTokenSource
    Public objIDLookup_Lock As New Object
	Public BrinenexSnifferXml As New DataSet
	''' <summary>
	''' Parallel to VideoTriggerValues: LoadVideoTriggers appends to both lists in the same step, so
	''' index i in one belongs to index i in the other and the counts always match.
	''' </summary>
	Public VideoTriggerTags As New List(Of String)
	Public VideoTriggerValues As New List(Of String)
    Public Capture As DataservComponents.Video.ScreenCapture
	Public pHMI As New DataservHMIProcessCollection
    Public AllDataservSisterSystems As New NotifiableCollection(Of DataservSystem)

    Public AllDataservNotifications As New RestrictedCollection(Of DataservCycle.Notification)

	Public AllDataservManualOperations As New SequenceCollection
	Public AllDataservClients As New ClientCollection
	Public AllDataservRequests As New RequestCollection
	Public AllDataservCycles As New CycleCollection

	Public AllRunningCycles As New CycleCollection

	Public AllDataservPLCs As New PLCCollection
	Public AllDataservTaglist As New TagList
	Public AllDataservEnvironmentItems As New DataservEnvironmentItemCollection
	Public AllDataservFlowmeters As New DataservPLC.Transport.FlowmeterCollection
	Public AllDataservModDevices As New List(Of DataservPLC.Transport.Modbus.ModbusDevice)
	''' <summary>
	''' Built in a field initializer, so the configuration data path must already be usable when the
	''' module first initializes, before Sub New runs.
	''' </summary>
	Public AllDataservSnifferTests As New DataservComponents.SnifferTests.Data.SnifferTestDiskRepo([Global].Configuration.ConfigurationDataPath & "/SnifferTests.xml")
	Public GbipDeviceCollection As New DataservPLC.Device.GbipDeviceCollection
	''' <summary>
	''' Stays Nothing until Sub New assigns the shared log instance, so nothing in this module may
	''' log earlier than that.
	''' </summary>
	Public AllDataservLog As Log
	''' <summary>
	''' Has no initializer here, so GetEngineContext passes Nothing for it unless it was assigned
	''' before the context is built.
	''' </summary>
	Public AllDataservScanItems_Reference As ScanItemCollection

	Public AllDataservTables As New TableCollection
	Public AllDataservTableRelations As New RelationCollection

	Public AllDataservCommandLines As New Global.DataservCommandLine.CommandLineCollection
	Public AllDataservStreamSamplings As New DataservSampleCollection
	Public AllDataservPrintMappings As New DataservPrintMapping_Collection
	Public AllDataservPrintLayouts As New DataservPrintLayout_Collection
	Public AllDataservPrintLinks As New DataservPrintLink_Collection

	Public AllDataservScheduledTasks As New ScheduledTaskCollection
	Public AllDataservFileTemplates As New FileTemplateCollection

	Public AllDataservAutoStarts As New AutoStartCollection

	Private _AutoStartProcessLock As New Object

	Public AllDataservLeakPrompts As New LeakPromptCollection
	Public AllDataservTableAnnotations As New TableAnnotationCollection

	Public AllSecuritySessions As New DataservSecurity.SecuritySessionCollection

	Public DataservSystemDatabase As DataservDatabase

	Public AllDataservDatabases As New DataservDatabaseCollection

	Public AllDataservRecipes As New RecipeCollection

	Public AllDataservLookups As New LookupListCollection
    Public AllDataservPromptRequests As New PromptRequestCollection

    Public AllDataservKeyComponentModels As New ObjectModel.ObservableCollection(Of KeyComponentModel)

	''' <summary>
	''' Boolean is a value type, so GetEngineContext copies its current value; turning it on later
	''' does not change a context that already exists.
	''' </summary>
	Public IsVerboseLogging As Boolean = False

	Public RequestLock As New Object

	Private SecurityManager As DataservSecurity.SecurityManager

	Private CustomizationHandler As DataservCustomizations.CustomizationHandler

	Private MailHandler As DataservNotification.DataservMailManager
	Public NotificationHandler As DataservNotificationNestedHandler

	''' <summary>
	''' Default engine port, replaced in Sub New when the LISTENPORT argument is present;
	''' StartAutoDiscovery advertises whatever value it holds at that time.
	''' </summary>
	Public iListenPort As Integer = 19336
	Public Hypot As DataservCustomizations.Galradex.HypotTester
	Public AllDataservConfigurationIssues As New CriticalConfigurationCollection
	Public DataservListener As Listener
	Public DataservFTP As FTPServer
    Public DummyClient As AlveZa.Components.Communications.Client

	Public eLiveLicenseType As DataservSecurity.SecurityManager.LicenseTypes
	Public eLiveLicenseLevels As Integer
	Public CanGenerateScreen As Boolean = True
	''' <summary>
	''' Group 1 captures the group prefix up to the first "::TAG", because the lazy quantifier stops
	''' there; for "taggroup::Line1::TAG::Pressure" it captures "taggroup::Line1", and case is
	''' ignored.
	''' </summary>
	Public TagGroupRegEx As New System.Text.RegularExpressions.Regex("(TAGGROUP::.*?)::TAG", Text.RegularExpressions.RegexOptions.IgnoreCase Or
					  Text.RegularExpressions.RegexOptions.Compiled)

    Private AllDataservSampleTimers As New SampleTimerCollection

    Friend DiscoveryBeacon As DataservAutoDiscovery.Beacon


    Public PerformanceMonitor As DataservComponents.Performance.PerformanceMonitor

    Friend pageService As HttpPageService
    Dim hitTag = ""
    Dim bCreate As Boolean = True
    Dim _plcMonitorLock As New Object
    ''' <summary>
    ''' ASCII bytes of the refusal text, with the length computed once so a sender can reuse both
    ''' without re-encoding.
    ''' </summary>
    Private ReadOnly CONNECTION_REFUSED As Byte() = System.Text.Encoding.ASCII.GetBytes("Cannot accept a connection right now.")
    Private ReadOnly CONNECTION_REFUSED_LENGTH As Integer = CONNECTION_REFUSED.Length

    ''' <summary>
    ''' Module constructor: runs once, on first use of any member of the module, after the field
    ''' initializers above.
    ''' </summary>
    Sub New()
        ' Applied before any other startup step can read the port; a non-numeric value makes
        ' Integer.Parse throw, and because it is outside a Try, module initialization then fails.
        If [Global].Args.Mappings.ContainsKey("LISTENPORT") Then iListenPort = Integer.Parse([Global].Args.Mappings("LISTENPORT"))
        CheckEnginePorts()
        CheckLaunchDirectory()
        Try
            ' Failures here are swallowed so analytics problems never stop the engine from
            ' starting.
            DataservAnalytics.Analytics.Instance.Start("YOUR_ANALYTICS_KEY")
        Catch ex As Exception
        End Try
        Splash = New DataservComponents.Splash.SplashScreen
        ' The log must be obtained before the handler is attached; after that, each logging
        ' failure is broadcast to clients through LogHandlerNotify.
        AllDataservLog = Log.GetInstance()
        AddHandler AllDataservLog.LogHandler, AddressOf LogHandlerNotify
        ' Each request added to the shared collection is handed to RequestController as it
        ' arrives.
        AddHandler AllDataservRequests.RequestAdded, AddressOf RequestController.RequestAdded
        ' ExtractInternals runs first so StartUpdateServer launches the freshly written
        ' executable; the NOLOCALUPDATE argument skips both, and any exception is ignored.
        If Not [Global].Args.Mappings.ContainsKey("NOLOCALUPDATE") Then
            Try
                ExtractInternals()
                StartUpdateServer()
            Catch ex As Exception
            End Try
        End If
        If Not [Global].Args.Mappings.ContainsKey("NODEFAULTPAGE") Then
            Try
                ' Serves on port 80 unless NODEFAULTPAGE is given; if construction throws,
                ' pageService stays Nothing and startup continues.
                pageService = New HttpPageService(80)
            Catch ex As Exception
            End Try
        End If
        LoadVideoTriggers()
        ' The same tag list instance is shared with the text box and the ID lookups, so tags added
        ' later are visible to both.
        AlveZa.Controls.AutoFillTextBox.DataservTags = AllDataservTaglist
        AdministrationIDLookups.DataservTagList = AllDataservTaglist
        PerformanceMonitor = New DataservComponents.Performance.PerformanceMonitor
        Try
            ' Any exception from the sleep prevention step is ignored so startup can finish.
            PreventSystemSleep()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns a logging exception into one broadcast text, e.g. "Logging Issue Detected: Access
    ''' denied" for a message of "Access denied".
    ''' </summary>
    Private Sub LogHandlerNotify(ByVal sender As Object, ex As System.Exception)
        NotifyAllClients(String.Format("Logging Issue Detected: {0}", ex.Message))
    End Sub

    ''' <summary>
    ''' Advertises the engine under the "Dataserv3" name with the current listen port, and the
    ''' beacon text carries the host name, e.g. "Dataserv Engine on PLANT01".
    ''' </summary>
    Private Sub StartAutoDiscovery()
        DiscoveryBeacon = New DataservAutoDiscovery.Beacon("Dataserv3", iListenPort)
        DiscoveryBeacon.BeaconData = "Dataserv Engine on " & System.Net.Dns.GetHostName
        DiscoveryBeacon.Start()
    End Sub

    ''' <summary>
    ''' A failure to collect network details is logged as a generic error at Info level instead of
    ''' being thrown to the caller.
    ''' </summary>
    Private Sub LogNetworkInfo()
        Try
            Dim str = [Global].Functions.GetNetworkInfo
            AllDataservLog.AddLogItem(str, LogItem.DataservEvents.Startup, LogLevel.Info)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error Retrieving Network Info.", LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' MAC lookups run on a background task so the caller is not blocked; every exception inside
    ''' the task is swallowed, so a failure simply produces no log entry.
    ''' </summary>
    Private Sub LogPLCARPRequest()
        Try
            Task.Factory.StartNew(Sub()
                                      Try
                                          Dim arpRecords As New Dictionary(Of String, String)
                                          ' Get all mac addresses
                                          For Each plcItem As PLC In AllDataservPLCs
                                              ' PLCs sharing one IP address are looked up only
                                              ' once, because the dictionary is keyed by address.
                                              If Not arpRecords.ContainsKey(plcItem.IPAddress) Then
                                                  Dim arp = [Global].Functions.GetMAC(plcItem.IPAddress)
                                                  arpRecords.Add(plcItem.IPAddress, arp)
                                              End If
                                          Next

                                          ' Entries are joined with ";" and each ends with two
                                          ' newlines, so two PLCs log as "PLC @ 'a' with MAC 'x'"
                                          ' plus two newlines, then ";", then the second entry.
                                          AllDataservLog.AddLogItem(String.Join(";", arpRecords.Select(Function(x) String.Format("PLC @ '{0}' with MAC '{1}'{2}{3}", x.Key, x.Value, vbNewLine, vbNewLine))),
                                                                    LogItem.DataservEvents.Startup,
                                                                    LogLevel.Info)
                                      Catch ex As Exception

                                      End Try
                                  End Sub)
        Catch ex As Exception

        End Try
    End Sub


#Region " START - COMMUNICATIONS "


#End Region


#Region " All "

    ''' <summary>
    ''' Does nothing if a process with that name is already running or the executable is absent.
    ''' </summary>
    Private Sub StartUpdateServer()
        If Process.GetProcessesByName("LocalUpdateServer").Length = 0 Then
            If File.Exists("C:\rensanor\LocalUpdateServer.exe") Then
                ' The batch file is written only when missing, so an existing one is never
                ' overwritten.
                If Not File.Exists("C:\rensanor\LocalUpdateServer.bat") Then
                    File.WriteAllText("C:\rensanor\LocalUpdateServer.bat", "start C:\rensanor\LocalUpdateServer.exe")
                End If
                ' Launched through the batch file, whose "start" command runs the executable as
                ' its own process.
                Process.Start("C:\rensanor\LocalUpdateServer.bat")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SHA-1 digest encoded as Base64; ExtractInternals compares two of these strings to tell
    ''' whether the embedded and on-disk executables differ.
    ''' </summary>
    Private Function Hash(ByVal array As Byte()) As String
        Using s1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
            Return Convert.ToBase64String(s1.ComputeHash(array))
        End Using
    End Function

    ''' <summary>
    ''' Builds a new context on each call, holding the references and values the module fields have
    ''' at that moment; a field still Nothing at call time (listener, FTP server, security manager)
    ''' stays Nothing in that context.
    ''' </summary>
    Public Function GetEngineContext() As DataservPlugin.EngineContext
        Dim context As New DataservPlugin.EngineContext

        context.Capture = modMainProgram.Capture
        context.CustomizationHandler = CustomizationHandler
        context.DataservAutoStarts = AllDataservAutoStarts
        context.DataservClients = AllDataservClients
        context.DataservCycles = AllDataservCycles
        context.DataservDatabases = AllDataservDatabases
        context.DataservEnvironmentItems = AllDataservEnvironmentItems
        context.DataservFTP = DataservFTP
        context.DataservFlowmeters = AllDataservFlowmeters
        context.DataservKeyComponentModels = AllDataservKeyComponentModels
        context.DataservLeakPrompts = AllDataservLeakPrompts
        context.DataservListener = DataservListener
        context.DataservLookups = AllDataservLookups
        context.DataservManualOperations = AllDataservManualOperations
        context.DataservModDevices = AllDataservModDevices
        context.DataservNotifications = AllDataservNotifications
        context.DataservPLCs = AllDataservPLCs
        context.DataservPromptRequests = AllDataservPromptRequests
        context.DataservRecipes = AllDataservRecipes
        context.DataservRequests = AllDataservRequests
        context.DataservScanItems = AllDataservScanItems_Reference
        context.DataservSisterSystems = AllDataservSisterSystems
        context.DataservStreamSamplings = AllDataservStreamSamplings
        context.DataservSystemDatabase = DataservSystemDatabase
        context.GbipDevices = GbipDeviceCollection
        context.Log = AllDataservLog
        context.IsVerboseLogging = IsVerboseLogging
        context.DataservTableRelations = AllDataservTableRelations
        context.DataservTables = AllDataservTables
        context.DataservTaglist = AllDataservTaglist
        context.MailHandler = MailHandler
        context.NotificationHandler = NotificationHandler
        context.PerformanceMonitor = PerformanceMonitor
        context.RunningCycles = AllRunningCycles
        context.SecurityManager = SecurityManager
        context.SecuritySessions = AllSecuritySessions
        context.RegularExpression = New RegularExpressionInterface
        context.DummyClient = DummyClient
        context.SnifferTestRepo = AllDataservSnifferTests

        ' Gives plugins delegates to engine routines, so they can call them without referencing
        ' these modules directly.
        context.Methods = New DataservPlugin.EngineMethods With {.GetPMFilePathByModel = AddressOf AdministrationIDLookups.GetPMFilePathByModel,
            .GetPMFileBytes = AddressOf AdministrationIDLookups.GetPMFileBytesByPath,
            .CompileOPMDownload = AddressOf modEngineCustomizations.CompileOPMDownload,
            .BeginRP1210Monitoring = AddressOf modEngineCustomizations_RP1210.BeginRP1210Monitoring,
            .CloseRequested = AddressOf modEngineCustomizations_RP1210.CloseRequested,
            .StartStraightCANMonitoring = AddressOf modEngineCustomizations.StartStraightCanMonitoring,
            .StopStraightCANMonitoring = AddressOf modEngineCustomizations.StopStraightCanMonitoring,
            .BeginModulation = AddressOf DataservCustomizations.PCAN_Basic.PCANBasic_Implementation_Workhorse.BeginModulation,
            .StopModulation = AddressOf DataservCustomizations.PCAN_Basic.PCANBasic_Implementation_Workhorse.StopModulation,
            .ShowUserPrompt = AddressOf modResponse.PromptForUserInput,
            .IssueOperationRequest = AddressOf IssueOperationRequest,
            .PlaySoundFromFile = AddressOf IssueSoundFromFile,
            .RequestWorkOrderOpen = AddressOf ModWorkOrder.RequestWorkOrderOpen}
        Return context
    End Function

    ''' <summary>
    ''' Fills the video trigger lists from Video.xml in the configuration folder, creating the
    ''' videos folder and an empty trigger file when missing.
    ''' </summary>
    Private Sub LoadVideoTriggers()
        Dim vDirectory As New DirectoryInfo("C:\\rensanor\\DSE 3.0\\videos\\")
        Dim triggerXml As New DataSet
        If Not vDirectory.Exists Then
            vDirectory.Create()
        End If
        ' The schema fixes the Triggers/Trigger/Tag/Val layout, so the Trigger table and its
        ' columns exist even when the file holds no rows.
        triggerXml.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""UTF-8""?>" &
									  "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" elementFormDefault=""qualified"" attributeFormDefault=""unqualified"">" &
									  "          <!-- XML Schema Generated from XML Document on Fri Jun 23 2017 10:03:50 GMT-0400 (Eastern Daylight Time) -->" &
									  "          <!-- with XmlGrid.net Free Online Service http://xmlgrid.net -->" &
									  "       <xs:element name=""Triggers"">" &
									  "              <xs:complexType>" &
									  "                     <xs:sequence>" &
									  "                            <xs:element name=""Trigger"">" &
									  "                                   <xs:complexType>" &
									  "                                          <xs:sequence>" &
									  "                                                 <xs:element name=""Tag""></xs:element>" &
									  "                                                 <xs:element name=""Val""></xs:element>" &
									  "                                             </xs:sequence>" &
									  "                                      </xs:complexType>" &
									  "                               </xs:element>" &
									  "                        </xs:sequence>" &
									  "                 </xs:complexType>" &
									  "          </xs:element>" &
									  "   </xs:schema>"))
        Try
            ' A missing file is first created from the empty schema-only data set so the following
            ' read succeeds.
            If Not File.Exists(Path.Combine([Global].Configuration.ConfigurationDataPath, "Video.xml")) Then triggerXml.WriteXml([Global].Configuration.ConfigurationDataPath + "Video.xml")
            triggerXml.ReadXml([Global].Configuration.ConfigurationDataPath + "Video.xml")

        Catch ex As Exception
            ' If reading fails, the file is rewritten from whatever the data set holds, replacing
            ' the unreadable content.
            triggerXml.WriteXml([Global].Configuration.ConfigurationDataPath + "Video.xml")
        End Try
        ' Rows are appended without clearing the lists first, so each call adds its entries again.
        For tableIdx As Integer = 0 To triggerXml.Tables("Trigger").Rows.Count - 1
            Dim row = triggerXml.Tables("Trigger").Rows(tableIdx)
            ' TryCast yields Nothing for a missing (DBNull) value, so a trigger lacking Tag or Val
            ' still adds one entry to each list and keeps them aligned.
            Dim trigTag = TryCast(row("Tag"), String)
            Dim trigVal = TryCast(row("Val"), String)
            VideoTriggerTags.Add(trigTag)
            VideoTriggerValues.Add(trigVal)
        Next
    End Sub

    ''' <summary>
    ''' Declares the Windows kernel32 call that reports the thread's need for the system or display
    ''' to stay awake; EXECUTION_STATE supplies the flag values.
    ''' </summary>
    Public Declare Auto Function SetThreadExecutionState Lib "kernel32.dll" (
ByVal esFlags As EXECUTION_STATE) As EXECUTION_STATE




    ''' <summary>
    ''' Keeps the on-disk update server in step with the copy embedded in the program's resources.
    ''' </summary>
    Private Sub ExtractInternals()
        Try
            Dim localUpdateServerExists = System.IO.File.Exists("C:\rensanor\LocalUpdateServer.exe")
            Dim mine = My.Resources.Resources.LocalUpdateServer
            ' With no file yet, the directory is created first, because WriteAllBytes does not
            ' create missing folders.
            If Not localUpdateServerExists Then
                System.IO.Directory.CreateDirectory("C:\rensanor\")
                IO.File.WriteAllBytes("C:\rensanor\LocalUpdateServer.exe", mine)
            ElseIf Hash(mine) <> Hash(IO.File.ReadAllBytes("C:\rensanor\LocalUpdateServer.exe")) Then
                If Process.GetProcessesByName("LocalUpdateServer").Length = 0 Then
                    IO.File.WriteAllBytes("C:\rensanor\LocalUpdateServer.exe", mine)
                End If
            End If
        Catch ex As Exception
            ' Failures are only written to the console; startup continues either way.
            Console.WriteLine("UNABLE TO CREATE LocalUpdateServer!")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the names of scanner items whose Type is Conditional_Incoming and whose EarlyScan
    ''' flag is true, or Nothing when ScannerConfig.xml does not exist.
    ''' </summary>
    Public Function GetEarlyConditionalScans() As String()
        Dim scannerConfig As New DataSet()
        ' Loading the schema first types EarlyScan as a boolean with a false default, so the
        ' filter below compares real boolean values and items without the element count as false.
        scannerConfig.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
                                                         "  <xs:element name=""SCANNERCONFIG"">" &
                                                         "    <xs:complexType>" &
                                                         "      <xs:sequence>" &
                                                         "        <xs:element maxOccurs=""unbounded"" name=""ScanItem"">" &
                                                         "          <xs:complexType>" &
                                                         "            <xs:sequence>" &
                                                         "              <xs:element name=""Name"" type=""xs:string"" />" &
                                                         "              <xs:element name=""Display"" default="""" type=""xs:string"" />" &
                                                         "              <xs:element name=""Type"" type=""xs:string"" />" &
                                                         "              <xs:element name=""SubstringType"" minOccurs=""0"" type=""xs:int""/>" &
                                                         "              <xs:element name=""BranchConditional"" minOccurs=""0"" type=""xs:string""/>" &
                                                         "              <xs:element name=""Source"" />" &
                                                         "              <xs:element name=""Start"" type=""xs:string"" />" &
                                                         "              <xs:element name=""Stop"" />" &
                                                         "              <xs:element name=""Length"" />" &
                                                         "              <xs:element name=""ShowManual"" type=""xs:boolean"" />" &
                                                         "              <xs:element name=""EarlyScan"" type=""xs:boolean"" default=""false"" />" &
                                                         "              <xs:element minOccurs=""0"" name=""Validation"">" &
                                                         "                <xs:complexType>" &
                                                         "                  <xs:sequence>" &
                                                         "                    <xs:element name=""Rule"" type=""xs:string"" />" &
                                                         "                    <xs:element name=""Action"" type=""xs:int"" />" &
                                                         "                  </xs:sequence>" &
                                                         "                </xs:complexType>" &
                                                         "              </xs:element>" &
                                                         "            </xs:sequence>" &
                                                         "          </xs:complexType>" &
                                                         "        </xs:element>" &
                                                         "      </xs:sequence>" &
                                                         "    </xs:complexType>" &
                                                         "  </xs:element>" &
                                                         "</xs:schema>"))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath + "ScannerConfig.xml") Then
            scannerConfig.ReadXml([Global].Configuration.ConfigurationDataPath + "ScannerConfig.xml")
            ' E.g. items A (Conditional_Incoming, true), B (Conditional_Incoming, false) and C
            ' (another type, true) yield only A; a file with no ScanItem rows gives an empty
            ' array.
            Dim extract = scannerConfig.Tables("ScanItem").Select("Type='Conditional_Incoming' AND EarlyScan='True'")
            Return extract.Select(Function(dr) dr("Name").ToString).ToArray
        Else
            ' Callers must check for Nothing here, since a missing file does not produce an empty
            ' array.
            Return Nothing
        End If
    End Function

#End Region


End Module
