<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDataServConsole))
        Me.mnuMain = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuData = New System.Windows.Forms.ToolStripMenuItem
        Me.DropFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuShowHMI = New System.Windows.Forms.ToolStripMenuItem
        Me.HideAndShowHMIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.RestartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDataMonitor = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLog = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.FlowTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UtilitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTetraComms = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOracleTests = New System.Windows.Forms.ToolStripMenuItem
        Me.HypotSetupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.seperatorTetraComms = New System.Windows.Forms.ToolStripSeparator
        Me.XMLToMultilineStringDeclarationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EncapsulateImageToBase64StringToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DisplayObjectMultiplyerToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.TestsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TernaryTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ParseTestToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.LeakPromptTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InputPromptTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileUploadTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SerialTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PluginTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileTemplateTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStepperValve = New System.Windows.Forms.ToolStripMenuItem
        Me.SoundTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ScreenGrabTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FixersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RepairHistoryFromScanItemsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.UniversalTagPickerToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DataDumpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TagSnapshotToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator
        Me.SendTestMailToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RestoreFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BarCodesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RequestMonitorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator
        Me.FilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SerialToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UpdateComputerIPAddressToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExtractBackupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.VideoToolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PerformancePoolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DataImporterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PluginsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PluginViewerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PluginReviewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator
        Me.AnalyticsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator
        Me.SecurityToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.TranslationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.GenerateTranslationCSVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator23 = New System.Windows.Forms.ToolStripSeparator
        Me.CustomizationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDesigners = New System.Windows.Forms.ToolStripMenuItem
        Me.ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AutoStartsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.StreamSamplingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.PrintLayoutsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PrintMappingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PrintLinksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator
        Me.InficonsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.FlowMetersToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ModbusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuGenericSerialDevices = New System.Windows.Forms.ToolStripMenuItem
        Me.LeakLocationsPromptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator
        Me.KeyComponentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.WatchdogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TagRewritesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileUploadConfigurationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator
        Me.FileTemplatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ScheduledTasksToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.PeriodicBackupsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SisterSystemsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator
        Me.MailToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NotificationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DataSourcesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RulesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RulesUpdatedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AliasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator
        Me.NotificationMainScreenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuDesigner_PLC = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDesigner_Tag = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuDesigner_Table = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRecipe = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOutputMappings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCycles = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCircuits = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuIdLookup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuScanItems = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuManualOperations = New System.Windows.Forms.ToolStripMenuItem
        Me.NewFormToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.LegacyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnalogCalibrationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FluidCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuDesignerEnvironment = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDesigner_WorkOrders = New System.Windows.Forms.ToolStripMenuItem
        Me.ExpressionDesignerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SnifferTestsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindow = New System.Windows.Forms.ToolStripMenuItem
        Me.CustomizationUtilitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuUpdateDS = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuIgnoreAllUpdates = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuIgnoreCurrentUpdate = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuApplyUpdate = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ContactToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ThirdPartyAcknowledgementsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuAdmin, Me.mnuWindow, Me.CustomizationUtilitiesToolStripMenuItem, Me.mnuUpdateDS, Me.AboutToolStripMenuItem})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.MdiWindowListItem = Me.mnuWindow
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Padding = New System.Windows.Forms.Padding(4, 2, 0, 2)
        Me.mnuMain.Size = New System.Drawing.Size(913, 24)
        Me.mnuMain.TabIndex = 1
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuData, Me.DropFilesToolStripMenuItem, Me.ToolStripSeparator7, Me.mnuShowHMI, Me.HideAndShowHMIToolStripMenuItem, Me.ToolStripSeparator6, Me.RestartToolStripMenuItem, Me.ToolStripSeparator5, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "File"
        '
        'mnuData
        '
        Me.mnuData.Name = "mnuData"
        Me.mnuData.Size = New System.Drawing.Size(180, 22)
        Me.mnuData.Text = "Data"
        '
        'DropFilesToolStripMenuItem
        '
        Me.DropFilesToolStripMenuItem.Name = "DropFilesToolStripMenuItem"
        Me.DropFilesToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.DropFilesToolStripMenuItem.Text = "Update Files"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(177, 6)
        '
        'mnuShowHMI
        '
        Me.mnuShowHMI.Name = "mnuShowHMI"
        Me.mnuShowHMI.Size = New System.Drawing.Size(180, 22)
        Me.mnuShowHMI.Text = "Show HMI"
        '
        'HideAndShowHMIToolStripMenuItem
        '
        Me.HideAndShowHMIToolStripMenuItem.Name = "HideAndShowHMIToolStripMenuItem"
        Me.HideAndShowHMIToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.HideAndShowHMIToolStripMenuItem.Text = "Hide and Show HMI"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(177, 6)
        '
        'RestartToolStripMenuItem
        '
        Me.RestartToolStripMenuItem.Name = "RestartToolStripMenuItem"
        Me.RestartToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.RestartToolStripMenuItem.Text = "Restart"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(177, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(180, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuAdmin
        '
        Me.mnuAdmin.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDataMonitor, Me.mnuLog, Me.ToolStripSeparator3, Me.FlowTestToolStripMenuItem, Me.UtilitiesToolStripMenuItem, Me.PluginsToolStripMenuItem, Me.AnalyticsToolStripMenuItem, Me.ToolStripSeparator9, Me.SecurityToolStripMenuItem1, Me.ToolStripSeparator4, Me.TranslationToolStripMenuItem, Me.ToolStripSeparator23, Me.CustomizationsToolStripMenuItem, Me.mnuDesigners})
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Size = New System.Drawing.Size(55, 20)
        Me.mnuAdmin.Text = "Admin"
        '
        'mnuDataMonitor
        '
        Me.mnuDataMonitor.Name = "mnuDataMonitor"
        Me.mnuDataMonitor.Size = New System.Drawing.Size(156, 22)
        Me.mnuDataMonitor.Text = "Data Monitor"
        '
        'mnuLog
        '
        Me.mnuLog.Name = "mnuLog"
        Me.mnuLog.Size = New System.Drawing.Size(156, 22)
        Me.mnuLog.Text = "Show Log"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(153, 6)
        '
        'FlowTestToolStripMenuItem
        '
        Me.FlowTestToolStripMenuItem.Name = "FlowTestToolStripMenuItem"
        Me.FlowTestToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.FlowTestToolStripMenuItem.Text = "FlowTest"
        '
        'UtilitiesToolStripMenuItem
        '
        Me.UtilitiesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTetraComms, Me.mnuOracleTests, Me.HypotSetupToolStripMenuItem, Me.seperatorTetraComms, Me.XMLToMultilineStringDeclarationToolStripMenuItem, Me.EncapsulateImageToBase64StringToolStripMenuItem1, Me.DisplayObjectMultiplyerToolStripMenuItem1, Me.ToolStripSeparator1, Me.TestsToolStripMenuItem, Me.FixersToolStripMenuItem, Me.ToolStripSeparator2, Me.UniversalTagPickerToolStripMenuItem1, Me.DataDumpToolStripMenuItem, Me.TagSnapshotToolStripMenuItem, Me.ToolStripSeparator17, Me.SendTestMailToolStripMenuItem, Me.RestoreFilesToolStripMenuItem, Me.BarCodesToolStripMenuItem, Me.RequestMonitorToolStripMenuItem, Me.ToolStripSeparator19, Me.FilesToolStripMenuItem, Me.SerialToolStripMenuItem, Me.UpdateComputerIPAddressToolStripMenuItem, Me.ExtractBackupToolStripMenuItem, Me.VideoToolToolStripMenuItem, Me.PerformancePoolToolStripMenuItem, Me.DataImporterToolStripMenuItem})
        Me.UtilitiesToolStripMenuItem.Name = "UtilitiesToolStripMenuItem"
        Me.UtilitiesToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.UtilitiesToolStripMenuItem.Text = "Utilities"
        '
        'mnuTetraComms
        '
        Me.mnuTetraComms.Name = "mnuTetraComms"
        Me.mnuTetraComms.Size = New System.Drawing.Size(263, 22)
        Me.mnuTetraComms.Text = "Tetra COMMS"
        Me.mnuTetraComms.Visible = False
        '
        'mnuOracleTests
        '
        Me.mnuOracleTests.Name = "mnuOracleTests"
        Me.mnuOracleTests.Size = New System.Drawing.Size(263, 22)
        Me.mnuOracleTests.Text = "Oracle Tests (Plant B)"
        Me.mnuOracleTests.Visible = False
        '
        'HypotSetupToolStripMenuItem
        '
        Me.HypotSetupToolStripMenuItem.Name = "HypotSetupToolStripMenuItem"
        Me.HypotSetupToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.HypotSetupToolStripMenuItem.Text = "Hypot Setup"
        '
        'seperatorTetraComms
        '
        Me.seperatorTetraComms.Name = "seperatorTetraComms"
        Me.seperatorTetraComms.Size = New System.Drawing.Size(260, 6)
        Me.seperatorTetraComms.Visible = False
        '
        'XMLToMultilineStringDeclarationToolStripMenuItem
        '
        Me.XMLToMultilineStringDeclarationToolStripMenuItem.Name = "XMLToMultilineStringDeclarationToolStripMenuItem"
        Me.XMLToMultilineStringDeclarationToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.XMLToMultilineStringDeclarationToolStripMenuItem.Text = "XML to Multiline String Declaration"
        '
        'EncapsulateImageToBase64StringToolStripMenuItem1
        '
        Me.EncapsulateImageToBase64StringToolStripMenuItem1.Name = "EncapsulateImageToBase64StringToolStripMenuItem1"
        Me.EncapsulateImageToBase64StringToolStripMenuItem1.Size = New System.Drawing.Size(263, 22)
        Me.EncapsulateImageToBase64StringToolStripMenuItem1.Text = "Encapsulate Image to Base 64 String"
        '
        'DisplayObjectMultiplyerToolStripMenuItem1
        '
        Me.DisplayObjectMultiplyerToolStripMenuItem1.Name = "DisplayObjectMultiplyerToolStripMenuItem1"
        Me.DisplayObjectMultiplyerToolStripMenuItem1.Size = New System.Drawing.Size(263, 22)
        Me.DisplayObjectMultiplyerToolStripMenuItem1.Text = "Display Object Multiplyer"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(260, 6)
        '
        'TestsToolStripMenuItem
        '
        Me.TestsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TernaryTestToolStripMenuItem, Me.ParseTestToolStripMenuItem2, Me.LeakPromptTestToolStripMenuItem, Me.InputPromptTestToolStripMenuItem, Me.FileUploadTestToolStripMenuItem, Me.SerialTestToolStripMenuItem, Me.PluginTestToolStripMenuItem, Me.FileTemplateTestToolStripMenuItem, Me.mnuStepperValve, Me.SoundTestToolStripMenuItem, Me.ScreenGrabTestToolStripMenuItem})
        Me.TestsToolStripMenuItem.Name = "TestsToolStripMenuItem"
        Me.TestsToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.TestsToolStripMenuItem.Text = "Tests"
        '
        'TernaryTestToolStripMenuItem
        '
        Me.TernaryTestToolStripMenuItem.Name = "TernaryTestToolStripMenuItem"
        Me.TernaryTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.TernaryTestToolStripMenuItem.Text = "Ternary Test"
        '
        'ParseTestToolStripMenuItem2
        '
        Me.ParseTestToolStripMenuItem2.Name = "ParseTestToolStripMenuItem2"
        Me.ParseTestToolStripMenuItem2.Size = New System.Drawing.Size(169, 22)
        Me.ParseTestToolStripMenuItem2.Text = "Parse Test"
        '
        'LeakPromptTestToolStripMenuItem
        '
        Me.LeakPromptTestToolStripMenuItem.Name = "LeakPromptTestToolStripMenuItem"
        Me.LeakPromptTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.LeakPromptTestToolStripMenuItem.Text = "Leak Prompt Test"
        '
        'InputPromptTestToolStripMenuItem
        '
        Me.InputPromptTestToolStripMenuItem.Name = "InputPromptTestToolStripMenuItem"
        Me.InputPromptTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.InputPromptTestToolStripMenuItem.Text = "Input Prompt Test"
        '
        'FileUploadTestToolStripMenuItem
        '
        Me.FileUploadTestToolStripMenuItem.Name = "FileUploadTestToolStripMenuItem"
        Me.FileUploadTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.FileUploadTestToolStripMenuItem.Text = "File Upload Test"
        '
        'SerialTestToolStripMenuItem
        '
        Me.SerialTestToolStripMenuItem.Name = "SerialTestToolStripMenuItem"
        Me.SerialTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.SerialTestToolStripMenuItem.Text = "Serial Test"
        '
        'PluginTestToolStripMenuItem
        '
        Me.PluginTestToolStripMenuItem.Name = "PluginTestToolStripMenuItem"
        Me.PluginTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.PluginTestToolStripMenuItem.Text = "Plugin Test"
        '
        'FileTemplateTestToolStripMenuItem
        '
        Me.FileTemplateTestToolStripMenuItem.Name = "FileTemplateTestToolStripMenuItem"
        Me.FileTemplateTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.FileTemplateTestToolStripMenuItem.Text = "File Template Test"
        '
        'mnuStepperValve
        '
        Me.mnuStepperValve.Name = "mnuStepperValve"
        Me.mnuStepperValve.Size = New System.Drawing.Size(169, 22)
        Me.mnuStepperValve.Text = "Stepper Valve"
        '
        'SoundTestToolStripMenuItem
        '
        Me.SoundTestToolStripMenuItem.Name = "SoundTestToolStripMenuItem"
        Me.SoundTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.SoundTestToolStripMenuItem.Text = "Sound Test"
        '
        'ScreenGrabTestToolStripMenuItem
        '
        Me.ScreenGrabTestToolStripMenuItem.Name = "ScreenGrabTestToolStripMenuItem"
        Me.ScreenGrabTestToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.ScreenGrabTestToolStripMenuItem.Text = "Screen Grab Test"
        '
        'FixersToolStripMenuItem
        '
        Me.FixersToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RepairHistoryFromScanItemsToolStripMenuItem})
        Me.FixersToolStripMenuItem.Name = "FixersToolStripMenuItem"
        Me.FixersToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.FixersToolStripMenuItem.Text = "Fix"
        '
        'RepairHistoryFromScanItemsToolStripMenuItem
        '
        Me.RepairHistoryFromScanItemsToolStripMenuItem.Name = "RepairHistoryFromScanItemsToolStripMenuItem"
        Me.RepairHistoryFromScanItemsToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.RepairHistoryFromScanItemsToolStripMenuItem.Text = "Repair History from ScanItems"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(260, 6)
        '
        'UniversalTagPickerToolStripMenuItem1
        '
        Me.UniversalTagPickerToolStripMenuItem1.Name = "UniversalTagPickerToolStripMenuItem1"
        Me.UniversalTagPickerToolStripMenuItem1.Size = New System.Drawing.Size(263, 22)
        Me.UniversalTagPickerToolStripMenuItem1.Text = "Universal Tag Picker"
        '
        'DataDumpToolStripMenuItem
        '
        Me.DataDumpToolStripMenuItem.Name = "DataDumpToolStripMenuItem"
        Me.DataDumpToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.DataDumpToolStripMenuItem.Text = "Data Dump"
        '
        'TagSnapshotToolStripMenuItem
        '
        Me.TagSnapshotToolStripMenuItem.Name = "TagSnapshotToolStripMenuItem"
        Me.TagSnapshotToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.TagSnapshotToolStripMenuItem.Text = "Tag Snapshot"
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(260, 6)
        '
        'SendTestMailToolStripMenuItem
        '
        Me.SendTestMailToolStripMenuItem.Name = "SendTestMailToolStripMenuItem"
        Me.SendTestMailToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.SendTestMailToolStripMenuItem.Text = "Send Test Mail"
        '
        'RestoreFilesToolStripMenuItem
        '
        Me.RestoreFilesToolStripMenuItem.Name = "RestoreFilesToolStripMenuItem"
        Me.RestoreFilesToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.RestoreFilesToolStripMenuItem.Text = "Restore Files"
        '
        'BarCodesToolStripMenuItem
        '
        Me.BarCodesToolStripMenuItem.Name = "BarCodesToolStripMenuItem"
        Me.BarCodesToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.BarCodesToolStripMenuItem.Text = "Bar Codes"
        '
        'RequestMonitorToolStripMenuItem
        '
        Me.RequestMonitorToolStripMenuItem.Name = "RequestMonitorToolStripMenuItem"
        Me.RequestMonitorToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.RequestMonitorToolStripMenuItem.Text = "Request Monitor"
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        Me.ToolStripSeparator19.Size = New System.Drawing.Size(260, 6)
        '
        'FilesToolStripMenuItem
        '
        Me.FilesToolStripMenuItem.Name = "FilesToolStripMenuItem"
        Me.FilesToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.FilesToolStripMenuItem.Text = "Files"
        '
        'SerialToolStripMenuItem
        '
        Me.SerialToolStripMenuItem.Name = "SerialToolStripMenuItem"
        Me.SerialToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.SerialToolStripMenuItem.Text = "Flowmeter Tools"
        '
        'UpdateComputerIPAddressToolStripMenuItem
        '
        Me.UpdateComputerIPAddressToolStripMenuItem.Name = "UpdateComputerIPAddressToolStripMenuItem"
        Me.UpdateComputerIPAddressToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.UpdateComputerIPAddressToolStripMenuItem.Text = "Update Computer IP Address"
        '
        'ExtractBackupToolStripMenuItem
        '
        Me.ExtractBackupToolStripMenuItem.Name = "ExtractBackupToolStripMenuItem"
        Me.ExtractBackupToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.ExtractBackupToolStripMenuItem.Text = "Extract Backup"
        '
        'VideoToolToolStripMenuItem
        '
        Me.VideoToolToolStripMenuItem.Name = "VideoToolToolStripMenuItem"
        Me.VideoToolToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.VideoToolToolStripMenuItem.Text = "Screen Recordings"
        '
        'PerformancePoolToolStripMenuItem
        '
        Me.PerformancePoolToolStripMenuItem.Name = "PerformancePoolToolStripMenuItem"
        Me.PerformancePoolToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.PerformancePoolToolStripMenuItem.Text = "Performance Pool"
        '
        'DataImporterToolStripMenuItem
        '
        Me.DataImporterToolStripMenuItem.Name = "DataImporterToolStripMenuItem"
        Me.DataImporterToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.DataImporterToolStripMenuItem.Text = "Data Importer"
        '
        'PluginsToolStripMenuItem
        '
        Me.PluginsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PluginViewerToolStripMenuItem, Me.PluginReviewToolStripMenuItem, Me.ToolStripSeparator22})
        Me.PluginsToolStripMenuItem.Name = "PluginsToolStripMenuItem"
        Me.PluginsToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.PluginsToolStripMenuItem.Text = "Plugins"
        '
        'PluginViewerToolStripMenuItem
        '
        Me.PluginViewerToolStripMenuItem.Name = "PluginViewerToolStripMenuItem"
        Me.PluginViewerToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.PluginViewerToolStripMenuItem.Text = "View Plugins"
        '
        'PluginReviewToolStripMenuItem
        '
        Me.PluginReviewToolStripMenuItem.Name = "PluginReviewToolStripMenuItem"
        Me.PluginReviewToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.PluginReviewToolStripMenuItem.Text = "Review/Audit"
        '
        'ToolStripSeparator22
        '
        Me.ToolStripSeparator22.Name = "ToolStripSeparator22"
        Me.ToolStripSeparator22.Size = New System.Drawing.Size(157, 6)
        '
        'AnalyticsToolStripMenuItem
        '
        Me.AnalyticsToolStripMenuItem.Name = "AnalyticsToolStripMenuItem"
        Me.AnalyticsToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.AnalyticsToolStripMenuItem.Text = "Analytics"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(153, 6)
        '
        'SecurityToolStripMenuItem1
        '
        Me.SecurityToolStripMenuItem1.Name = "SecurityToolStripMenuItem1"
        Me.SecurityToolStripMenuItem1.Size = New System.Drawing.Size(156, 22)
        Me.SecurityToolStripMenuItem1.Text = "Security"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(153, 6)
        '
        'TranslationToolStripMenuItem
        '
        Me.TranslationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GenerateTranslationCSVToolStripMenuItem})
        Me.TranslationToolStripMenuItem.Name = "TranslationToolStripMenuItem"
        Me.TranslationToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.TranslationToolStripMenuItem.Text = "Translation"
        '
        'GenerateTranslationCSVToolStripMenuItem
        '
        Me.GenerateTranslationCSVToolStripMenuItem.Name = "GenerateTranslationCSVToolStripMenuItem"
        Me.GenerateTranslationCSVToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.GenerateTranslationCSVToolStripMenuItem.Text = "Generate Translation CSV"
        '
        'ToolStripSeparator23
        '
        Me.ToolStripSeparator23.Name = "ToolStripSeparator23"
        Me.ToolStripSeparator23.Size = New System.Drawing.Size(153, 6)
        '
        'CustomizationsToolStripMenuItem
        '
        Me.CustomizationsToolStripMenuItem.Name = "CustomizationsToolStripMenuItem"
        Me.CustomizationsToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.CustomizationsToolStripMenuItem.Text = "Customizations"
        '
        'mnuDesigners
        '
        Me.mnuDesigners.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExtrasToolStripMenuItem, Me.ToolStripSeparator11, Me.mnuDesigner_PLC, Me.mnuDesigner_Tag, Me.ToolStripSeparator12, Me.mnuDesigner_Table, Me.mnuRecipe, Me.mnuOutputMappings, Me.mnuCycles, Me.mnuCircuits, Me.ToolStripSeparator13, Me.mnuIdLookup, Me.mnuScanItems, Me.ToolStripSeparator21, Me.mnuManualOperations, Me.AnalogCalibrationsToolStripMenuItem, Me.FluidCalibrationToolStripMenuItem, Me.ToolStripSeparator20, Me.mnuDesignerEnvironment, Me.mnuDesigner_WorkOrders, Me.ExpressionDesignerToolStripMenuItem, Me.SnifferTestsToolStripMenuItem})
        Me.mnuDesigners.Name = "mnuDesigners"
        Me.mnuDesigners.Size = New System.Drawing.Size(156, 22)
        Me.mnuDesigners.Text = "Designers"
        '
        'ExtrasToolStripMenuItem
        '
        Me.ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AutoStartsToolStripMenuItem1, Me.StreamSamplingsToolStripMenuItem, Me.ToolStripSeparator8, Me.PrintLayoutsToolStripMenuItem, Me.PrintMappingsToolStripMenuItem, Me.PrintLinksToolStripMenuItem, Me.ToolStripSeparator10, Me.InficonsToolStripMenuItem1, Me.FlowMetersToolStripMenuItem1, Me.ModbusToolStripMenuItem, Me.mnuGenericSerialDevices, Me.LeakLocationsPromptToolStripMenuItem, Me.ToolStripSeparator14, Me.KeyComponentToolStripMenuItem, Me.WatchdogToolStripMenuItem, Me.TagRewritesToolStripMenuItem, Me.FileUploadConfigurationToolStripMenuItem, Me.ToolStripSeparator15, Me.FileTemplatesToolStripMenuItem, Me.ScheduledTasksToolStripMenuItem1, Me.PeriodicBackupsToolStripMenuItem, Me.SisterSystemsToolStripMenuItem, Me.ToolStripSeparator16, Me.MailToolStripMenuItem, Me.NotificationToolStripMenuItem})
        Me.ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        Me.ExtrasToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.ExtrasToolStripMenuItem.Text = "Extras"
        '
        'AutoStartsToolStripMenuItem1
        '
        Me.AutoStartsToolStripMenuItem1.Name = "AutoStartsToolStripMenuItem1"
        Me.AutoStartsToolStripMenuItem1.Size = New System.Drawing.Size(210, 22)
        Me.AutoStartsToolStripMenuItem1.Text = "Auto Starts"
        '
        'StreamSamplingsToolStripMenuItem
        '
        Me.StreamSamplingsToolStripMenuItem.Name = "StreamSamplingsToolStripMenuItem"
        Me.StreamSamplingsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.StreamSamplingsToolStripMenuItem.Text = "Stream Samplings"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(207, 6)
        '
        'PrintLayoutsToolStripMenuItem
        '
        Me.PrintLayoutsToolStripMenuItem.Name = "PrintLayoutsToolStripMenuItem"
        Me.PrintLayoutsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.PrintLayoutsToolStripMenuItem.Text = "Print Layouts"
        '
        'PrintMappingsToolStripMenuItem
        '
        Me.PrintMappingsToolStripMenuItem.Name = "PrintMappingsToolStripMenuItem"
        Me.PrintMappingsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.PrintMappingsToolStripMenuItem.Text = "Print Mappings"
        '
        'PrintLinksToolStripMenuItem
        '
        Me.PrintLinksToolStripMenuItem.Name = "PrintLinksToolStripMenuItem"
        Me.PrintLinksToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.PrintLinksToolStripMenuItem.Text = "Print Links"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(207, 6)
        '
        'InficonsToolStripMenuItem1
        '
        Me.InficonsToolStripMenuItem1.Name = "InficonsToolStripMenuItem1"
        Me.InficonsToolStripMenuItem1.Size = New System.Drawing.Size(210, 22)
        Me.InficonsToolStripMenuItem1.Text = "Inficons"
        '
        'FlowMetersToolStripMenuItem1
        '
        Me.FlowMetersToolStripMenuItem1.Name = "FlowMetersToolStripMenuItem1"
        Me.FlowMetersToolStripMenuItem1.Size = New System.Drawing.Size(210, 22)
        Me.FlowMetersToolStripMenuItem1.Text = "Flow Meters"
        '
        'ModbusToolStripMenuItem
        '
        Me.ModbusToolStripMenuItem.Name = "ModbusToolStripMenuItem"
        Me.ModbusToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ModbusToolStripMenuItem.Text = "Modbus"
        '
        'mnuGenericSerialDevices
        '
        Me.mnuGenericSerialDevices.Name = "mnuGenericSerialDevices"
        Me.mnuGenericSerialDevices.Size = New System.Drawing.Size(210, 22)
        Me.mnuGenericSerialDevices.Text = "Generic Serial Devices"
        '
        'LeakLocationsPromptToolStripMenuItem
        '
        Me.LeakLocationsPromptToolStripMenuItem.Name = "LeakLocationsPromptToolStripMenuItem"
        Me.LeakLocationsPromptToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.LeakLocationsPromptToolStripMenuItem.Text = "Leak Locations Prompt"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(207, 6)
        '
        'KeyComponentToolStripMenuItem
        '
        Me.KeyComponentToolStripMenuItem.Name = "KeyComponentToolStripMenuItem"
        Me.KeyComponentToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.KeyComponentToolStripMenuItem.Text = "Key Component"
        '
        'WatchdogToolStripMenuItem
        '
        Me.WatchdogToolStripMenuItem.Name = "WatchdogToolStripMenuItem"
        Me.WatchdogToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.WatchdogToolStripMenuItem.Text = "Watchdog"
        '
        'TagRewritesToolStripMenuItem
        '
        Me.TagRewritesToolStripMenuItem.Name = "TagRewritesToolStripMenuItem"
        Me.TagRewritesToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.TagRewritesToolStripMenuItem.Text = "Tag Rewrites"
        '
        'FileUploadConfigurationToolStripMenuItem
        '
        Me.FileUploadConfigurationToolStripMenuItem.Name = "FileUploadConfigurationToolStripMenuItem"
        Me.FileUploadConfigurationToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.FileUploadConfigurationToolStripMenuItem.Text = "File Upload Configuration"
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(207, 6)
        '
        'FileTemplatesToolStripMenuItem
        '
        Me.FileTemplatesToolStripMenuItem.Name = "FileTemplatesToolStripMenuItem"
        Me.FileTemplatesToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.FileTemplatesToolStripMenuItem.Text = "File Templates"
        '
        'ScheduledTasksToolStripMenuItem1
        '
        Me.ScheduledTasksToolStripMenuItem1.Name = "ScheduledTasksToolStripMenuItem1"
        Me.ScheduledTasksToolStripMenuItem1.Size = New System.Drawing.Size(210, 22)
        Me.ScheduledTasksToolStripMenuItem1.Text = "Scheduled Tasks"
        '
        'PeriodicBackupsToolStripMenuItem
        '
        Me.PeriodicBackupsToolStripMenuItem.Name = "PeriodicBackupsToolStripMenuItem"
        Me.PeriodicBackupsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.PeriodicBackupsToolStripMenuItem.Text = "Periodic Backups"
        '
        'SisterSystemsToolStripMenuItem
        '
        Me.SisterSystemsToolStripMenuItem.Name = "SisterSystemsToolStripMenuItem"
        Me.SisterSystemsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SisterSystemsToolStripMenuItem.Text = "Sister Systems"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(207, 6)
        '
        'MailToolStripMenuItem
        '
        Me.MailToolStripMenuItem.Name = "MailToolStripMenuItem"
        Me.MailToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.MailToolStripMenuItem.Text = "Mail"
        '
        'NotificationToolStripMenuItem
        '
        Me.NotificationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DataSourcesToolStripMenuItem, Me.RulesToolStripMenuItem, Me.RulesUpdatedToolStripMenuItem, Me.AliasToolStripMenuItem, Me.ToolStripSeparator18, Me.NotificationMainScreenToolStripMenuItem})
        Me.NotificationToolStripMenuItem.Name = "NotificationToolStripMenuItem"
        Me.NotificationToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.NotificationToolStripMenuItem.Text = "Notification"
        '
        'DataSourcesToolStripMenuItem
        '
        Me.DataSourcesToolStripMenuItem.Name = "DataSourcesToolStripMenuItem"
        Me.DataSourcesToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.DataSourcesToolStripMenuItem.Text = "Data Sources"
        '
        'RulesToolStripMenuItem
        '
        Me.RulesToolStripMenuItem.Name = "RulesToolStripMenuItem"
        Me.RulesToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.RulesToolStripMenuItem.Text = "Rules"
        '
        'RulesUpdatedToolStripMenuItem
        '
        Me.RulesUpdatedToolStripMenuItem.Name = "RulesUpdatedToolStripMenuItem"
        Me.RulesUpdatedToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.RulesUpdatedToolStripMenuItem.Text = "Rules (Updated)"
        '
        'AliasToolStripMenuItem
        '
        Me.AliasToolStripMenuItem.Name = "AliasToolStripMenuItem"
        Me.AliasToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.AliasToolStripMenuItem.Text = "Alias"
        '
        'ToolStripSeparator18
        '
        Me.ToolStripSeparator18.Name = "ToolStripSeparator18"
        Me.ToolStripSeparator18.Size = New System.Drawing.Size(202, 6)
        '
        'NotificationMainScreenToolStripMenuItem
        '
        Me.NotificationMainScreenToolStripMenuItem.Name = "NotificationMainScreenToolStripMenuItem"
        Me.NotificationMainScreenToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.NotificationMainScreenToolStripMenuItem.Text = "Notification Main Screen"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(175, 6)
        '
        'mnuDesigner_PLC
        '
        Me.mnuDesigner_PLC.Name = "mnuDesigner_PLC"
        Me.mnuDesigner_PLC.Size = New System.Drawing.Size(178, 22)
        Me.mnuDesigner_PLC.Text = "PLC"
        '
        'mnuDesigner_Tag
        '
        Me.mnuDesigner_Tag.Name = "mnuDesigner_Tag"
        Me.mnuDesigner_Tag.Size = New System.Drawing.Size(178, 22)
        Me.mnuDesigner_Tag.Text = "Tags"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(175, 6)
        '
        'mnuDesigner_Table
        '
        Me.mnuDesigner_Table.Name = "mnuDesigner_Table"
        Me.mnuDesigner_Table.Size = New System.Drawing.Size(178, 22)
        Me.mnuDesigner_Table.Text = "Table"
        '
        'mnuRecipe
        '
        Me.mnuRecipe.Name = "mnuRecipe"
        Me.mnuRecipe.Size = New System.Drawing.Size(178, 22)
        Me.mnuRecipe.Text = "Recipes"
        '
        'mnuOutputMappings
        '
        Me.mnuOutputMappings.Name = "mnuOutputMappings"
        Me.mnuOutputMappings.Size = New System.Drawing.Size(178, 22)
        Me.mnuOutputMappings.Text = "Output Mappings"
        '
        'mnuCycles
        '
        Me.mnuCycles.Name = "mnuCycles"
        Me.mnuCycles.Size = New System.Drawing.Size(178, 22)
        Me.mnuCycles.Text = "Cycles"
        '
        'mnuCircuits
        '
        Me.mnuCircuits.Name = "mnuCircuits"
        Me.mnuCircuits.Size = New System.Drawing.Size(178, 22)
        Me.mnuCircuits.Text = "Circuits"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(175, 6)
        '
        'mnuIdLookup
        '
        Me.mnuIdLookup.Name = "mnuIdLookup"
        Me.mnuIdLookup.Size = New System.Drawing.Size(178, 22)
        Me.mnuIdLookup.Text = "ID Lookups"
        '
        'mnuScanItems
        '
        Me.mnuScanItems.Name = "mnuScanItems"
        Me.mnuScanItems.Size = New System.Drawing.Size(178, 22)
        Me.mnuScanItems.Text = "Scan Items"
        '
        'ToolStripSeparator21
        '
        Me.ToolStripSeparator21.Name = "ToolStripSeparator21"
        Me.ToolStripSeparator21.Size = New System.Drawing.Size(175, 6)
        '
        'mnuManualOperations
        '
        Me.mnuManualOperations.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewFormToolStripMenuItem, Me.LegacyToolStripMenuItem})
        Me.mnuManualOperations.Name = "mnuManualOperations"
        Me.mnuManualOperations.Size = New System.Drawing.Size(178, 22)
        Me.mnuManualOperations.Text = "Manual Operations"
        '
        'NewFormToolStripMenuItem
        '
        Me.NewFormToolStripMenuItem.Name = "NewFormToolStripMenuItem"
        Me.NewFormToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.NewFormToolStripMenuItem.Text = "Tree View"
        '
        'LegacyToolStripMenuItem
        '
        Me.LegacyToolStripMenuItem.Name = "LegacyToolStripMenuItem"
        Me.LegacyToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.LegacyToolStripMenuItem.Text = "Legacy"
        '
        'AnalogCalibrationsToolStripMenuItem
        '
        Me.AnalogCalibrationsToolStripMenuItem.Name = "AnalogCalibrationsToolStripMenuItem"
        Me.AnalogCalibrationsToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.AnalogCalibrationsToolStripMenuItem.Text = "Analog Calibrations"
        '
        'FluidCalibrationToolStripMenuItem
        '
        Me.FluidCalibrationToolStripMenuItem.Name = "FluidCalibrationToolStripMenuItem"
        Me.FluidCalibrationToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.FluidCalibrationToolStripMenuItem.Text = "Fluid Calibration"
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        Me.ToolStripSeparator20.Size = New System.Drawing.Size(175, 6)
        '
        'mnuDesignerEnvironment
        '
        Me.mnuDesignerEnvironment.Name = "mnuDesignerEnvironment"
        Me.mnuDesignerEnvironment.Size = New System.Drawing.Size(178, 22)
        Me.mnuDesignerEnvironment.Text = "Environment"
        '
        'mnuDesigner_WorkOrders
        '
        Me.mnuDesigner_WorkOrders.Name = "mnuDesigner_WorkOrders"
        Me.mnuDesigner_WorkOrders.Size = New System.Drawing.Size(178, 22)
        Me.mnuDesigner_WorkOrders.Text = "Work Orders"
        '
        'ExpressionDesignerToolStripMenuItem
        '
        Me.ExpressionDesignerToolStripMenuItem.Name = "ExpressionDesignerToolStripMenuItem"
        Me.ExpressionDesignerToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.ExpressionDesignerToolStripMenuItem.Text = "Expressions"
        '
        'SnifferTestsToolStripMenuItem
        '
        Me.SnifferTestsToolStripMenuItem.Name = "SnifferTestsToolStripMenuItem"
        Me.SnifferTestsToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.SnifferTestsToolStripMenuItem.Text = "Sniffer Tests"
        '
        'mnuWindow
        '
        Me.mnuWindow.Name = "mnuWindow"
        Me.mnuWindow.Size = New System.Drawing.Size(68, 20)
        Me.mnuWindow.Text = "Windows"
        '
        'CustomizationUtilitiesToolStripMenuItem
        '
        Me.CustomizationUtilitiesToolStripMenuItem.Name = "CustomizationUtilitiesToolStripMenuItem"
        Me.CustomizationUtilitiesToolStripMenuItem.Size = New System.Drawing.Size(138, 20)
        Me.CustomizationUtilitiesToolStripMenuItem.Text = "Customization Utilities"
        Me.CustomizationUtilitiesToolStripMenuItem.Visible = False
        '
        'mnuUpdateDS
        '
        Me.mnuUpdateDS.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIgnoreAllUpdates, Me.mnuIgnoreCurrentUpdate, Me.mnuApplyUpdate})
        Me.mnuUpdateDS.Name = "mnuUpdateDS"
        Me.mnuUpdateDS.Size = New System.Drawing.Size(108, 20)
        Me.mnuUpdateDS.Text = "Update Available"
        Me.mnuUpdateDS.Visible = False
        '
        'mnuIgnoreAllUpdates
        '
        Me.mnuIgnoreAllUpdates.Name = "mnuIgnoreAllUpdates"
        Me.mnuIgnoreAllUpdates.Size = New System.Drawing.Size(192, 22)
        Me.mnuIgnoreAllUpdates.Text = "Ignore All Updates"
        '
        'mnuIgnoreCurrentUpdate
        '
        Me.mnuIgnoreCurrentUpdate.Name = "mnuIgnoreCurrentUpdate"
        Me.mnuIgnoreCurrentUpdate.Size = New System.Drawing.Size(192, 22)
        Me.mnuIgnoreCurrentUpdate.Text = "Ignore Current Update"
        '
        'mnuApplyUpdate
        '
        Me.mnuApplyUpdate.Name = "mnuApplyUpdate"
        Me.mnuApplyUpdate.Size = New System.Drawing.Size(192, 22)
        Me.mnuApplyUpdate.Text = "Apply Current Update"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContactToolStripMenuItem, Me.ThirdPartyAcknowledgementsToolStripMenuItem})
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'ContactToolStripMenuItem
        '
        Me.ContactToolStripMenuItem.Name = "ContactToolStripMenuItem"
        Me.ContactToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.ContactToolStripMenuItem.Text = "Contact"
        '
        'ThirdPartyAcknowledgementsToolStripMenuItem
        '
        Me.ThirdPartyAcknowledgementsToolStripMenuItem.Name = "ThirdPartyAcknowledgementsToolStripMenuItem"
        Me.ThirdPartyAcknowledgementsToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.ThirdPartyAcknowledgementsToolStripMenuItem.Text = "Third-Party Acknowledgements"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 2000
        '
        'frmDataServConsole
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(913, 477)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "frmDataServConsole"
        Me.Text = "Northwind Controls, Inc. DataServ 3.0"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
