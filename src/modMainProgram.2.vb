' Startup for the engine process: Main sets logging, checks the licence and then calls
' StartEngine, which builds the shared engine state before the Windows Forms message loop starts.
' StartEngine runs in a fixed order: file checks, a hidden console form and tray icon,
' configuration loading, the network listener, language and security setup, and optional
' customization features. After that it adds any missing environment items to Environment.xml,
' then loads mail, plugin, backup and device settings. Most steps sit in their own Try block, so a
' failure is logged or ignored and startup goes on. Only a refused licence or a busy listen port
' stops the process.
Imports System.Threading
Imports System.Reflection
Imports DataservCommandLine
Imports AlveZa.Redirect
Imports DataservEngineerTools
Imports DataservEnvironment
Imports DataservImport
Imports DataservAnalytics
Imports DataservComponents.Backup
Imports DataservPlugin
Imports DataservSecurity
Imports DataservData
Imports DataservGlobal
Imports DataservNotification
Imports DataservSampling
Imports DataservGraphics
Imports DataservScheduledTasks
Imports DataservFileTemplate
Imports DataservLookup
Imports DataservKeyComponent
Imports DataservAutoDiscovery
Imports DataservDesktopStream
Imports DataservWatchdog
Imports DataservTranslation
Imports DataservOptionCodes
Imports DataservAdministration

Partial Public Module modMainProgram

    ''' <summary>
    ''' Entry point on a single-threaded apartment thread, as Windows Forms needs. Any exception
    ''' from startup is logged with the LoadConfigFailed event. The Finally flushes the log on every
    ''' path that returns normally or throws.
    ''' </summary>
    <STAThread()> Public Sub Main()
        Try
            Dim bLicenseCheck As Boolean = False

            'Handle Global Arguments
            IsVerboseLogging = [Global].Args.Mappings.ContainsKey("VERBOSELOGS")
            ' IsVerboseLogging is set from the VERBOSELOGS argument before the first log call, so
            ' the network details written here and all later startup logging use that setting.
            LogNetworkInfo()

            'Check if License Installed
            bLicenseCheck = CheckLicense(False)

            ' A failed licence check does not end the process by itself: the licence file beside
            ' the executable is still read, and a licence in its grace period lets startup
            ' continue in limited mode.
            If bLicenseCheck = False Then
                Dim sPath = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "DSELicense.lic")
                If SecurityManager.GetLicenseInfo(sPath).InGrace Then
                    ' The engine keeps running with this licence type, and StartEngine runs in
                    ' full.
                    eLiveLicenseType = SecurityManager.LicenseTypes.LimitedFunctionality
                Else
                    ' Ends the process with exit code 12. Environment.Exit called inside a Try
                    ' does not run the Finally below, so the log is not force-written on this
                    ' path.
                    System.Environment.Exit(12)
                End If
            End If

            ' All engine setup happens here, before the message loop. StartEngine can also end the
            ' process itself if the listen port is already taken.
            StartEngine()

            Try
                ' Runs the message loop on this thread with no main form. Closing the console form
                ' therefore does not end the loop; the loop runs until Application.Exit is called
                ' somewhere.
                Application.Run()
            Catch ex As Exception
                ' An exception that escapes the message loop is passed to the error consumer
                ' instead of the outer Catch, so it is not logged as a load failure.
                ErrorConsumer.Consume(New DirectedError("Unhandled Exception Occured in Dataserv Engine", ex))
            End Try

        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed execute DataservEngine.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        Finally
            ' The log is written out here whether startup succeeded or threw.
            AllDataservLog.ForceWriteLogFile()
        End Try
    End Sub

    ''' <summary>
    ''' Everything Main does after the licence check and before the message loop.
    ''' </summary>
    Friend Sub StartEngine()
        'Check For File Issues - also were checking for locations post fixed after a 'copy conflict'
        CheckForFileIssues()

        'Start AutoDiscovery Tooling
        'Not to be confused with Plugin Auto Discovery tooling.
        StartAutoDiscovery()

        'Check File Structure & Examples
        Dim Result = Files.CreateAll
        If Result = False Then
        End If

        'Instantiate the Screen Recorder
        DataservForm = New frmDataServConsole
        ' The capture object is bound to whichever screen holds the new console form, so the form
        ' must exist before this line.
        Capture = New DataservComponents.Video.ScreenCapture(Screen.FromControl(DataservForm))

        'Show and Hide Form
        DataservForm.Opacity = 0
        ' Showing the form at zero opacity and then hiding it creates its window without a visible
        ' flash. Opacity is restored so that later Show calls display the form normally.
        DataservForm.Show()
        DataservForm.Hide()
        DataservForm.Opacity = 100

        ' The ClosedByUser event is routed to HideForm, so the console form is hidden rather than
        ' destroyed. It can be shown again later without rebuilding it.
        AddHandler DataservForm.ClosedByUser, AddressOf HideForm

        'Post Icon
        AllDataservLog.AddLogItem("Adding Tray Icon", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        ' The tray icon is added before configuration loads. Its text is filled in further down,
        ' once the listener port and environment items exist.
        AddTrayIcon()

        'Load Customizations
        CustomizationHandler = CustomizationHandler.GetInstance
        ' The customization file path must be set before the many IsEnabled checks below, since
        ' they all read through the same singleton.
        CustomizationHandler.FilePath = IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "Customizations.xml")

        'Load Tags
        AllDataservLog.AddLogItem("Loading Configuration Files", LogItem.DataservEvents.LoadConfigAttempted, LogLevel.Info)
        Try
            ' Fills the environment items and tag lists that almost every later step reads. On
            ' failure only a log entry is written, so later lookups may find nothing, and each
            ' step has to handle missing items.
            LoadConfiguration()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Loading Configuration Failed", LogItem.DataservEvents.LoadConfigFailed, LogLevel.Info)
        End Try

        ' Runs after configuration so any PLC settings it uses are already loaded.
        LogPLCARPRequest()

        'Find the correct ipv4 address
        CheckLocalComputerIP()

        Try
            ' A failed table check is logged but does not stop startup.
            VerifyMainTables_SQL()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Verification of Main Tables Failed.", LogItem.DataservEvents.LoadConfigFailed, LogLevel.Info)
        End Try

        'Add Notification Tag Group
        AddNotificationTagGroup()

        'Handle Recovery from a cycle state (Axial Cleaning Detail)
        RecoverFromCycleState()

        'Start Timers
        StartDataservTimers()

        'Start the Listener
        AllDataservLog.AddLogItem("Starting Listener", LogItem.DataservEvents.ListenerStartAttempted, LogLevel.Info)
        Try
            ' Binding iListenPort fails when another process already holds the port. That is the
            ' only case this Catch handles, and it shuts the engine down.
            DataservListener = New Global.AlveZa.Components.Communications.Listener(iListenPort)
        Catch ex As Exception
            ' Both the title and the body are translated against the configuration data path and
            ' title-cased before the error dialog is shown.
            Dim mesg As New DataservMessaging.MessageDisplay(
Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(
DataservTranslation.TranslationManager.Translate("Port already in use! See Details", [Global].Configuration.ConfigurationDataPath)
),
Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(
"Another application (probably another Dataserv Engine) has the main application port open.  " &
DataservTranslation.TranslationManager.Translate("Dataserv Engine will exit.  Shutdown any other instances of Dataserv Engine to start a new instance.", [Global].Configuration.ConfigurationDataPath)),
                                               DataservMessaging.Theme.Themes.Error,
                                               DataservMessaging.ButtonType.Okay,
                                               Nothing)
            ' Application.Exit closes open forms, and End then ends the process at once, so
            ' nothing after this Catch runs when the port is busy.
            Application.Exit()
            End
        End Try

        ' The assembly description holds the build text shown in the tray tooltip and the console
        ' title. Without that attribute both texts are left unchanged.
        Dim attributes = Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False).Cast(Of AssemblyDescriptionAttribute)()
        Dim attribute = attributes.FirstOrDefault()

        If attribute IsNot Nothing Then
            ' Each caption is set in its own Try, so a failure building the tray text does not
            ' block the form title.
            Try
                ' The tray text joins a translated name, the RENSANORSerial value, the
                ' IPv4 address with the listen port, and the build description. Any
                ' failure leaves the text as it was and is logged.
                myNotifier.Text = DataservTranslation.TranslationManager.Translate(
                                "DataServ", [Global].Configuration.ConfigurationDataPath) &
                               " - " & RegularExpression.Parse("ENVIRONMENT::RENSANORSerial", Nothing).ToString() &
                                Environment.NewLine & GetIPv4Address() &
                                ":" & iListenPort &
                                Environment.NewLine &
                    DataservTranslation.TranslationManager.Translate(
                                " built:",
                                [Global].Configuration.ConfigurationDataPath
                                ) &
                                    " " & attribute.Description
            Catch ex As Exception
                ' Logged at Info level only; a missing serial on a fresh job is an expected case,
                ' not a startup failure.
                AllDataservLog.AddLogItem("Failed to set Notification Icon Text, if this is a new job from scratch, this is expected", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            ' Unlike the tray text, which resolves the serial through the expression parser, the
            ' form title reads the environment item directly.
            Try
                ' The indexer returns Nothing for a missing RENSANORSerial, so .Value
                ' throws here. That is the expected failure on an empty job, and the Catch
                ' logs it.
                DataservForm.Text = "CyreTor, Inc. DataServ " & VersionString() & " " &
                                    DataservTranslation.TranslationManager.Translate(
                                " built:",
                                [Global].Configuration.ConfigurationDataPath
                                ) &
                                    " " & attribute.Description &
                                    " - (" &
                                    AllDataservEnvironmentItems("RENSANORSerial").Value.ToString() & ") " &
                                    " [" & GetIPv4Address() & ":" & iListenPort & "] " &
                    DataservTranslation.TranslationManager.Translate(
                        "DataPath:",
                        [Global].Configuration.ConfigurationDataPath
                        ) &
                                    " " & [Global].Configuration.ConfigurationDataPath
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to set Dataserv Engine Console Form Text, if this is a new job from scratch, this is expected", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End If

        ' The listener is only reached here when its constructor succeeded, because the failure
        ' path ends the process. Clients that connect are handed to AddClient.
        AddHandler DataservListener.ClientConnected, AddressOf AddClient

        ' Logged after the handler is attached, so this entry marks the point where connections
        ' are handled.
        AllDataservLog.AddLogItem("Listener Started", LogItem.DataservEvents.ListenerStartCompleted, LogLevel.Info)

        'Launch HMI and an instance of Me
        If AllDataservEnvironmentItems("ControlHMI") IsNot Nothing AndAlso CBool(AllDataservEnvironmentItems("ControlHMI").Value) Then
            ' The HMI launches only when ControlHMI exists and its value converts to True. A value
            ' CBool cannot convert throws here, and no Try surrounds it.
            LaunchHMI()
        Else
            ' With no HMI launch, the splash is dismissed here. DisableSplash is called again at
            ' the end of StartEngine either way.
            DisableSplash()
        End If

        Try
            'Set Language
            If AllDataservEnvironmentItems("CurrentLanguage") IsNot Nothing Then
                Dim o = AllDataservEnvironmentItems("CurrentLanguage").Value
                ' The stored language value must parse as an integer. For example "2" sets index
                ' 2, while "EN" throws, gets logged, and leaves the index unchanged.
                LookupState.LanguageIndex = Integer.Parse(o)
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to set language.", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'Attach Change Language Level EventHandler
        AddHandler Components.Tags.Tag.ValueChanged, Sub(ByVal sender As Object, ByVal args As EventArgs)
                                                         ' The handler is attached to an event on the Tag
                                                         ' type itself, so it runs for every tag change and
                                                         ' filters by name. A failed cast or parse is ignored
                                                         ' without logging.
                                                         Try
                                                             Dim Args2 As Components.Tags.TagEventArgs = CType(args, Components.Tags.TagEventArgs)

                                                             If Args2.Tag.Name = "CurrentLanguage" Then
                                                                 ' Keeps the lookup language in step with the
                                                                 ' CurrentLanguage tag at run time, using the same
                                                                 ' integer parse as the startup read above.
                                                                 LookupState.LanguageIndex = Integer.Parse(Args2.Tag.Value)
                                                             End If
                                                         Catch ex As Exception

                                                         End Try
                                                     End Sub

        SecurityManager = SecurityManager.getInstance
        ' Local mode is set before the static login below, so that login uses this mode.
        SecurityManager.Mode = SecurityManager.Location_Mode.Local

        'Try static login
        If [Global].Args.Mappings.ContainsKey("USERNAME") AndAlso [Global].Args.Mappings.ContainsKey("PASSWORD") Then
            Dim u = [Global].Args.Mappings("USERNAME")
            Dim p = [Global].Args.Mappings("PASSWORD")

            ' The static login runs only when both USERNAME and PASSWORD were passed and neither
            ' is blank. BlockingAttemptStaticLogin holds startup until it returns.
            If Not String.IsNullOrWhiteSpace(u) AndAlso
               Not String.IsNullOrWhiteSpace(p) Then

                SecurityManager.BlockingAttemptStaticLogin(u, p)
            End If
        End If

        Try
            ' The repository is rebuilt only when a share path is configured. The file name is
            ' joined with a forward slash, so a path of \\srv\tests becomes
            ' \\srv\tests/SnifferTests.xml.
            If AllDataservEnvironmentItems("SnifferTestFileSharePath") IsNot Nothing Then
                Dim FilePath = AllDataservEnvironmentItems("SnifferTestFileSharePath").Value
                Dim CreateIfNotFound = True

                AllDataservSnifferTests = New DataservComponents.SnifferTests.Data.SnifferTestDiskRepo(FilePath & "/SnifferTests.xml")
            End If
            ' Load runs whether or not the repository was created just above. Any exception,
            ' including one from a repository that was never assigned, goes to the Catch and is
            ' logged.
            AllDataservSnifferTests.Load()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to create sniffer tests.", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        If CustomizationHandler.GetInstance.IsEnabled("GalradexHypot") Then
            Try
                ' The tester is built from the customization's own custom data. Its tag group is
                ' added to the global taglist before reading starts, so the tags exist when
                ' HypotValueUpdated first fires.
                Hypot = New DataservCustomizations.Galradex.HypotTester(CustomizationHandler.GetInstance.GetCustomization("GalradexHypot").CustomData)
                Dim TagGroup = Hypot.PopulateTags
                AllDataservTaglist.TagGroups.Add(TagGroup)
                Hypot.StartReading(AddressOf HypotValueUpdated)
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to open hypot.", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End If

        ' IPC3 timing items are added only when the IPC3 option is enabled. Each block checks for
        ' its item on its own, so one existing item does not stop the other from being added.
        If CustomizationHandler.GetInstance.IsEnabled(OptionCodes.Options("OPEN IPC3 COMMS").OptionName) Then

            ' Pattern used by every environment-item block that follows: if the item is missing,
            ' load the embedded schema template, read Environment.xml, add one row, add it to the
            ' in-memory items and write the whole file back. The path is joined by plain
            ' concatenation, so ConfigurationDataPath must end with a separator. Any failure is
            ' swallowed and the item stays missing, so the block runs again on the next start.
            If AllDataservEnvironmentItems("IPC3SendsBeforePause") Is Nothing Then
                Dim IPC3SendsBeforePause = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
                Dim setSchema = New DataSet
                setSchema.ReadXmlSchema(New IO.StringReader(IPC3SendsBeforePause))
                Try
                    setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                    Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                    t("Name") = "IPC3SendsBeforePause"
                    t("Display") = "IPC3 'Sends Before Pause'"
                    t("DataType") = "System.Int32"
                    ' Default of 100 sends, stored as System.Int32.
                    t("Value") = 100
                    setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                    AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                    ' The in-memory item is added before the file is written, so if WriteXml fails
                    ' the item exists only for this run.
                    setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Catch ex As Exception

                End Try
            End If
        End If

        If CustomizationHandler.GetInstance.IsEnabled(OptionCodes.Options("OPEN IPC3 COMMS").OptionName) Then

            ' Same add-if-missing pattern as above, for the IPC3 read pause.
            If AllDataservEnvironmentItems("IPC3ReadPauseInMs") Is Nothing Then
                Dim IPC3ReadPauseInMs = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
                Dim setSchema = New DataSet
                setSchema.ReadXmlSchema(New IO.StringReader(IPC3ReadPauseInMs))
                Try
                    setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                    Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                    t("Name") = "IPC3ReadPauseInMs"
                    t("Display") = "IPC3 Read Pause (ms)"
                    t("DataType") = "System.Int32"
                    ' Default pause of 5000 ms, stored as System.Int32.
                    t("Value") = 5000
                    setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                    AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                    setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Catch ex As Exception

                End Try
            End If
        End If


        Try
            If CustomizationHandler.GetInstance.IsEnabled("BardFixtureCreator") Then
                ' When this customization is enabled, the fixture cache is checked against this
                ' engine's own listener. It uses localhost, iListenPort, and a URL built from the
                ' same port with the configuration-path placeholder.
                DataservCustomizations.Bard_Fixture_Creator.BardFixtureApplyCache.ValidateCache("localhost",
                                                                                        iListenPort,
                                                                                        $"http://localhost:{iListenPort}/%%SPECIAL::CONFIGURATIONDATAPATH%%")
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to apply Cached Fixtures", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'Add customized schedules etc.
        Try
            If CustomizationHandler.GetInstance.IsEnabled("QUANOTO - DLL Interface") Then
                ' Starts the service monitor for this customization only when it is enabled; a
                ' failure is logged under CustomizationError.
                modEngineCustomizations.QUANOTO_MonitorService()
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Customization - QUANOTO - Failed to Start Service Monitor.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'Add Custom Manual Operations
        AddManualOperations()
        AddCustomActions()

        'CustomVariables
        AddCustomVariables()

        ' MailHandler comes from the mail manager singleton. The Save call below reads from this
        ' instance, so it must be assigned first.
        MailHandler = DataservMailManager.getInstance

        Dim MailConfigName = System.IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MailConfiguration.encrypted")

        ' On a first start the current mail configuration from MailHandler is saved under the name
        ' MailConfiguration. The existence check below is repeated so that the file just written
        ' is read back in the same run.
        If Not IO.File.Exists(MailConfigName) Then
            frmDataservNotification.SaveConfiguration("MailConfiguration", MailHandler.Save)
        End If

        If IO.File.Exists(MailConfigName) Then
            Try
                Dim setSchema = New DataSet("MailConfiguration")

                Dim XSD As String = DataservComponents.Common.ResourceUtilities.GetStringResource("DataservNotification.Configuration.Templates.MailConfiguration.xsd")

                setSchema.ReadXmlSchema(New IO.StringReader(XSD))

                Using fs = New IO.FileStream(MailConfigName, IO.FileMode.Open, IO.FileAccess.Read)
                    ' The encrypted file is decrypted into a memory stream. Position is reset to
                    ' zero because ReadXml reads from the current position.
                    Using msCode As IO.MemoryStream = SecurityManager.Decrypt(fs, True)
                        msCode.Position = 0

                        ' The embedded XSD was loaded into the DataSet before this read, so the
                        ' decrypted XML is read against that schema.
                        setSchema.ReadXml(msCode)
                        ' Any failure in decrypting, reading or loading is swallowed, and the mail
                        ' handler keeps the state it had before this block.
                        MailHandler.Load(setSchema, False)
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If

        ' Same add-if-missing pattern; the HMI delay defaults to 2000 ms.
        If AllDataservEnvironmentItems("ControlHMIDelay") Is Nothing Then
            Dim ControlHMIDelay = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(ControlHMIDelay))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "ControlHMIDelay"
                t("Display") = "HMI millisecond delay."
                t("DataType") = "System.Int32"
                t("Value") = 2000
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        If AllDataservEnvironmentItems("ControlHMIUseDiff") Is Nothing Then
            Dim ControlHMIUseDiff = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(ControlHMIUseDiff))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "ControlHMIUseDiff"
                t("Display") = "Enable Differential Taglist Reads for HMI Connection"
                t("DataType") = "System.Boolean"
                ' -1 is the integer form of True in VB, so CBool on this value gives True.
                t("Value") = -1
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Image quality is stored as a string, "40", while its display text gives a range of 0 to
        ' 100. Readers must convert it themselves.
        If AllDataservEnvironmentItems("BitmapQuality") Is Nothing Then
            Dim BitmapQuality = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(BitmapQuality))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "BitmapQuality"
                t("Display") = "Quality of Networked Images [0-100]."
                t("DataType") = "System.String"
                t("Value") = "40"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' On the run that first adds this item it is False, and the Else branch is skipped, so
        ' notifications start only on a later run once the item is True.
        If AllDataservEnvironmentItems("EnableNotification") Is Nothing Then
            Dim EnableNotification = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(EnableNotification))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "EnableNotification"
                t("Display") = "Enable Notification For This System."
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        Else
            If CBool(AllDataservEnvironmentItems("EnableNotification").Value) Then
                ' The nested notification handler is created and given the configuration data path
                ' only when EnableNotification converts to True.
                NotificationHandler = DataservNotificationNestedHandler.getInstance
                DataservNotificationNestedHandler.getInstance.SetConfigAndLoad([Global].Configuration.ConfigurationDataPath)
            End If

        End If


        ' Same add-if-missing pattern; printing defaults to disabled.
        If AllDataservEnvironmentItems("EnablePrinting") Is Nothing Then
            Dim EnablePrinting = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(EnablePrinting))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "EnablePrinting"
                t("Display") = "Enable Printing Configuration and Utilites For This System."
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Same pattern; password protection for printing defaults to off.
        If AllDataservEnvironmentItems("EnablePrinting_PasswordProtected") Is Nothing Then
            Dim EnablePrinting_PasswordProtected = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(EnablePrinting_PasswordProtected))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "EnablePrinting_PasswordProtected"
                t("Display") = "Enable Password Protection for Printing Configuration and Utilites For This System."
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Same pattern; the sniffer test feature flag defaults to False.
        If AllDataservEnvironmentItems("SnifferTestEnabled") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "SnifferTestEnabled"
                t("Display") = "Enable Sniffer Test Configuration and Utilites For This System."
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If


        ' Same pattern; post-cycle screen capture defaults to False.
        If AllDataservEnvironmentItems("EnablePostCycleScreenCapture") Is Nothing Then
            Dim EnablePostCycleScreenCapture = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(EnablePostCycleScreenCapture))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "EnablePostCycleScreenCapture"
                t("Display") = "At the completion of any circuit, grab a screen capture from each connected HMI and store it in the local directory."
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If


        ' Same pattern; aggressive HMI focus defaults to False.
        If AllDataservEnvironmentItems("AggressiveHMIFocus") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "AggressiveHMIFocus"
                t("Display") = "Enable Aggressive Focus Retension on the HMI"
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Same pattern; accepting a scanner entry on Tab defaults to False.
        If AllDataservEnvironmentItems("ScannerAllowTabAccept") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "ScannerAllowTabAccept"
                t("Display") = "HMI Scanner Box - Accept on Tab"
                t("DataType") = "System.Boolean"
                t("Value") = False
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Same pattern, with a Location column set to "Process Critical". False keeps recipe write
        ' validation switched on.
        If AllDataservEnvironmentItems("PLCRecipeWriteValidationDisable") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "PLCRecipeWriteValidationDisable"
                t("Display") = "Process Critical - Enable Only on RENSANOR Direction - True = Disable Valdating Recipe Write Parameters"
                t("DataType") = "System.Boolean"
                t("Value") = False
                t("Location") = "Process Critical"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Same pattern; False leaves desktop stream startup and requests enabled.
        If AllDataservEnvironmentItems("DesktopStreamDisable") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "DesktopStreamDisable"
                t("Display") = "Process Critical - True = Disable Dataserv desktop stream startup and requests"
                t("DataType") = "System.Boolean"
                t("Value") = False
                t("Location") = "Process Critical"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Unlike its neighbours this item defaults to True, choosing the JSON diff style that its
        ' display text names.
        If AllDataservEnvironmentItems("NewTaglistDiffStyle") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "NewTaglistDiffStyle"
                t("Display") = "New Taglist Diff Style - True = JSON Diff=2 (default); False = legacy Diff=1"
                t("DataType") = "System.Boolean"
                t("Value") = True
                t("Location") = "Process Critical"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Same pattern; False leaves mobile service mode requests enabled.
        If AllDataservEnvironmentItems("MobileServiceModeDisable") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "MobileServiceModeDisable"
                t("Display") = "Process Critical - True = Disable mobile service mode requests"
                t("DataType") = "System.Boolean"
                t("Value") = False
                t("Location") = "Process Critical"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' The block above adds this same item to the in-memory list once its row is built. So this
        ' check finds it missing only when that block failed before reaching the Add.
        If AllDataservEnvironmentItems("MobileServiceModeDisable") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "MobileServiceModeDisable"
                t("Display") = "Process Critical - True = Disable mobile service mode requests"
                t("DataType") = "System.Boolean"
                t("Value") = False
                t("Location") = "Process Critical"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Stored as the string "No" under Location "Generic", not as a Boolean.
        If AllDataservEnvironmentItems("IgnoreUpdates") Is Nothing Then
            Dim Value = DataservComponents.Common.ResourceUtilities.GetStringResource("AlveZa.Configuration.Templates.EnvironmentItem.txt")
            Dim setSchema = New DataSet
            setSchema.ReadXmlSchema(New IO.StringReader(Value))
            Try
                setSchema.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
                Dim t = setSchema.Tables("ENVIRONMENTITEM").NewRow()
                t("Name") = "IgnoreUpdates"
                t("Display") = "Ignore Updates"
                t("DataType") = "System.String"
                t("Value") = "No"
                t("Location") = "Generic"
                setSchema.Tables("ENVIRONMENTITEM").Rows.Add(t)
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(CType(t, DataRow)))
                setSchema.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            Catch ex As Exception

            End Try
        End If

        ' Translations are populated after all the environment items are in place.
        DataservTranslation.TranslationInitializer.Populate_DataservEngine([Global].Configuration.ConfigurationDataPath)

        ' A client object with no connection is created here and kept in DummyClient.
        DummyClient = New AlveZa.Components.Communications.Client

        Try
            'Attempt to fix filepath errors
            DataservData.CacheAgent.GetInstance.AttemptFailureRetry(AllDataservLog, AllDataservTables)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed setup Cache Agent.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'Start Plugin Manager
        Try
            ' The context must be set before LoadPlugins, so plugins loaded from the Scripts
            ' folder can use it.
            PluginManager.Context = GetEngineContext()
            PluginManager.LoadPlugins([Global].Configuration.ConfigurationDataPath & "Scripts")
            ' Each plugin's DoAction runs through HandlePluginErrors. An exception that still
            ' escapes ForEach stops the remaining plugins and reaches the Catch below.
            PluginManager.Plugins.ForEach(Sub(ByVal p As AbstractPlugin)
                                              HandlePluginErrors(p, Sub() p.DoAction())
                                          End Sub)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to Load Plugin Manager.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        'Load Periodic Backup. General backup or specialized backups need to be loaded first as they end up
        '   changing enabled status.
        Try
            ' DataPath is assigned before Enabled, so the backup module already has its data
            ' location when it is switched on.
            modPeriodicBackups.DataPath = [Global].Configuration.ConfigurationDataPath
            modPeriodicBackups.Enabled = True
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to Load Periodic Backups.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            ' Serial devices, tag rewrites and file upload settings each load in their own Try, so
            ' one failure does not stop the others.
            GenericSerialDeviceManager.LoadDevices()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to Load Generic Serial Device Manager.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            TagRewriteManager.Load()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to Load TagRewriteManager.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            modFileUpload.Load()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to Load FileUploadConfigurations.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            If AllDataservEnvironmentItems("RENSANORSerial") IsNot Nothing Then
                ' "S1015XXX" counts as an unset serial. When it matches, a critical configuration
                ' issue is recorded; the issue's text asks for the serial to be updated.
                If AllDataservEnvironmentItems("RENSANORSerial").Value.ToString.Equals("S1015XXX") Then
                    AllDataservConfigurationIssues.Add(New DataservComponents.Engine.CriticalConfiguration.CriticalConfigurationIssue("IncorrectRENSANORSerial", "Environment Item RENSANORSerial Not Set", "The RENSANOR Serial in the Environment is Not Configured.", "Update the RENSANOR Serial Environment Item."))
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' Each customization's configuration check runs in its own Try, and failures are
            ' logged under CustomizationError with the message in the entry text.
            modEngineCustomizations_MISATIX.MISATIX_FIFO_CheckForConfig()
        Catch ex As Exception
            AllDataservLog.AddLogItem($"Failure in MISATIX - FIFO - {ex.Message}", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            modEngineCustomizations_ELM.ELM_DAS_IDT_CheckForConfig()
        Catch ex As Exception
            AllDataservLog.AddLogItem($"Failure in ELM - DAS IDT - {ex.Message}", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        ' Called here whatever the HMI branch chose earlier, so the splash is always dismissed
        ' once setup is done.
        DisableSplash()

        ' The update timer handler is attached last, after every earlier startup step has run.
        AddUpdateTimerHandler()
    End Sub
End Module
