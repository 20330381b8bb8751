Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDataServConsole))
        mnuMain = New MenuStrip()
        mnuFile = New ToolStripMenuItem()
        mnuData = New ToolStripMenuItem()
        DropFilesToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator7 = New ToolStripSeparator()
        mnuShowHMI = New ToolStripMenuItem()
        HideAndShowHMIToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator6 = New ToolStripSeparator()
        RestartToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator5 = New ToolStripSeparator()
        mnuExit = New ToolStripMenuItem()
        mnuAdmin = New ToolStripMenuItem()
        mnuDataMonitor = New ToolStripMenuItem()
        mnuLog = New ToolStripMenuItem()
        ToolStripSeparator3 = New ToolStripSeparator()
        FlowTestToolStripMenuItem = New ToolStripMenuItem()
        UtilitiesToolStripMenuItem = New ToolStripMenuItem()
        mnuTetraComms = New ToolStripMenuItem()
        mnuOracleTests = New ToolStripMenuItem()
        HypotSetupToolStripMenuItem = New ToolStripMenuItem()
        seperatorTetraComms = New ToolStripSeparator()
        XMLToMultilineStringDeclarationToolStripMenuItem = New ToolStripMenuItem()
        EncapsulateImageToBase64StringToolStripMenuItem1 = New ToolStripMenuItem()
        DisplayObjectMultiplyerToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        TestsToolStripMenuItem = New ToolStripMenuItem()
        TernaryTestToolStripMenuItem = New ToolStripMenuItem()
        ParseTestToolStripMenuItem2 = New ToolStripMenuItem()
        LeakPromptTestToolStripMenuItem = New ToolStripMenuItem()
        InputPromptTestToolStripMenuItem = New ToolStripMenuItem()
        FileUploadTestToolStripMenuItem = New ToolStripMenuItem()
        SerialTestToolStripMenuItem = New ToolStripMenuItem()
        PluginTestToolStripMenuItem = New ToolStripMenuItem()
        FileTemplateTestToolStripMenuItem = New ToolStripMenuItem()
        mnuStepperValve = New ToolStripMenuItem()
        SoundTestToolStripMenuItem = New ToolStripMenuItem()
        ScreenGrabTestToolStripMenuItem = New ToolStripMenuItem()
        FixersToolStripMenuItem = New ToolStripMenuItem()
        RepairHistoryFromScanItemsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        UniversalTagPickerToolStripMenuItem1 = New ToolStripMenuItem()
        DataDumpToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator17 = New ToolStripSeparator()
        SendTestMailToolStripMenuItem = New ToolStripMenuItem()
        DeserializeToolStripMenuItem = New ToolStripMenuItem()
        RestoreFilesToolStripMenuItem = New ToolStripMenuItem()
        BarCodesToolStripMenuItem = New ToolStripMenuItem()
        RequestMonitorToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator19 = New ToolStripSeparator()
        FilesToolStripMenuItem = New ToolStripMenuItem()
        SerialToolStripMenuItem = New ToolStripMenuItem()
        UpdateComputerIPAddressToolStripMenuItem = New ToolStripMenuItem()
        ExtractBackupToolStripMenuItem = New ToolStripMenuItem()
        VideoToolToolStripMenuItem = New ToolStripMenuItem()
        PerformancePoolToolStripMenuItem = New ToolStripMenuItem()
        DataImporterToolStripMenuItem = New ToolStripMenuItem()
        PluginsToolStripMenuItem = New ToolStripMenuItem()
        PluginViewerToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator22 = New ToolStripSeparator()
        AnalyticsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator9 = New ToolStripSeparator()
        SecurityToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator4 = New ToolStripSeparator()
        TranslationToolStripMenuItem = New ToolStripMenuItem()
        GenerateTranslationCSVToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator23 = New ToolStripSeparator()
        CustomizationsToolStripMenuItem = New ToolStripMenuItem()
        mnuDesigners = New ToolStripMenuItem()
        ExtrasToolStripMenuItem = New ToolStripMenuItem()
        AutoStartsToolStripMenuItem1 = New ToolStripMenuItem()
        StreamSamplingsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator8 = New ToolStripSeparator()
        PrintLayoutsToolStripMenuItem = New ToolStripMenuItem()
        PrintMappingsToolStripMenuItem = New ToolStripMenuItem()
        PrintLinksToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator10 = New ToolStripSeparator()
        InficonsToolStripMenuItem1 = New ToolStripMenuItem()
        FlowMetersToolStripMenuItem1 = New ToolStripMenuItem()
        ModbusToolStripMenuItem = New ToolStripMenuItem()
        mnuGenericSerialDevices = New ToolStripMenuItem()
        LeakLocationsPromptToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator14 = New ToolStripSeparator()
        KeyComponentToolStripMenuItem = New ToolStripMenuItem()
        WatchdogToolStripMenuItem = New ToolStripMenuItem()
        FileUploadConfigurationToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator15 = New ToolStripSeparator()
        FileTemplatesToolStripMenuItem = New ToolStripMenuItem()
        ScheduledTasksToolStripMenuItem1 = New ToolStripMenuItem()
        PeriodicBackupsToolStripMenuItem = New ToolStripMenuItem()
        SisterSystemsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator16 = New ToolStripSeparator()
        MailToolStripMenuItem = New ToolStripMenuItem()
        NotificationToolStripMenuItem = New ToolStripMenuItem()
        DataSourcesToolStripMenuItem = New ToolStripMenuItem()
        RulesToolStripMenuItem = New ToolStripMenuItem()
        RulesUpdatedToolStripMenuItem = New ToolStripMenuItem()
        AliasToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator18 = New ToolStripSeparator()
        NotificationMainScreenToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator11 = New ToolStripSeparator()
        mnuDesigner_PLC = New ToolStripMenuItem()
        mnuDesigner_Tag = New ToolStripMenuItem()
        ToolStripSeparator12 = New ToolStripSeparator()
        mnuDesigner_Table = New ToolStripMenuItem()
        mnuRecipe = New ToolStripMenuItem()
        mnuOutputMappings = New ToolStripMenuItem()
        mnuCycles = New ToolStripMenuItem()
        mnuCircuits = New ToolStripMenuItem()
        ToolStripSeparator13 = New ToolStripSeparator()
        mnuIdLookup = New ToolStripMenuItem()
        mnuScanItems = New ToolStripMenuItem()
        ToolStripSeparator21 = New ToolStripSeparator()
        mnuManualOperations = New ToolStripMenuItem()
        NewFormToolStripMenuItem = New ToolStripMenuItem()
        LegacyToolStripMenuItem = New ToolStripMenuItem()
        AnalogCalibrationsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator20 = New ToolStripSeparator()
        mnuDesignerEnvironment = New ToolStripMenuItem()
        ExpressionDesignerToolStripMenuItem = New ToolStripMenuItem()
        SnifferTestsToolStripMenuItem = New ToolStripMenuItem()
        mnuWindow = New ToolStripMenuItem()
        CustomizationUtilitiesToolStripMenuItem = New ToolStripMenuItem()
        Timer1 = New Timer(components)
        FluidCalibrationToolStripMenuItem = New ToolStripMenuItem()
        mnuMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' mnuMain
        ' 
        mnuMain.ImageScalingSize = New Size(20, 20)
        mnuMain.Items.AddRange(New ToolStripItem() {mnuFile, mnuAdmin, mnuWindow, CustomizationUtilitiesToolStripMenuItem})
        mnuMain.Location = New Point(0, 0)
        mnuMain.MdiWindowListItem = mnuWindow
        mnuMain.Name = "mnuMain"
        mnuMain.Size = New Size(1217, 28)
        mnuMain.TabIndex = 1
        mnuMain.Text = "MenuStrip1"
        ' 
        ' mnuFile
        ' 
        mnuFile.DropDownItems.AddRange(New ToolStripItem() {mnuData, DropFilesToolStripMenuItem, ToolStripSeparator7, mnuShowHMI, HideAndShowHMIToolStripMenuItem, ToolStripSeparator6, RestartToolStripMenuItem, ToolStripSeparator5, mnuExit})
        mnuFile.Name = "mnuFile"
        mnuFile.Size = New Size(46, 24)
        mnuFile.Text = "File"
        ' 
        ' mnuData
        ' 
        mnuData.Name = "mnuData"
        mnuData.Size = New Size(225, 26)
        mnuData.Text = "Data"
        ' 
        ' DropFilesToolStripMenuItem
        ' 
        DropFilesToolStripMenuItem.Name = "DropFilesToolStripMenuItem"
        DropFilesToolStripMenuItem.Size = New Size(225, 26)
        DropFilesToolStripMenuItem.Text = "Update Files"
        ' 
        ' ToolStripSeparator7
        ' 
        ToolStripSeparator7.Name = "ToolStripSeparator7"
        ToolStripSeparator7.Size = New Size(222, 6)
        ' 
        ' mnuShowHMI
        ' 
        mnuShowHMI.Name = "mnuShowHMI"
        mnuShowHMI.Size = New Size(225, 26)
        mnuShowHMI.Text = "Show HMI"
        ' 
        ' HideAndShowHMIToolStripMenuItem
        ' 
        HideAndShowHMIToolStripMenuItem.Name = "HideAndShowHMIToolStripMenuItem"
        HideAndShowHMIToolStripMenuItem.Size = New Size(225, 26)
        HideAndShowHMIToolStripMenuItem.Text = "Hide and Show HMI"
        ' 
        ' ToolStripSeparator6
        ' 
        ToolStripSeparator6.Name = "ToolStripSeparator6"
        ToolStripSeparator6.Size = New Size(222, 6)
        ' 
        ' RestartToolStripMenuItem
        ' 
        RestartToolStripMenuItem.Name = "RestartToolStripMenuItem"
        RestartToolStripMenuItem.Size = New Size(225, 26)
        RestartToolStripMenuItem.Text = "Restart"
        ' 
        ' ToolStripSeparator5
        ' 
        ToolStripSeparator5.Name = "ToolStripSeparator5"
        ToolStripSeparator5.Size = New Size(222, 6)
        ' 
        ' mnuExit
        ' 
        mnuExit.Name = "mnuExit"
        mnuExit.Size = New Size(225, 26)
        mnuExit.Text = "E&xit"
        ' 
        ' mnuAdmin
        ' 
        mnuAdmin.DropDownItems.AddRange(New ToolStripItem() {mnuDataMonitor, mnuLog, ToolStripSeparator3, FlowTestToolStripMenuItem, UtilitiesToolStripMenuItem, PluginsToolStripMenuItem, AnalyticsToolStripMenuItem, ToolStripSeparator9, SecurityToolStripMenuItem1, ToolStripSeparator4, TranslationToolStripMenuItem, ToolStripSeparator23, CustomizationsToolStripMenuItem, mnuDesigners})
        mnuAdmin.Name = "mnuAdmin"
        mnuAdmin.Size = New Size(67, 24)
        mnuAdmin.Text = "Admin"
        ' 
        ' mnuDataMonitor
        ' 
        mnuDataMonitor.Name = "mnuDataMonitor"
        mnuDataMonitor.Size = New Size(224, 26)
        mnuDataMonitor.Text = "Data Monitor"
        ' 
        ' mnuLog
        ' 
        mnuLog.Name = "mnuLog"
        mnuLog.Size = New Size(224, 26)
        mnuLog.Text = "Show Log"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(221, 6)
        ' 
        ' FlowTestToolStripMenuItem
        ' 
        FlowTestToolStripMenuItem.Name = "FlowTestToolStripMenuItem"
        FlowTestToolStripMenuItem.Size = New Size(224, 26)
        FlowTestToolStripMenuItem.Text = "FlowTest"
        ' 
        ' UtilitiesToolStripMenuItem
        ' 
        UtilitiesToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {mnuTetraComms, mnuOracleTests, HypotSetupToolStripMenuItem, seperatorTetraComms, XMLToMultilineStringDeclarationToolStripMenuItem, EncapsulateImageToBase64StringToolStripMenuItem1, DisplayObjectMultiplyerToolStripMenuItem1, ToolStripSeparator1, TestsToolStripMenuItem, FixersToolStripMenuItem, ToolStripSeparator2, UniversalTagPickerToolStripMenuItem1, DataDumpToolStripMenuItem, ToolStripSeparator17, SendTestMailToolStripMenuItem, DeserializeToolStripMenuItem, RestoreFilesToolStripMenuItem, BarCodesToolStripMenuItem, RequestMonitorToolStripMenuItem, ToolStripSeparator19, FilesToolStripMenuItem, SerialToolStripMenuItem, UpdateComputerIPAddressToolStripMenuItem, ExtractBackupToolStripMenuItem, VideoToolToolStripMenuItem, PerformancePoolToolStripMenuItem, DataImporterToolStripMenuItem})
        UtilitiesToolStripMenuItem.Name = "UtilitiesToolStripMenuItem"
        UtilitiesToolStripMenuItem.Size = New Size(224, 26)
        UtilitiesToolStripMenuItem.Text = "Utilities"
        ' 
        ' mnuTetraComms
        ' 
        mnuTetraComms.Name = "mnuTetraComms"
        mnuTetraComms.Size = New Size(333, 26)
        mnuTetraComms.Text = "Tetra COMMS"
        mnuTetraComms.Visible = False
        ' 
        ' mnuOracleTests
        ' 
        mnuOracleTests.Name = "mnuOracleTests"
        mnuOracleTests.Size = New Size(333, 26)
        mnuOracleTests.Text = "Oracle Tests (Fendeno)"
        mnuOracleTests.Visible = False
        ' 
        ' HypotSetupToolStripMenuItem
        ' 
        HypotSetupToolStripMenuItem.Name = "HypotSetupToolStripMenuItem"
        HypotSetupToolStripMenuItem.Size = New Size(333, 26)
        HypotSetupToolStripMenuItem.Text = "Hypot Setup"
        ' 
        ' seperatorTetraComms
        ' 
        seperatorTetraComms.Name = "seperatorTetraComms"
        seperatorTetraComms.Size = New Size(330, 6)
        seperatorTetraComms.Visible = False
        ' 
        ' XMLToMultilineStringDeclarationToolStripMenuItem
        ' 
        XMLToMultilineStringDeclarationToolStripMenuItem.Name = "XMLToMultilineStringDeclarationToolStripMenuItem"
        XMLToMultilineStringDeclarationToolStripMenuItem.Size = New Size(333, 26)
        XMLToMultilineStringDeclarationToolStripMenuItem.Text = "XML to Multiline String Declaration"
        ' 
        ' EncapsulateImageToBase64StringToolStripMenuItem1
        ' 
        EncapsulateImageToBase64StringToolStripMenuItem1.Name = "EncapsulateImageToBase64StringToolStripMenuItem1"
        EncapsulateImageToBase64StringToolStripMenuItem1.Size = New Size(333, 26)
        EncapsulateImageToBase64StringToolStripMenuItem1.Text = "Encapsulate Image to Base 64 String"
        ' 
        ' DisplayObjectMultiplyerToolStripMenuItem1
        ' 
        DisplayObjectMultiplyerToolStripMenuItem1.Name = "DisplayObjectMultiplyerToolStripMenuItem1"
        DisplayObjectMultiplyerToolStripMenuItem1.Size = New Size(333, 26)
        DisplayObjectMultiplyerToolStripMenuItem1.Text = "Display Object Multiplyer"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(330, 6)
        ' 
        ' TestsToolStripMenuItem
        ' 
        TestsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {TernaryTestToolStripMenuItem, ParseTestToolStripMenuItem2, LeakPromptTestToolStripMenuItem, InputPromptTestToolStripMenuItem, FileUploadTestToolStripMenuItem, SerialTestToolStripMenuItem, PluginTestToolStripMenuItem, FileTemplateTestToolStripMenuItem, mnuStepperValve, SoundTestToolStripMenuItem, ScreenGrabTestToolStripMenuItem})
        TestsToolStripMenuItem.Name = "TestsToolStripMenuItem"
        TestsToolStripMenuItem.Size = New Size(333, 26)
        TestsToolStripMenuItem.Text = "Tests"
        ' 
        ' TernaryTestToolStripMenuItem
        ' 
        TernaryTestToolStripMenuItem.Name = "TernaryTestToolStripMenuItem"
        TernaryTestToolStripMenuItem.Size = New Size(211, 26)
        TernaryTestToolStripMenuItem.Text = "Ternary Test"
        ' 
        ' ParseTestToolStripMenuItem2
        ' 
        ParseTestToolStripMenuItem2.Name = "ParseTestToolStripMenuItem2"
        ParseTestToolStripMenuItem2.Size = New Size(211, 26)
        ParseTestToolStripMenuItem2.Text = "Parse Test"
        ' 
        ' LeakPromptTestToolStripMenuItem
        ' 
        LeakPromptTestToolStripMenuItem.Name = "LeakPromptTestToolStripMenuItem"
        LeakPromptTestToolStripMenuItem.Size = New Size(211, 26)
        LeakPromptTestToolStripMenuItem.Text = "Leak Prompt Test"
        ' 
        ' InputPromptTestToolStripMenuItem
        ' 
        InputPromptTestToolStripMenuItem.Name = "InputPromptTestToolStripMenuItem"
        InputPromptTestToolStripMenuItem.Size = New Size(211, 26)
        InputPromptTestToolStripMenuItem.Text = "Input Prompt Test"
        ' 
        ' FileUploadTestToolStripMenuItem
        ' 
        FileUploadTestToolStripMenuItem.Name = "FileUploadTestToolStripMenuItem"
        FileUploadTestToolStripMenuItem.Size = New Size(211, 26)
        FileUploadTestToolStripMenuItem.Text = "File Upload Test"
        ' 
        ' SerialTestToolStripMenuItem
        ' 
        SerialTestToolStripMenuItem.Name = "SerialTestToolStripMenuItem"
        SerialTestToolStripMenuItem.Size = New Size(211, 26)
        SerialTestToolStripMenuItem.Text = "Serial Test"
        ' 
        ' PluginTestToolStripMenuItem
        ' 
        PluginTestToolStripMenuItem.Name = "PluginTestToolStripMenuItem"
        PluginTestToolStripMenuItem.Size = New Size(211, 26)
        PluginTestToolStripMenuItem.Text = "Plugin Test"
        ' 
        ' FileTemplateTestToolStripMenuItem
        ' 
        FileTemplateTestToolStripMenuItem.Name = "FileTemplateTestToolStripMenuItem"
        FileTemplateTestToolStripMenuItem.Size = New Size(211, 26)
        FileTemplateTestToolStripMenuItem.Text = "File Template Test"
        ' 
        ' mnuStepperValve
        ' 
        mnuStepperValve.Name = "mnuStepperValve"
        mnuStepperValve.Size = New Size(211, 26)
        mnuStepperValve.Text = "Stepper Valve"
        ' 
        ' SoundTestToolStripMenuItem
        ' 
        SoundTestToolStripMenuItem.Name = "SoundTestToolStripMenuItem"
        SoundTestToolStripMenuItem.Size = New Size(211, 26)
        SoundTestToolStripMenuItem.Text = "Sound Test"
        ' 
        ' ScreenGrabTestToolStripMenuItem
        ' 
        ScreenGrabTestToolStripMenuItem.Name = "ScreenGrabTestToolStripMenuItem"
        ScreenGrabTestToolStripMenuItem.Size = New Size(211, 26)
        ScreenGrabTestToolStripMenuItem.Text = "Screen Grab Test"
        ' 
        ' FixersToolStripMenuItem
        ' 
        FixersToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {RepairHistoryFromScanItemsToolStripMenuItem})
        FixersToolStripMenuItem.Name = "FixersToolStripMenuItem"
        FixersToolStripMenuItem.Size = New Size(333, 26)
        FixersToolStripMenuItem.Text = "Fix"
        ' 
        ' RepairHistoryFromScanItemsToolStripMenuItem
        ' 
        RepairHistoryFromScanItemsToolStripMenuItem.Name = "RepairHistoryFromScanItemsToolStripMenuItem"
        RepairHistoryFromScanItemsToolStripMenuItem.Size = New Size(293, 26)
        RepairHistoryFromScanItemsToolStripMenuItem.Text = "Repair History from ScanItems"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(330, 6)
        ' 
        ' UniversalTagPickerToolStripMenuItem1
        ' 
        UniversalTagPickerToolStripMenuItem1.Name = "UniversalTagPickerToolStripMenuItem1"
        UniversalTagPickerToolStripMenuItem1.Size = New Size(333, 26)
        UniversalTagPickerToolStripMenuItem1.Text = "Universal Tag Picker"
        ' 
        ' DataDumpToolStripMenuItem
        ' 
        DataDumpToolStripMenuItem.Name = "DataDumpToolStripMenuItem"
        DataDumpToolStripMenuItem.Size = New Size(333, 26)
        DataDumpToolStripMenuItem.Text = "Data Dump"
        ' 
        ' ToolStripSeparator17
        ' 
        ToolStripSeparator17.Name = "ToolStripSeparator17"
        ToolStripSeparator17.Size = New Size(330, 6)
        ' 
        ' SendTestMailToolStripMenuItem
        ' 
        SendTestMailToolStripMenuItem.Name = "SendTestMailToolStripMenuItem"
        SendTestMailToolStripMenuItem.Size = New Size(333, 26)
        SendTestMailToolStripMenuItem.Text = "Send Test Mail"
        ' 
        ' DeserializeToolStripMenuItem
        ' 
        DeserializeToolStripMenuItem.Name = "DeserializeToolStripMenuItem"
        DeserializeToolStripMenuItem.Size = New Size(333, 26)
        DeserializeToolStripMenuItem.Text = "Deserialize"
        ' 
        ' RestoreFilesToolStripMenuItem
        ' 
        RestoreFilesToolStripMenuItem.Name = "RestoreFilesToolStripMenuItem"
        RestoreFilesToolStripMenuItem.Size = New Size(333, 26)
        RestoreFilesToolStripMenuItem.Text = "Restore Files"
        ' 
        ' BarCodesToolStripMenuItem
        ' 
        BarCodesToolStripMenuItem.Name = "BarCodesToolStripMenuItem"
        BarCodesToolStripMenuItem.Size = New Size(333, 26)
        BarCodesToolStripMenuItem.Text = "Bar Codes"
        ' 
        ' RequestMonitorToolStripMenuItem
        ' 
        RequestMonitorToolStripMenuItem.Name = "RequestMonitorToolStripMenuItem"
        RequestMonitorToolStripMenuItem.Size = New Size(333, 26)
        RequestMonitorToolStripMenuItem.Text = "Request Monitor"
        ' 
        ' ToolStripSeparator19
        ' 
        ToolStripSeparator19.Name = "ToolStripSeparator19"
        ToolStripSeparator19.Size = New Size(330, 6)
        ' 
        ' FilesToolStripMenuItem
        ' 
        FilesToolStripMenuItem.Name = "FilesToolStripMenuItem"
        FilesToolStripMenuItem.Size = New Size(333, 26)
        FilesToolStripMenuItem.Text = "Files"
        ' 
        ' SerialToolStripMenuItem
        ' 
        SerialToolStripMenuItem.Name = "SerialToolStripMenuItem"
        SerialToolStripMenuItem.Size = New Size(333, 26)
        SerialToolStripMenuItem.Text = "Flowmeter Tools"
        ' 
        ' UpdateComputerIPAddressToolStripMenuItem
        ' 
        UpdateComputerIPAddressToolStripMenuItem.Name = "UpdateComputerIPAddressToolStripMenuItem"
        UpdateComputerIPAddressToolStripMenuItem.Size = New Size(333, 26)
        UpdateComputerIPAddressToolStripMenuItem.Text = "Update Computer IP Address"
        ' 
        ' ExtractBackupToolStripMenuItem
        ' 
        ExtractBackupToolStripMenuItem.Name = "ExtractBackupToolStripMenuItem"
        ExtractBackupToolStripMenuItem.Size = New Size(333, 26)
        ExtractBackupToolStripMenuItem.Text = "Extract Backup"
        ' 
        ' VideoToolToolStripMenuItem
        ' 
        VideoToolToolStripMenuItem.Name = "VideoToolToolStripMenuItem"
        VideoToolToolStripMenuItem.Size = New Size(333, 26)
        VideoToolToolStripMenuItem.Text = "Screen Recordings"
        ' 
        ' PerformancePoolToolStripMenuItem
        ' 
        PerformancePoolToolStripMenuItem.Name = "PerformancePoolToolStripMenuItem"
        PerformancePoolToolStripMenuItem.Size = New Size(333, 26)
        PerformancePoolToolStripMenuItem.Text = "Performance Pool"
        ' 
        ' DataImporterToolStripMenuItem
        ' 
        DataImporterToolStripMenuItem.Name = "DataImporterToolStripMenuItem"
        DataImporterToolStripMenuItem.Size = New Size(333, 26)
        DataImporterToolStripMenuItem.Text = "Data Importer"
        ' 
        ' PluginsToolStripMenuItem
        ' 
        PluginsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {PluginViewerToolStripMenuItem, ToolStripSeparator22})
        PluginsToolStripMenuItem.Name = "PluginsToolStripMenuItem"
        PluginsToolStripMenuItem.Size = New Size(224, 26)
        PluginsToolStripMenuItem.Text = "Plugins"
        ' 
        ' PluginViewerToolStripMenuItem
        ' 
        PluginViewerToolStripMenuItem.Name = "PluginViewerToolStripMenuItem"
        PluginViewerToolStripMenuItem.Size = New Size(182, 26)
        PluginViewerToolStripMenuItem.Text = "Plugin Viewer"
        ' 
        ' ToolStripSeparator22
        ' 
        ToolStripSeparator22.Name = "ToolStripSeparator22"
        ToolStripSeparator22.Size = New Size(179, 6)
        ' 
        ' AnalyticsToolStripMenuItem
        ' 
        AnalyticsToolStripMenuItem.Name = "AnalyticsToolStripMenuItem"
        AnalyticsToolStripMenuItem.Size = New Size(224, 26)
        AnalyticsToolStripMenuItem.Text = "Analytics"
        ' 
        ' ToolStripSeparator9
        ' 
        ToolStripSeparator9.Name = "ToolStripSeparator9"
        ToolStripSeparator9.Size = New Size(221, 6)
        ' 
        ' SecurityToolStripMenuItem1
        ' 
        SecurityToolStripMenuItem1.Name = "SecurityToolStripMenuItem1"
        SecurityToolStripMenuItem1.Size = New Size(224, 26)
        SecurityToolStripMenuItem1.Text = "Security"
        ' 
        ' ToolStripSeparator4
        ' 
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New Size(221, 6)
        ' 
        ' TranslationToolStripMenuItem
        ' 
        TranslationToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {GenerateTranslationCSVToolStripMenuItem})
        TranslationToolStripMenuItem.Name = "TranslationToolStripMenuItem"
        TranslationToolStripMenuItem.Size = New Size(224, 26)
        TranslationToolStripMenuItem.Text = "Translation"
        ' 
        ' GenerateTranslationCSVToolStripMenuItem
        ' 
        GenerateTranslationCSVToolStripMenuItem.Name = "GenerateTranslationCSVToolStripMenuItem"
        GenerateTranslationCSVToolStripMenuItem.Size = New Size(258, 26)
        GenerateTranslationCSVToolStripMenuItem.Text = "Generate Translation CSV"
        ' 
        ' ToolStripSeparator23
        ' 
        ToolStripSeparator23.Name = "ToolStripSeparator23"
        ToolStripSeparator23.Size = New Size(221, 6)
        ' 
        ' CustomizationsToolStripMenuItem
        ' 
        CustomizationsToolStripMenuItem.Name = "CustomizationsToolStripMenuItem"
        CustomizationsToolStripMenuItem.Size = New Size(224, 26)
        CustomizationsToolStripMenuItem.Text = "Customizations"
        ' 
        ' mnuDesigners
        ' 
        mnuDesigners.DropDownItems.AddRange(New ToolStripItem() {ExtrasToolStripMenuItem, ToolStripSeparator11, mnuDesigner_PLC, mnuDesigner_Tag, ToolStripSeparator12, mnuDesigner_Table, mnuRecipe, mnuOutputMappings, mnuCycles, mnuCircuits, ToolStripSeparator13, mnuIdLookup, mnuScanItems, ToolStripSeparator21, mnuManualOperations, AnalogCalibrationsToolStripMenuItem, ToolStripSeparator20, mnuDesignerEnvironment, ExpressionDesignerToolStripMenuItem, SnifferTestsToolStripMenuItem})
        mnuDesigners.Name = "mnuDesigners"
        mnuDesigners.Size = New Size(224, 26)
        mnuDesigners.Text = "Designers"
        ' 
        ' ExtrasToolStripMenuItem
        ' 
        ExtrasToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {AutoStartsToolStripMenuItem1, StreamSamplingsToolStripMenuItem, ToolStripSeparator8, PrintLayoutsToolStripMenuItem, PrintMappingsToolStripMenuItem, PrintLinksToolStripMenuItem, ToolStripSeparator10, InficonsToolStripMenuItem1, FlowMetersToolStripMenuItem1, ModbusToolStripMenuItem, mnuGenericSerialDevices, LeakLocationsPromptToolStripMenuItem, ToolStripSeparator14, KeyComponentToolStripMenuItem, WatchdogToolStripMenuItem, FileUploadConfigurationToolStripMenuItem, ToolStripSeparator15, FileTemplatesToolStripMenuItem, ScheduledTasksToolStripMenuItem1, PeriodicBackupsToolStripMenuItem, SisterSystemsToolStripMenuItem, ToolStripSeparator16, MailToolStripMenuItem, NotificationToolStripMenuItem, FluidCalibrationToolStripMenuItem})
        ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        ExtrasToolStripMenuItem.Size = New Size(224, 26)
        ExtrasToolStripMenuItem.Text = "Extras"
        ' 
        ' AutoStartsToolStripMenuItem1
        ' 
        AutoStartsToolStripMenuItem1.Name = "AutoStartsToolStripMenuItem1"
        AutoStartsToolStripMenuItem1.Size = New Size(263, 26)
        AutoStartsToolStripMenuItem1.Text = "Auto Starts"
        ' 
        ' StreamSamplingsToolStripMenuItem
        ' 
        StreamSamplingsToolStripMenuItem.Name = "StreamSamplingsToolStripMenuItem"
        StreamSamplingsToolStripMenuItem.Size = New Size(263, 26)
        StreamSamplingsToolStripMenuItem.Text = "Stream Samplings"
        ' 
        ' ToolStripSeparator8
        ' 
        ToolStripSeparator8.Name = "ToolStripSeparator8"
        ToolStripSeparator8.Size = New Size(260, 6)
        ' 
        ' PrintLayoutsToolStripMenuItem
        ' 
        PrintLayoutsToolStripMenuItem.Name = "PrintLayoutsToolStripMenuItem"
        PrintLayoutsToolStripMenuItem.Size = New Size(263, 26)
        PrintLayoutsToolStripMenuItem.Text = "Print Layouts"
        ' 
        ' PrintMappingsToolStripMenuItem
        ' 
        PrintMappingsToolStripMenuItem.Name = "PrintMappingsToolStripMenuItem"
        PrintMappingsToolStripMenuItem.Size = New Size(263, 26)
        PrintMappingsToolStripMenuItem.Text = "Print Mappings"
        ' 
        ' PrintLinksToolStripMenuItem
        ' 
        PrintLinksToolStripMenuItem.Name = "PrintLinksToolStripMenuItem"
        PrintLinksToolStripMenuItem.Size = New Size(263, 26)
        PrintLinksToolStripMenuItem.Text = "Print Links"
        ' 
        ' ToolStripSeparator10
        ' 
        ToolStripSeparator10.Name = "ToolStripSeparator10"
        ToolStripSeparator10.Size = New Size(260, 6)
        ' 
        ' InficonsToolStripMenuItem1
        ' 
        InficonsToolStripMenuItem1.Name = "InficonsToolStripMenuItem1"
        InficonsToolStripMenuItem1.Size = New Size(263, 26)
        InficonsToolStripMenuItem1.Text = "Inficons"
        ' 
        ' FlowMetersToolStripMenuItem1
        ' 
        FlowMetersToolStripMenuItem1.Name = "FlowMetersToolStripMenuItem1"
        FlowMetersToolStripMenuItem1.Size = New Size(263, 26)
        FlowMetersToolStripMenuItem1.Text = "Flow Meters"
        ' 
        ' ModbusToolStripMenuItem
        ' 
        ModbusToolStripMenuItem.Name = "ModbusToolStripMenuItem"
        ModbusToolStripMenuItem.Size = New Size(263, 26)
        ModbusToolStripMenuItem.Text = "Modbus"
        ' 
        ' mnuGenericSerialDevices
        ' 
        mnuGenericSerialDevices.Name = "mnuGenericSerialDevices"
        mnuGenericSerialDevices.Size = New Size(263, 26)
        mnuGenericSerialDevices.Text = "Generic Serial Devices"
        ' 
        ' LeakLocationsPromptToolStripMenuItem
        ' 
        LeakLocationsPromptToolStripMenuItem.Name = "LeakLocationsPromptToolStripMenuItem"
        LeakLocationsPromptToolStripMenuItem.Size = New Size(263, 26)
        LeakLocationsPromptToolStripMenuItem.Text = "Leak Locations Prompt"
        ' 
        ' ToolStripSeparator14
        ' 
        ToolStripSeparator14.Name = "ToolStripSeparator14"
        ToolStripSeparator14.Size = New Size(260, 6)
        ' 
        ' KeyComponentToolStripMenuItem
        ' 
        KeyComponentToolStripMenuItem.Name = "KeyComponentToolStripMenuItem"
        KeyComponentToolStripMenuItem.Size = New Size(263, 26)
        KeyComponentToolStripMenuItem.Text = "Key Component"
        ' 
        ' WatchdogToolStripMenuItem
        ' 
        WatchdogToolStripMenuItem.Name = "WatchdogToolStripMenuItem"
        WatchdogToolStripMenuItem.Size = New Size(263, 26)
        WatchdogToolStripMenuItem.Text = "Watchdog"
        ' 
        ' FileUploadConfigurationToolStripMenuItem
        ' 
        FileUploadConfigurationToolStripMenuItem.Name = "FileUploadConfigurationToolStripMenuItem"
        FileUploadConfigurationToolStripMenuItem.Size = New Size(263, 26)
        FileUploadConfigurationToolStripMenuItem.Text = "File Upload Configuration"
        ' 
        ' ToolStripSeparator15
        ' 
        ToolStripSeparator15.Name = "ToolStripSeparator15"
        ToolStripSeparator15.Size = New Size(260, 6)
        ' 
        ' FileTemplatesToolStripMenuItem
        ' 
        FileTemplatesToolStripMenuItem.Name = "FileTemplatesToolStripMenuItem"
        FileTemplatesToolStripMenuItem.Size = New Size(263, 26)
        FileTemplatesToolStripMenuItem.Text = "File Templates"
        ' 
        ' ScheduledTasksToolStripMenuItem1
        ' 
        ScheduledTasksToolStripMenuItem1.Name = "ScheduledTasksToolStripMenuItem1"
        ScheduledTasksToolStripMenuItem1.Size = New Size(263, 26)
        ScheduledTasksToolStripMenuItem1.Text = "Scheduled Tasks"
        ' 
        ' PeriodicBackupsToolStripMenuItem
        ' 
        PeriodicBackupsToolStripMenuItem.Name = "PeriodicBackupsToolStripMenuItem"
        PeriodicBackupsToolStripMenuItem.Size = New Size(263, 26)
        PeriodicBackupsToolStripMenuItem.Text = "Periodic Backups"
        ' 
        ' SisterSystemsToolStripMenuItem
        ' 
        SisterSystemsToolStripMenuItem.Name = "SisterSystemsToolStripMenuItem"
        SisterSystemsToolStripMenuItem.Size = New Size(263, 26)
        SisterSystemsToolStripMenuItem.Text = "Sister Systems"
        ' 
        ' ToolStripSeparator16
        ' 
        ToolStripSeparator16.Name = "ToolStripSeparator16"
        ToolStripSeparator16.Size = New Size(260, 6)
        ' 
        ' MailToolStripMenuItem
        ' 
        MailToolStripMenuItem.Name = "MailToolStripMenuItem"
        MailToolStripMenuItem.Size = New Size(263, 26)
        MailToolStripMenuItem.Text = "Mail"
        ' 
        ' NotificationToolStripMenuItem
        ' 
        NotificationToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {DataSourcesToolStripMenuItem, RulesToolStripMenuItem, RulesUpdatedToolStripMenuItem, AliasToolStripMenuItem, ToolStripSeparator18, NotificationMainScreenToolStripMenuItem})
        NotificationToolStripMenuItem.Name = "NotificationToolStripMenuItem"
        NotificationToolStripMenuItem.Size = New Size(263, 26)
        NotificationToolStripMenuItem.Text = "Notification"
        ' 
        ' DataSourcesToolStripMenuItem
        ' 
        DataSourcesToolStripMenuItem.Name = "DataSourcesToolStripMenuItem"
        DataSourcesToolStripMenuItem.Size = New Size(256, 26)
        DataSourcesToolStripMenuItem.Text = "Data Sources"
        ' 
        ' RulesToolStripMenuItem
        ' 
        RulesToolStripMenuItem.Name = "RulesToolStripMenuItem"
        RulesToolStripMenuItem.Size = New Size(256, 26)
        RulesToolStripMenuItem.Text = "Rules"
        ' 
        ' RulesUpdatedToolStripMenuItem
        ' 
        RulesUpdatedToolStripMenuItem.Name = "RulesUpdatedToolStripMenuItem"
        RulesUpdatedToolStripMenuItem.Size = New Size(256, 26)
        RulesUpdatedToolStripMenuItem.Text = "Rules (Updated)"
        ' 
        ' AliasToolStripMenuItem
        ' 
        AliasToolStripMenuItem.Name = "AliasToolStripMenuItem"
        AliasToolStripMenuItem.Size = New Size(256, 26)
        AliasToolStripMenuItem.Text = "Alias"
        ' 
        ' ToolStripSeparator18
        ' 
        ToolStripSeparator18.Name = "ToolStripSeparator18"
        ToolStripSeparator18.Size = New Size(253, 6)
        ' 
        ' NotificationMainScreenToolStripMenuItem
        ' 
        NotificationMainScreenToolStripMenuItem.Name = "NotificationMainScreenToolStripMenuItem"
        NotificationMainScreenToolStripMenuItem.Size = New Size(256, 26)
        NotificationMainScreenToolStripMenuItem.Text = "Notification Main Screen"
        ' 
        ' ToolStripSeparator11
        ' 
        ToolStripSeparator11.Name = "ToolStripSeparator11"
        ToolStripSeparator11.Size = New Size(221, 6)
        ' 
        ' mnuDesigner_PLC
        ' 
        mnuDesigner_PLC.Name = "mnuDesigner_PLC"
        mnuDesigner_PLC.Size = New Size(224, 26)
        mnuDesigner_PLC.Text = "PLC"
        ' 
        ' mnuDesigner_Tag
        ' 
        mnuDesigner_Tag.Name = "mnuDesigner_Tag"
        mnuDesigner_Tag.Size = New Size(224, 26)
        mnuDesigner_Tag.Text = "Tags"
        ' 
        ' ToolStripSeparator12
        ' 
        ToolStripSeparator12.Name = "ToolStripSeparator12"
        ToolStripSeparator12.Size = New Size(221, 6)
        ' 
        ' mnuDesigner_Table
        ' 
        mnuDesigner_Table.Name = "mnuDesigner_Table"
        mnuDesigner_Table.Size = New Size(224, 26)
        mnuDesigner_Table.Text = "Table"
        ' 
        ' mnuRecipe
        ' 
        mnuRecipe.Name = "mnuRecipe"
        mnuRecipe.Size = New Size(224, 26)
        mnuRecipe.Text = "Recipes"
        ' 
        ' mnuOutputMappings
        ' 
        mnuOutputMappings.Name = "mnuOutputMappings"
        mnuOutputMappings.Size = New Size(224, 26)
        mnuOutputMappings.Text = "Output Mappings"
        ' 
        ' mnuCycles
        ' 
        mnuCycles.Name = "mnuCycles"
        mnuCycles.Size = New Size(224, 26)
        mnuCycles.Text = "Cycles"
        ' 
        ' mnuCircuits
        ' 
        mnuCircuits.Name = "mnuCircuits"
        mnuCircuits.Size = New Size(224, 26)
        mnuCircuits.Text = "Circuits"
        ' 
        ' ToolStripSeparator13
        ' 
        ToolStripSeparator13.Name = "ToolStripSeparator13"
        ToolStripSeparator13.Size = New Size(221, 6)
        ' 
        ' mnuIdLookup
        ' 
        mnuIdLookup.Name = "mnuIdLookup"
        mnuIdLookup.Size = New Size(224, 26)
        mnuIdLookup.Text = "ID Lookups"
        ' 
        ' mnuScanItems
        ' 
        mnuScanItems.Name = "mnuScanItems"
        mnuScanItems.Size = New Size(224, 26)
        mnuScanItems.Text = "Scan Items"
        ' 
        ' ToolStripSeparator21
        ' 
        ToolStripSeparator21.Name = "ToolStripSeparator21"
        ToolStripSeparator21.Size = New Size(221, 6)
        ' 
        ' mnuManualOperations
        ' 
        mnuManualOperations.DropDownItems.AddRange(New ToolStripItem() {NewFormToolStripMenuItem, LegacyToolStripMenuItem})
        mnuManualOperations.Name = "mnuManualOperations"
        mnuManualOperations.Size = New Size(224, 26)
        mnuManualOperations.Text = "Manual Operations"
        ' 
        ' NewFormToolStripMenuItem
        ' 
        NewFormToolStripMenuItem.Name = "NewFormToolStripMenuItem"
        NewFormToolStripMenuItem.Size = New Size(156, 26)
        NewFormToolStripMenuItem.Text = "Tree View"
        ' 
        ' LegacyToolStripMenuItem
        ' 
        LegacyToolStripMenuItem.Name = "LegacyToolStripMenuItem"
        LegacyToolStripMenuItem.Size = New Size(156, 26)
        LegacyToolStripMenuItem.Text = "Legacy"
        ' 
        ' AnalogCalibrationsToolStripMenuItem
        ' 
        AnalogCalibrationsToolStripMenuItem.Name = "AnalogCalibrationsToolStripMenuItem"
        AnalogCalibrationsToolStripMenuItem.Size = New Size(224, 26)
        AnalogCalibrationsToolStripMenuItem.Text = "Analog Calibrations"
        ' 
        ' ToolStripSeparator20
        ' 
        ToolStripSeparator20.Name = "ToolStripSeparator20"
        ToolStripSeparator20.Size = New Size(221, 6)
        ' 
        ' mnuDesignerEnvironment
        ' 
        mnuDesignerEnvironment.Name = "mnuDesignerEnvironment"
        mnuDesignerEnvironment.Size = New Size(224, 26)
        mnuDesignerEnvironment.Text = "Environment"
        ' 
        ' ExpressionDesignerToolStripMenuItem
        ' 
        ExpressionDesignerToolStripMenuItem.Name = "ExpressionDesignerToolStripMenuItem"
        ExpressionDesignerToolStripMenuItem.Size = New Size(224, 26)
        ExpressionDesignerToolStripMenuItem.Text = "Expressions"
        ' 
        ' SnifferTestsToolStripMenuItem
        ' 
        SnifferTestsToolStripMenuItem.Name = "SnifferTestsToolStripMenuItem"
        SnifferTestsToolStripMenuItem.Size = New Size(224, 26)
        SnifferTestsToolStripMenuItem.Text = "Sniffer Tests"
        ' 
        ' mnuWindow
        ' 
        mnuWindow.Name = "mnuWindow"
        mnuWindow.Size = New Size(84, 24)
        mnuWindow.Text = "Windows"
        ' 
        ' CustomizationUtilitiesToolStripMenuItem
        ' 
        CustomizationUtilitiesToolStripMenuItem.Name = "CustomizationUtilitiesToolStripMenuItem"
        CustomizationUtilitiesToolStripMenuItem.Size = New Size(172, 24)
        CustomizationUtilitiesToolStripMenuItem.Text = "Customization Utilities"
        CustomizationUtilitiesToolStripMenuItem.Visible = False
        ' 
        ' Timer1
        ' 
        Timer1.Enabled = True
        Timer1.Interval = 2000
        ' 
        ' FluidCalibrationToolStripMenuItem
        ' 
        FluidCalibrationToolStripMenuItem.Name = "FluidCalibrationToolStripMenuItem"
        FluidCalibrationToolStripMenuItem.Size = New Size(263, 26)
        FluidCalibrationToolStripMenuItem.Text = "Fluid Calibration"
        ' 
        ' frmDataServConsole
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1217, 587)
        Controls.Add(mnuMain)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        IsMdiContainer = True
        MainMenuStrip = mnuMain
        Margin = New Padding(4, 4, 4, 4)
        Name = "frmDataServConsole"
        Text = "CyreTor, Inc. DataServ 3.0"
        mnuMain.ResumeLayout(False)
        mnuMain.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
