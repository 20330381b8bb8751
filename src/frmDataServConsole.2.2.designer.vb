Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmDataServConsole))
        mnuMain = New System.Windows.Forms.MenuStrip()
        mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        mnuData = New System.Windows.Forms.ToolStripMenuItem()
        DropFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        mnuShowHMI = New System.Windows.Forms.ToolStripMenuItem()
        HideAndShowHMIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        RestartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        mnuDataMonitor = New System.Windows.Forms.ToolStripMenuItem()
        mnuLog = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        FlowTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        UtilitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuTetraComms = New System.Windows.Forms.ToolStripMenuItem()
        mnuOracleTests = New System.Windows.Forms.ToolStripMenuItem()
        HypotSetupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        seperatorTetraComms = New System.Windows.Forms.ToolStripSeparator()
        XMLToMultilineStringDeclarationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        EncapsulateImageToBase64StringToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        DisplayObjectMultiplyerToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        TestsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        TernaryTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ParseTestToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        LeakPromptTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        InputPromptTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        FileUploadTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        SerialTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        PluginTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        FileTemplateTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuStepperValve = New System.Windows.Forms.ToolStripMenuItem()
        SoundTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ScreenGrabTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        FixersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        RepairHistoryFromScanItemsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        UniversalTagPickerToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        DataDumpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        TagSnapshotToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        SendTestMailToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        RestoreFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        BarCodesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        RequestMonitorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator()
        FilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        SerialToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        UpdateComputerIPAddressToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ExtractBackupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        VideoToolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        PerformancePoolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        DataImporterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        PluginsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        PluginViewerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator()
        AnalyticsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        SecurityToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        TranslationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        GenerateTranslationCSVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator23 = New System.Windows.Forms.ToolStripSeparator()
        CustomizationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuDesigners = New System.Windows.Forms.ToolStripMenuItem()
        ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        AutoStartsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        StreamSamplingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        PrintLayoutsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        PrintMappingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        PrintLinksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        InficonsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        FlowMetersToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        ModbusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuGenericSerialDevices = New System.Windows.Forms.ToolStripMenuItem()
        LeakLocationsPromptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        KeyComponentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        WatchdogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        FileUploadConfigurationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        FileTemplatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ScheduledTasksToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        PeriodicBackupsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        SisterSystemsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        MailToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        NotificationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        DataSourcesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        RulesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        RulesUpdatedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        AliasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator()
        NotificationMainScreenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        mnuDesigner_PLC = New System.Windows.Forms.ToolStripMenuItem()
        mnuDesigner_Tag = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        mnuDesigner_Table = New System.Windows.Forms.ToolStripMenuItem()
        mnuDesigner_WorkOrders = New System.Windows.Forms.ToolStripMenuItem()
        mnuRecipe = New System.Windows.Forms.ToolStripMenuItem()
        mnuOutputMappings = New System.Windows.Forms.ToolStripMenuItem()
        mnuCycles = New System.Windows.Forms.ToolStripMenuItem()
        mnuCircuits = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        mnuIdLookup = New System.Windows.Forms.ToolStripMenuItem()
        mnuScanItems = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator()
        mnuManualOperations = New System.Windows.Forms.ToolStripMenuItem()
        NewFormToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        LegacyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        AnalogCalibrationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        FluidCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator()
        mnuDesignerEnvironment = New System.Windows.Forms.ToolStripMenuItem()
        ExpressionDesignerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        SnifferTestsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuWindow = New System.Windows.Forms.ToolStripMenuItem()
        CustomizationUtilitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuUpdateDS = New System.Windows.Forms.ToolStripMenuItem()
        mnuIgnoreAllUpdates = New System.Windows.Forms.ToolStripMenuItem()
        mnuIgnoreCurrentUpdate = New System.Windows.Forms.ToolStripMenuItem()
        mnuApplyUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Timer1 = New System.Windows.Forms.Timer(components)
        mnuMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' mnuMain
        ' 
        mnuMain.ImageScalingSize = New System.Drawing.Size(20, 20)
        mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {mnuFile, mnuAdmin, mnuWindow, CustomizationUtilitiesToolStripMenuItem, mnuUpdateDS})
        mnuMain.Location = New System.Drawing.Point(0, 0)
        mnuMain.MdiWindowListItem = mnuWindow
        mnuMain.Name = "mnuMain"
        mnuMain.Padding = New System.Windows.Forms.Padding(5, 2, 0, 2)
        mnuMain.Size = New System.Drawing.Size(1217, 28)
        mnuMain.TabIndex = 1
        mnuMain.Text = "MenuStrip1"
        ' 
        ' mnuFile
        ' 
        mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuData, DropFilesToolStripMenuItem, ToolStripSeparator7, mnuShowHMI, HideAndShowHMIToolStripMenuItem, ToolStripSeparator6, RestartToolStripMenuItem, ToolStripSeparator5, mnuExit})
        mnuFile.Name = "mnuFile"
        mnuFile.Size = New System.Drawing.Size(46, 24)
        mnuFile.Text = "File"
        ' 
        ' mnuData
        ' 
        mnuData.Name = "mnuData"
        mnuData.Size = New System.Drawing.Size(225, 26)
        mnuData.Text = "Data"
        ' 
        ' DropFilesToolStripMenuItem
        ' 
        DropFilesToolStripMenuItem.Name = "DropFilesToolStripMenuItem"
        DropFilesToolStripMenuItem.Size = New System.Drawing.Size(225, 26)
        DropFilesToolStripMenuItem.Text = "Update Files"
        ' 
        ' ToolStripSeparator7
        ' 
        ToolStripSeparator7.Name = "ToolStripSeparator7"
        ToolStripSeparator7.Size = New System.Drawing.Size(222, 6)
        ' 
        ' mnuShowHMI
        ' 
        mnuShowHMI.Name = "mnuShowHMI"
        mnuShowHMI.Size = New System.Drawing.Size(225, 26)
        mnuShowHMI.Text = "Show HMI"
        ' 
        ' HideAndShowHMIToolStripMenuItem
        ' 
        HideAndShowHMIToolStripMenuItem.Name = "HideAndShowHMIToolStripMenuItem"
        HideAndShowHMIToolStripMenuItem.Size = New System.Drawing.Size(225, 26)
        HideAndShowHMIToolStripMenuItem.Text = "Hide and Show HMI"
        ' 
        ' ToolStripSeparator6
        ' 
        ToolStripSeparator6.Name = "ToolStripSeparator6"
        ToolStripSeparator6.Size = New System.Drawing.Size(222, 6)
        ' 
        ' RestartToolStripMenuItem
        ' 
        RestartToolStripMenuItem.Name = "RestartToolStripMenuItem"
        RestartToolStripMenuItem.Size = New System.Drawing.Size(225, 26)
        RestartToolStripMenuItem.Text = "Restart"
        ' 
        ' ToolStripSeparator5
        ' 
        ToolStripSeparator5.Name = "ToolStripSeparator5"
        ToolStripSeparator5.Size = New System.Drawing.Size(222, 6)
        ' 
        ' mnuExit
        ' 
        mnuExit.Name = "mnuExit"
        mnuExit.Size = New System.Drawing.Size(225, 26)
        mnuExit.Text = "E&xit"
        ' 
        ' mnuAdmin
        ' 
        mnuAdmin.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuDataMonitor, mnuLog, ToolStripSeparator3, FlowTestToolStripMenuItem, UtilitiesToolStripMenuItem, PluginsToolStripMenuItem, AnalyticsToolStripMenuItem, ToolStripSeparator9, SecurityToolStripMenuItem1, ToolStripSeparator4, TranslationToolStripMenuItem, ToolStripSeparator23, CustomizationsToolStripMenuItem, mnuDesigners})
        mnuAdmin.Name = "mnuAdmin"
        mnuAdmin.Size = New System.Drawing.Size(67, 24)
        mnuAdmin.Text = "Admin"
        ' 
        ' mnuDataMonitor
        ' 
        mnuDataMonitor.Name = "mnuDataMonitor"
        mnuDataMonitor.Size = New System.Drawing.Size(224, 26)
        mnuDataMonitor.Text = "Data Monitor"
        ' 
        ' mnuLog
        ' 
        mnuLog.Name = "mnuLog"
        mnuLog.Size = New System.Drawing.Size(224, 26)
        mnuLog.Text = "Show Log"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New System.Drawing.Size(221, 6)
        ' 
        ' FlowTestToolStripMenuItem
        ' 
        FlowTestToolStripMenuItem.Name = "FlowTestToolStripMenuItem"
        FlowTestToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        FlowTestToolStripMenuItem.Text = "FlowTest"
        ' 
        ' UtilitiesToolStripMenuItem
        ' 
        UtilitiesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuTetraComms, mnuOracleTests, HypotSetupToolStripMenuItem, seperatorTetraComms, XMLToMultilineStringDeclarationToolStripMenuItem, EncapsulateImageToBase64StringToolStripMenuItem1, DisplayObjectMultiplyerToolStripMenuItem1, ToolStripSeparator1, TestsToolStripMenuItem, FixersToolStripMenuItem, ToolStripSeparator2, UniversalTagPickerToolStripMenuItem1, DataDumpToolStripMenuItem, TagSnapshotToolStripMenuItem, ToolStripSeparator17, SendTestMailToolStripMenuItem, RestoreFilesToolStripMenuItem, BarCodesToolStripMenuItem, RequestMonitorToolStripMenuItem, ToolStripSeparator19, FilesToolStripMenuItem, SerialToolStripMenuItem, UpdateComputerIPAddressToolStripMenuItem, ExtractBackupToolStripMenuItem, VideoToolToolStripMenuItem, PerformancePoolToolStripMenuItem, DataImporterToolStripMenuItem})
        UtilitiesToolStripMenuItem.Name = "UtilitiesToolStripMenuItem"
        UtilitiesToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        UtilitiesToolStripMenuItem.Text = "Utilities"
        ' 
        ' mnuTetraComms
        ' 
        mnuTetraComms.Name = "mnuTetraComms"
        mnuTetraComms.Size = New System.Drawing.Size(333, 26)
        mnuTetraComms.Text = "Tetra COMMS"
        mnuTetraComms.Visible = False
        ' 
        ' mnuOracleTests
        ' 
        mnuOracleTests.Name = "mnuOracleTests"
        mnuOracleTests.Size = New System.Drawing.Size(333, 26)
        mnuOracleTests.Text = "Oracle Tests (Fendeno)"
        mnuOracleTests.Visible = False
        ' 
        ' HypotSetupToolStripMenuItem
        ' 
        HypotSetupToolStripMenuItem.Name = "HypotSetupToolStripMenuItem"
        HypotSetupToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        HypotSetupToolStripMenuItem.Text = "Hypot Setup"
        ' 
        ' seperatorTetraComms
        ' 
        seperatorTetraComms.Name = "seperatorTetraComms"
        seperatorTetraComms.Size = New System.Drawing.Size(330, 6)
        seperatorTetraComms.Visible = False
        ' 
        ' XMLToMultilineStringDeclarationToolStripMenuItem
        ' 
        XMLToMultilineStringDeclarationToolStripMenuItem.Name = "XMLToMultilineStringDeclarationToolStripMenuItem"
        XMLToMultilineStringDeclarationToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        XMLToMultilineStringDeclarationToolStripMenuItem.Text = "XML to Multiline String Declaration"
        ' 
        ' EncapsulateImageToBase64StringToolStripMenuItem1
        ' 
        EncapsulateImageToBase64StringToolStripMenuItem1.Name = "EncapsulateImageToBase64StringToolStripMenuItem1"
        EncapsulateImageToBase64StringToolStripMenuItem1.Size = New System.Drawing.Size(333, 26)
        EncapsulateImageToBase64StringToolStripMenuItem1.Text = "Encapsulate Image to Base 64 String"
        ' 
        ' DisplayObjectMultiplyerToolStripMenuItem1
        ' 
        DisplayObjectMultiplyerToolStripMenuItem1.Name = "DisplayObjectMultiplyerToolStripMenuItem1"
        DisplayObjectMultiplyerToolStripMenuItem1.Size = New System.Drawing.Size(333, 26)
        DisplayObjectMultiplyerToolStripMenuItem1.Text = "Display Object Multiplyer"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New System.Drawing.Size(330, 6)
        ' 
        ' TestsToolStripMenuItem
        ' 
        TestsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {TernaryTestToolStripMenuItem, ParseTestToolStripMenuItem2, LeakPromptTestToolStripMenuItem, InputPromptTestToolStripMenuItem, FileUploadTestToolStripMenuItem, SerialTestToolStripMenuItem, PluginTestToolStripMenuItem, FileTemplateTestToolStripMenuItem, mnuStepperValve, SoundTestToolStripMenuItem, ScreenGrabTestToolStripMenuItem})
        TestsToolStripMenuItem.Name = "TestsToolStripMenuItem"
        TestsToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        TestsToolStripMenuItem.Text = "Tests"
        ' 
        ' TernaryTestToolStripMenuItem
        ' 
        TernaryTestToolStripMenuItem.Name = "TernaryTestToolStripMenuItem"
        TernaryTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        TernaryTestToolStripMenuItem.Text = "Ternary Test"
        ' 
        ' ParseTestToolStripMenuItem2
        ' 
        ParseTestToolStripMenuItem2.Name = "ParseTestToolStripMenuItem2"
        ParseTestToolStripMenuItem2.Size = New System.Drawing.Size(211, 26)
        ParseTestToolStripMenuItem2.Text = "Parse Test"
        ' 
        ' LeakPromptTestToolStripMenuItem
        ' 
        LeakPromptTestToolStripMenuItem.Name = "LeakPromptTestToolStripMenuItem"
        LeakPromptTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        LeakPromptTestToolStripMenuItem.Text = "Leak Prompt Test"
        ' 
        ' InputPromptTestToolStripMenuItem
        ' 
        InputPromptTestToolStripMenuItem.Name = "InputPromptTestToolStripMenuItem"
        InputPromptTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        InputPromptTestToolStripMenuItem.Text = "Input Prompt Test"
        ' 
        ' FileUploadTestToolStripMenuItem
        ' 
        FileUploadTestToolStripMenuItem.Name = "FileUploadTestToolStripMenuItem"
        FileUploadTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        FileUploadTestToolStripMenuItem.Text = "File Upload Test"
        ' 
        ' SerialTestToolStripMenuItem
        ' 
        SerialTestToolStripMenuItem.Name = "SerialTestToolStripMenuItem"
        SerialTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        SerialTestToolStripMenuItem.Text = "Serial Test"
        ' 
        ' PluginTestToolStripMenuItem
        ' 
        PluginTestToolStripMenuItem.Name = "PluginTestToolStripMenuItem"
        PluginTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        PluginTestToolStripMenuItem.Text = "Plugin Test"
        ' 
        ' FileTemplateTestToolStripMenuItem
        ' 
        FileTemplateTestToolStripMenuItem.Name = "FileTemplateTestToolStripMenuItem"
        FileTemplateTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        FileTemplateTestToolStripMenuItem.Text = "File Template Test"
        ' 
        ' mnuStepperValve
        ' 
        mnuStepperValve.Name = "mnuStepperValve"
        mnuStepperValve.Size = New System.Drawing.Size(211, 26)
        mnuStepperValve.Text = "Stepper Valve"
        ' 
        ' SoundTestToolStripMenuItem
        ' 
        SoundTestToolStripMenuItem.Name = "SoundTestToolStripMenuItem"
        SoundTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        SoundTestToolStripMenuItem.Text = "Sound Test"
        ' 
        ' ScreenGrabTestToolStripMenuItem
        ' 
        ScreenGrabTestToolStripMenuItem.Name = "ScreenGrabTestToolStripMenuItem"
        ScreenGrabTestToolStripMenuItem.Size = New System.Drawing.Size(211, 26)
        ScreenGrabTestToolStripMenuItem.Text = "Screen Grab Test"
        ' 
        ' FixersToolStripMenuItem
        ' 
        FixersToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {RepairHistoryFromScanItemsToolStripMenuItem})
        FixersToolStripMenuItem.Name = "FixersToolStripMenuItem"
        FixersToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        FixersToolStripMenuItem.Text = "Fix"
        ' 
        ' RepairHistoryFromScanItemsToolStripMenuItem
        ' 
        RepairHistoryFromScanItemsToolStripMenuItem.Name = "RepairHistoryFromScanItemsToolStripMenuItem"
        RepairHistoryFromScanItemsToolStripMenuItem.Size = New System.Drawing.Size(293, 26)
        RepairHistoryFromScanItemsToolStripMenuItem.Text = "Repair History from ScanItems"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New System.Drawing.Size(330, 6)
        ' 
        ' UniversalTagPickerToolStripMenuItem1
        ' 
        UniversalTagPickerToolStripMenuItem1.Name = "UniversalTagPickerToolStripMenuItem1"
        UniversalTagPickerToolStripMenuItem1.Size = New System.Drawing.Size(333, 26)
        UniversalTagPickerToolStripMenuItem1.Text = "Universal Tag Picker"
        ' 
        ' DataDumpToolStripMenuItem
        ' 
        DataDumpToolStripMenuItem.Name = "DataDumpToolStripMenuItem"
        DataDumpToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        DataDumpToolStripMenuItem.Text = "Data Dump"
        ' 
        ' TagSnapshotToolStripMenuItem
        ' 
        TagSnapshotToolStripMenuItem.Name = "TagSnapshotToolStripMenuItem"
        TagSnapshotToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        TagSnapshotToolStripMenuItem.Text = "Tag Snapshot"
        ' 
        ' ToolStripSeparator17
        ' 
        ToolStripSeparator17.Name = "ToolStripSeparator17"
        ToolStripSeparator17.Size = New System.Drawing.Size(330, 6)
        ' 
        ' SendTestMailToolStripMenuItem
        ' 
        SendTestMailToolStripMenuItem.Name = "SendTestMailToolStripMenuItem"
        SendTestMailToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        SendTestMailToolStripMenuItem.Text = "Send Test Mail"
        ' 
        ' RestoreFilesToolStripMenuItem
        ' 
        RestoreFilesToolStripMenuItem.Name = "RestoreFilesToolStripMenuItem"
        RestoreFilesToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        RestoreFilesToolStripMenuItem.Text = "Restore Files"
        ' 
        ' BarCodesToolStripMenuItem
        ' 
        BarCodesToolStripMenuItem.Name = "BarCodesToolStripMenuItem"
        BarCodesToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        BarCodesToolStripMenuItem.Text = "Bar Codes"
        ' 
        ' RequestMonitorToolStripMenuItem
        ' 
        RequestMonitorToolStripMenuItem.Name = "RequestMonitorToolStripMenuItem"
        RequestMonitorToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        RequestMonitorToolStripMenuItem.Text = "Request Monitor"
        ' 
        ' ToolStripSeparator19
        ' 
        ToolStripSeparator19.Name = "ToolStripSeparator19"
        ToolStripSeparator19.Size = New System.Drawing.Size(330, 6)
        ' 
        ' FilesToolStripMenuItem
        ' 
        FilesToolStripMenuItem.Name = "FilesToolStripMenuItem"
        FilesToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        FilesToolStripMenuItem.Text = "Files"
        ' 
        ' SerialToolStripMenuItem
        ' 
        SerialToolStripMenuItem.Name = "SerialToolStripMenuItem"
        SerialToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        SerialToolStripMenuItem.Text = "Flowmeter Tools"
        ' 
        ' UpdateComputerIPAddressToolStripMenuItem
        ' 
        UpdateComputerIPAddressToolStripMenuItem.Name = "UpdateComputerIPAddressToolStripMenuItem"
        UpdateComputerIPAddressToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        UpdateComputerIPAddressToolStripMenuItem.Text = "Update Computer IP Address"
        ' 
        ' ExtractBackupToolStripMenuItem
        ' 
        ExtractBackupToolStripMenuItem.Name = "ExtractBackupToolStripMenuItem"
        ExtractBackupToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        ExtractBackupToolStripMenuItem.Text = "Extract Backup"
        ' 
        ' VideoToolToolStripMenuItem
        ' 
        VideoToolToolStripMenuItem.Name = "VideoToolToolStripMenuItem"
        VideoToolToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        VideoToolToolStripMenuItem.Text = "Screen Recordings"
        ' 
        ' PerformancePoolToolStripMenuItem
        ' 
        PerformancePoolToolStripMenuItem.Name = "PerformancePoolToolStripMenuItem"
        PerformancePoolToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        PerformancePoolToolStripMenuItem.Text = "Performance Pool"
        ' 
        ' DataImporterToolStripMenuItem
        ' 
        DataImporterToolStripMenuItem.Name = "DataImporterToolStripMenuItem"
        DataImporterToolStripMenuItem.Size = New System.Drawing.Size(333, 26)
        DataImporterToolStripMenuItem.Text = "Data Importer"
        ' 
        ' PluginsToolStripMenuItem
        ' 
        PluginsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {PluginViewerToolStripMenuItem, ToolStripSeparator22})
        PluginsToolStripMenuItem.Name = "PluginsToolStripMenuItem"
        PluginsToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        PluginsToolStripMenuItem.Text = "Plugins"
        ' 
        ' PluginViewerToolStripMenuItem
        ' 
        PluginViewerToolStripMenuItem.Name = "PluginViewerToolStripMenuItem"
        PluginViewerToolStripMenuItem.Size = New System.Drawing.Size(182, 26)
        PluginViewerToolStripMenuItem.Text = "Plugin Viewer"
        ' 
        ' ToolStripSeparator22
        ' 
        ToolStripSeparator22.Name = "ToolStripSeparator22"
        ToolStripSeparator22.Size = New System.Drawing.Size(179, 6)
        ' 
        ' AnalyticsToolStripMenuItem
        ' 
        AnalyticsToolStripMenuItem.Name = "AnalyticsToolStripMenuItem"
        AnalyticsToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        AnalyticsToolStripMenuItem.Text = "Analytics"
        ' 
        ' ToolStripSeparator9
        ' 
        ToolStripSeparator9.Name = "ToolStripSeparator9"
        ToolStripSeparator9.Size = New System.Drawing.Size(221, 6)
        ' 
        ' SecurityToolStripMenuItem1
        ' 
        SecurityToolStripMenuItem1.Name = "SecurityToolStripMenuItem1"
        SecurityToolStripMenuItem1.Size = New System.Drawing.Size(224, 26)
        SecurityToolStripMenuItem1.Text = "Security"
        ' 
        ' ToolStripSeparator4
        ' 
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New System.Drawing.Size(221, 6)
        ' 
        ' TranslationToolStripMenuItem
        ' 
        TranslationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {GenerateTranslationCSVToolStripMenuItem})
        TranslationToolStripMenuItem.Name = "TranslationToolStripMenuItem"
        TranslationToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        TranslationToolStripMenuItem.Text = "Translation"
        ' 
        ' GenerateTranslationCSVToolStripMenuItem
        ' 
        GenerateTranslationCSVToolStripMenuItem.Name = "GenerateTranslationCSVToolStripMenuItem"
        GenerateTranslationCSVToolStripMenuItem.Size = New System.Drawing.Size(258, 26)
        GenerateTranslationCSVToolStripMenuItem.Text = "Generate Translation CSV"
        ' 
        ' ToolStripSeparator23
        ' 
        ToolStripSeparator23.Name = "ToolStripSeparator23"
        ToolStripSeparator23.Size = New System.Drawing.Size(221, 6)
        ' 
        ' CustomizationsToolStripMenuItem
        ' 
        CustomizationsToolStripMenuItem.Name = "CustomizationsToolStripMenuItem"
        CustomizationsToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        CustomizationsToolStripMenuItem.Text = "Customizations"
        ' 
        ' mnuDesigners
        ' 
        mnuDesigners.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {ExtrasToolStripMenuItem, ToolStripSeparator11, mnuDesigner_PLC, mnuDesigner_Tag, ToolStripSeparator12, mnuDesigner_Table, mnuRecipe, mnuOutputMappings, mnuCycles, mnuCircuits, ToolStripSeparator13, mnuIdLookup, mnuScanItems, ToolStripSeparator21, mnuManualOperations, AnalogCalibrationsToolStripMenuItem, FluidCalibrationToolStripMenuItem, ToolStripSeparator20, mnuDesignerEnvironment, mnuDesigner_WorkOrders, ExpressionDesignerToolStripMenuItem, SnifferTestsToolStripMenuItem})
        mnuDesigners.Name = "mnuDesigners"
        mnuDesigners.Size = New System.Drawing.Size(224, 26)
        mnuDesigners.Text = "Designers"
        ' 
        ' ExtrasToolStripMenuItem
        ' 
        ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {AutoStartsToolStripMenuItem1, StreamSamplingsToolStripMenuItem, ToolStripSeparator8, PrintLayoutsToolStripMenuItem, PrintMappingsToolStripMenuItem, PrintLinksToolStripMenuItem, ToolStripSeparator10, InficonsToolStripMenuItem1, FlowMetersToolStripMenuItem1, ModbusToolStripMenuItem, mnuGenericSerialDevices, LeakLocationsPromptToolStripMenuItem, ToolStripSeparator14, KeyComponentToolStripMenuItem, WatchdogToolStripMenuItem, FileUploadConfigurationToolStripMenuItem, ToolStripSeparator15, FileTemplatesToolStripMenuItem, ScheduledTasksToolStripMenuItem1, PeriodicBackupsToolStripMenuItem, SisterSystemsToolStripMenuItem, ToolStripSeparator16, MailToolStripMenuItem, NotificationToolStripMenuItem})
        ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        ExtrasToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        ExtrasToolStripMenuItem.Text = "Extras"
        ' 
        ' AutoStartsToolStripMenuItem1
        ' 
        AutoStartsToolStripMenuItem1.Name = "AutoStartsToolStripMenuItem1"
        AutoStartsToolStripMenuItem1.Size = New System.Drawing.Size(263, 26)
        AutoStartsToolStripMenuItem1.Text = "Auto Starts"
        ' 
        ' StreamSamplingsToolStripMenuItem
        ' 
        StreamSamplingsToolStripMenuItem.Name = "StreamSamplingsToolStripMenuItem"
        StreamSamplingsToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        StreamSamplingsToolStripMenuItem.Text = "Stream Samplings"
        ' 
        ' ToolStripSeparator8
        ' 
        ToolStripSeparator8.Name = "ToolStripSeparator8"
        ToolStripSeparator8.Size = New System.Drawing.Size(260, 6)
        ' 
        ' PrintLayoutsToolStripMenuItem
        ' 
        PrintLayoutsToolStripMenuItem.Name = "PrintLayoutsToolStripMenuItem"
        PrintLayoutsToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        PrintLayoutsToolStripMenuItem.Text = "Print Layouts"
        ' 
        ' PrintMappingsToolStripMenuItem
        ' 
        PrintMappingsToolStripMenuItem.Name = "PrintMappingsToolStripMenuItem"
        PrintMappingsToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        PrintMappingsToolStripMenuItem.Text = "Print Mappings"
        ' 
        ' PrintLinksToolStripMenuItem
        ' 
        PrintLinksToolStripMenuItem.Name = "PrintLinksToolStripMenuItem"
        PrintLinksToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        PrintLinksToolStripMenuItem.Text = "Print Links"
        ' 
        ' ToolStripSeparator10
        ' 
        ToolStripSeparator10.Name = "ToolStripSeparator10"
        ToolStripSeparator10.Size = New System.Drawing.Size(260, 6)
        ' 
        ' InficonsToolStripMenuItem1
        ' 
        InficonsToolStripMenuItem1.Name = "InficonsToolStripMenuItem1"
        InficonsToolStripMenuItem1.Size = New System.Drawing.Size(263, 26)
        InficonsToolStripMenuItem1.Text = "Inficons"
        ' 
        ' FlowMetersToolStripMenuItem1
        ' 
        FlowMetersToolStripMenuItem1.Name = "FlowMetersToolStripMenuItem1"
        FlowMetersToolStripMenuItem1.Size = New System.Drawing.Size(263, 26)
        FlowMetersToolStripMenuItem1.Text = "Flow Meters"
        ' 
        ' ModbusToolStripMenuItem
        ' 
        ModbusToolStripMenuItem.Name = "ModbusToolStripMenuItem"
        ModbusToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        ModbusToolStripMenuItem.Text = "Modbus"
        ' 
        ' mnuGenericSerialDevices
        ' 
        mnuGenericSerialDevices.Name = "mnuGenericSerialDevices"
        mnuGenericSerialDevices.Size = New System.Drawing.Size(263, 26)
        mnuGenericSerialDevices.Text = "Generic Serial Devices"
        ' 
        ' LeakLocationsPromptToolStripMenuItem
        ' 
        LeakLocationsPromptToolStripMenuItem.Name = "LeakLocationsPromptToolStripMenuItem"
        LeakLocationsPromptToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        LeakLocationsPromptToolStripMenuItem.Text = "Leak Locations Prompt"
        ' 
        ' ToolStripSeparator14
        ' 
        ToolStripSeparator14.Name = "ToolStripSeparator14"
        ToolStripSeparator14.Size = New System.Drawing.Size(260, 6)
        ' 
        ' KeyComponentToolStripMenuItem
        ' 
        KeyComponentToolStripMenuItem.Name = "KeyComponentToolStripMenuItem"
        KeyComponentToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        KeyComponentToolStripMenuItem.Text = "Key Component"
        ' 
        ' WatchdogToolStripMenuItem
        ' 
        WatchdogToolStripMenuItem.Name = "WatchdogToolStripMenuItem"
        WatchdogToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        WatchdogToolStripMenuItem.Text = "Watchdog"
        ' 
        ' FileUploadConfigurationToolStripMenuItem
        ' 
        FileUploadConfigurationToolStripMenuItem.Name = "FileUploadConfigurationToolStripMenuItem"
        FileUploadConfigurationToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        FileUploadConfigurationToolStripMenuItem.Text = "File Upload Configuration"
        ' 
        ' ToolStripSeparator15
        ' 
        ToolStripSeparator15.Name = "ToolStripSeparator15"
        ToolStripSeparator15.Size = New System.Drawing.Size(260, 6)
        ' 
        ' FileTemplatesToolStripMenuItem
        ' 
        FileTemplatesToolStripMenuItem.Name = "FileTemplatesToolStripMenuItem"
        FileTemplatesToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        FileTemplatesToolStripMenuItem.Text = "File Templates"
        ' 
        ' ScheduledTasksToolStripMenuItem1
        ' 
        ScheduledTasksToolStripMenuItem1.Name = "ScheduledTasksToolStripMenuItem1"
        ScheduledTasksToolStripMenuItem1.Size = New System.Drawing.Size(263, 26)
        ScheduledTasksToolStripMenuItem1.Text = "Scheduled Tasks"
        ' 
        ' PeriodicBackupsToolStripMenuItem
        ' 
        PeriodicBackupsToolStripMenuItem.Name = "PeriodicBackupsToolStripMenuItem"
        PeriodicBackupsToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        PeriodicBackupsToolStripMenuItem.Text = "Periodic Backups"
        ' 
        ' SisterSystemsToolStripMenuItem
        ' 
        SisterSystemsToolStripMenuItem.Name = "SisterSystemsToolStripMenuItem"
        SisterSystemsToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        SisterSystemsToolStripMenuItem.Text = "Sister Systems"
        ' 
        ' ToolStripSeparator16
        ' 
        ToolStripSeparator16.Name = "ToolStripSeparator16"
        ToolStripSeparator16.Size = New System.Drawing.Size(260, 6)
        ' 
        ' MailToolStripMenuItem
        ' 
        MailToolStripMenuItem.Name = "MailToolStripMenuItem"
        MailToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        MailToolStripMenuItem.Text = "Mail"
        ' 
        ' NotificationToolStripMenuItem
        ' 
        NotificationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {DataSourcesToolStripMenuItem, RulesToolStripMenuItem, RulesUpdatedToolStripMenuItem, AliasToolStripMenuItem, ToolStripSeparator18, NotificationMainScreenToolStripMenuItem})
        NotificationToolStripMenuItem.Name = "NotificationToolStripMenuItem"
        NotificationToolStripMenuItem.Size = New System.Drawing.Size(263, 26)
        NotificationToolStripMenuItem.Text = "Notification"
        ' 
        ' DataSourcesToolStripMenuItem
        ' 
        DataSourcesToolStripMenuItem.Name = "DataSourcesToolStripMenuItem"
        DataSourcesToolStripMenuItem.Size = New System.Drawing.Size(256, 26)
        DataSourcesToolStripMenuItem.Text = "Data Sources"
        ' 
        ' RulesToolStripMenuItem
        ' 
        RulesToolStripMenuItem.Name = "RulesToolStripMenuItem"
        RulesToolStripMenuItem.Size = New System.Drawing.Size(256, 26)
        RulesToolStripMenuItem.Text = "Rules"
        ' 
        ' RulesUpdatedToolStripMenuItem
        ' 
        RulesUpdatedToolStripMenuItem.Name = "RulesUpdatedToolStripMenuItem"
        RulesUpdatedToolStripMenuItem.Size = New System.Drawing.Size(256, 26)
        RulesUpdatedToolStripMenuItem.Text = "Rules (Updated)"
        ' 
        ' AliasToolStripMenuItem
        ' 
        AliasToolStripMenuItem.Name = "AliasToolStripMenuItem"
        AliasToolStripMenuItem.Size = New System.Drawing.Size(256, 26)
        AliasToolStripMenuItem.Text = "Alias"
        ' 
        ' ToolStripSeparator18
        ' 
        ToolStripSeparator18.Name = "ToolStripSeparator18"
        ToolStripSeparator18.Size = New System.Drawing.Size(253, 6)
        ' 
        ' NotificationMainScreenToolStripMenuItem
        ' 
        NotificationMainScreenToolStripMenuItem.Name = "NotificationMainScreenToolStripMenuItem"
        NotificationMainScreenToolStripMenuItem.Size = New System.Drawing.Size(256, 26)
        NotificationMainScreenToolStripMenuItem.Text = "Notification Main Screen"
        ' 
        ' ToolStripSeparator11
        ' 
        ToolStripSeparator11.Name = "ToolStripSeparator11"
        ToolStripSeparator11.Size = New System.Drawing.Size(221, 6)
        ' 
        ' mnuDesigner_PLC
        ' 
        mnuDesigner_PLC.Name = "mnuDesigner_PLC"
        mnuDesigner_PLC.Size = New System.Drawing.Size(224, 26)
        mnuDesigner_PLC.Text = "PLC"
        ' 
        ' mnuDesigner_Tag
        ' 
        mnuDesigner_Tag.Name = "mnuDesigner_Tag"
        mnuDesigner_Tag.Size = New System.Drawing.Size(224, 26)
        mnuDesigner_Tag.Text = "Tags"
        ' 
        ' ToolStripSeparator12
        ' 
        ToolStripSeparator12.Name = "ToolStripSeparator12"
        ToolStripSeparator12.Size = New System.Drawing.Size(221, 6)
        ' 
        ' mnuDesigner_Table
        ' 
        mnuDesigner_Table.Name = "mnuDesigner_Table"
        mnuDesigner_Table.Size = New System.Drawing.Size(224, 26)
        mnuDesigner_Table.Text = "Table"
        ' 
        ' mnuDesigner_WorkOrders
        ' 
        mnuDesigner_WorkOrders.Name = "mnuDesigner_WorkOrders"
        mnuDesigner_WorkOrders.Size = New System.Drawing.Size(224, 26)
        mnuDesigner_WorkOrders.Text = "Work Orders"
        ' 
        ' mnuRecipe
        ' 
        mnuRecipe.Name = "mnuRecipe"
        mnuRecipe.Size = New System.Drawing.Size(224, 26)
        mnuRecipe.Text = "Recipes"
        ' 
        ' mnuOutputMappings
        ' 
        mnuOutputMappings.Name = "mnuOutputMappings"
        mnuOutputMappings.Size = New System.Drawing.Size(224, 26)
        mnuOutputMappings.Text = "Output Mappings"
        ' 
        ' mnuCycles
        ' 
        mnuCycles.Name = "mnuCycles"
        mnuCycles.Size = New System.Drawing.Size(224, 26)
        mnuCycles.Text = "Cycles"
        ' 
        ' mnuCircuits
        ' 
        mnuCircuits.Name = "mnuCircuits"
        mnuCircuits.Size = New System.Drawing.Size(224, 26)
        mnuCircuits.Text = "Circuits"
        ' 
        ' ToolStripSeparator13
        ' 
        ToolStripSeparator13.Name = "ToolStripSeparator13"
        ToolStripSeparator13.Size = New System.Drawing.Size(221, 6)
        ' 
        ' mnuIdLookup
        ' 
        mnuIdLookup.Name = "mnuIdLookup"
        mnuIdLookup.Size = New System.Drawing.Size(224, 26)
        mnuIdLookup.Text = "ID Lookups"
        ' 
        ' mnuScanItems
        ' 
        mnuScanItems.Name = "mnuScanItems"
        mnuScanItems.Size = New System.Drawing.Size(224, 26)
        mnuScanItems.Text = "Scan Items"
        ' 
        ' ToolStripSeparator21
        ' 
        ToolStripSeparator21.Name = "ToolStripSeparator21"
        ToolStripSeparator21.Size = New System.Drawing.Size(221, 6)
        ' 
        ' mnuManualOperations
        ' 
        mnuManualOperations.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {NewFormToolStripMenuItem, LegacyToolStripMenuItem})
        mnuManualOperations.Name = "mnuManualOperations"
        mnuManualOperations.Size = New System.Drawing.Size(224, 26)
        mnuManualOperations.Text = "Manual Operations"
        ' 
        ' NewFormToolStripMenuItem
        ' 
        NewFormToolStripMenuItem.Name = "NewFormToolStripMenuItem"
        NewFormToolStripMenuItem.Size = New System.Drawing.Size(156, 26)
        NewFormToolStripMenuItem.Text = "Tree View"
        ' 
        ' LegacyToolStripMenuItem
        ' 
        LegacyToolStripMenuItem.Name = "LegacyToolStripMenuItem"
        LegacyToolStripMenuItem.Size = New System.Drawing.Size(156, 26)
        LegacyToolStripMenuItem.Text = "Legacy"
        ' 
        ' AnalogCalibrationsToolStripMenuItem
        ' 
        AnalogCalibrationsToolStripMenuItem.Name = "AnalogCalibrationsToolStripMenuItem"
        AnalogCalibrationsToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        AnalogCalibrationsToolStripMenuItem.Text = "Analog Calibrations"
        ' 
        ' FluidCalibrationToolStripMenuItem
        ' 
        FluidCalibrationToolStripMenuItem.Name = "FluidCalibrationToolStripMenuItem"
        FluidCalibrationToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        FluidCalibrationToolStripMenuItem.Text = "Fluid Calibration"
        ' 
        ' ToolStripSeparator20
        ' 
        ToolStripSeparator20.Name = "ToolStripSeparator20"
        ToolStripSeparator20.Size = New System.Drawing.Size(221, 6)
        ' 
        ' mnuDesignerEnvironment
        ' 
        mnuDesignerEnvironment.Name = "mnuDesignerEnvironment"
        mnuDesignerEnvironment.Size = New System.Drawing.Size(224, 26)
        mnuDesignerEnvironment.Text = "Environment"
        ' 
        ' ExpressionDesignerToolStripMenuItem
        ' 
        ExpressionDesignerToolStripMenuItem.Name = "ExpressionDesignerToolStripMenuItem"
        ExpressionDesignerToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        ExpressionDesignerToolStripMenuItem.Text = "Expressions"
        ' 
        ' SnifferTestsToolStripMenuItem
        ' 
        SnifferTestsToolStripMenuItem.Name = "SnifferTestsToolStripMenuItem"
        SnifferTestsToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
        SnifferTestsToolStripMenuItem.Text = "Sniffer Tests"
        ' 
        ' mnuWindow
        ' 
        mnuWindow.Name = "mnuWindow"
        mnuWindow.Size = New System.Drawing.Size(84, 24)
        mnuWindow.Text = "Windows"
        ' 
        ' CustomizationUtilitiesToolStripMenuItem
        ' 
        CustomizationUtilitiesToolStripMenuItem.Name = "CustomizationUtilitiesToolStripMenuItem"
        CustomizationUtilitiesToolStripMenuItem.Size = New System.Drawing.Size(172, 24)
        CustomizationUtilitiesToolStripMenuItem.Text = "Customization Utilities"
        CustomizationUtilitiesToolStripMenuItem.Visible = False
        ' 
        ' mnuUpdateDS
        ' 
        mnuUpdateDS.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuIgnoreAllUpdates, mnuIgnoreCurrentUpdate, mnuApplyUpdate})
        mnuUpdateDS.Name = "mnuUpdateDS"
        mnuUpdateDS.Size = New System.Drawing.Size(138, 24)
        mnuUpdateDS.Text = "Update Available"
        mnuUpdateDS.Visible = False
        ' 
        ' mnuIgnoreAllUpdates
        ' 
        mnuIgnoreAllUpdates.Name = "mnuIgnoreAllUpdates"
        mnuIgnoreAllUpdates.Size = New System.Drawing.Size(240, 26)
        mnuIgnoreAllUpdates.Text = "Ignore All Updates"
        ' 
        ' mnuIgnoreCurrentUpdate
        ' 
        mnuIgnoreCurrentUpdate.Name = "mnuIgnoreCurrentUpdate"
        mnuIgnoreCurrentUpdate.Size = New System.Drawing.Size(240, 26)
        mnuIgnoreCurrentUpdate.Text = "Ignore Current Update"
        ' 
        ' mnuApplyUpdate
        ' 
        mnuApplyUpdate.Name = "mnuApplyUpdate"
        mnuApplyUpdate.Size = New System.Drawing.Size(240, 26)
        mnuApplyUpdate.Text = "Apply Current Update"
        ' 
        ' Timer1
        ' 
        Timer1.Enabled = True
        Timer1.Interval = 2000
        ' 
        ' frmDataServConsole
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(8F, 16F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(1217, 587)
        Controls.Add(mnuMain)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        IsMdiContainer = True
        MainMenuStrip = mnuMain
        Margin = New System.Windows.Forms.Padding(4)
        Name = "frmDataServConsole"
        Text = "CyreTor, Inc. DataServ 3.0"
        mnuMain.ResumeLayout(False)
        mnuMain.PerformLayout()
        ResumeLayout(False)
        PerformLayout()

    End Sub

#End Region
End Class
