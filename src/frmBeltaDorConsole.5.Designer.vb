Partial Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form

    Friend WithEvents FilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SerialToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateComputerIPAddressToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExtractBackupToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VideoToolToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOracleTests As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LeakLocationsPromptToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator21 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AnalogCalibrationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator20 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CustomizationUtilitiesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExpressionDesignerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RulesUpdatedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InputPromptTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DropFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PerformancePoolToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewFormToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LegacyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SerialTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PluginTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DataImporterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileTemplateTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStepperValve As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PluginsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PluginViewerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator22 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SoundTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PeriodicBackupsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TranslationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator23 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents GenerateTranslationCSVToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AnalyticsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DataDumpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HypotSetupToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ScreenGrabTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SnifferTestsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
