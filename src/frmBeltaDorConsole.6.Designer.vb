Partial Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    Friend WithEvents mnuMain As MenuStrip
    Friend WithEvents mnuFile As ToolStripMenuItem
    Friend WithEvents mnuAdmin As ToolStripMenuItem
    Friend WithEvents mnuDataMonitor As ToolStripMenuItem
    Friend WithEvents mnuLog As ToolStripMenuItem
    Friend WithEvents mnuDesigners As ToolStripMenuItem
    Friend WithEvents mnuDesigner_PLC As ToolStripMenuItem
    Friend WithEvents mnuDesigner_Tag As ToolStripMenuItem
    Friend WithEvents mnuDesigner_Table As ToolStripMenuItem
    Friend WithEvents mnuWindow As ToolStripMenuItem
    Friend WithEvents mnuRecipe As ToolStripMenuItem
    Friend WithEvents mnuOutputMappings As ToolStripMenuItem
    Friend WithEvents mnuCycles As ToolStripMenuItem
    Friend WithEvents mnuCircuits As ToolStripMenuItem
    Friend WithEvents mnuIdLookup As ToolStripMenuItem
    Friend WithEvents mnuGenericSerialDevices As ToolStripMenuItem
    Friend WithEvents mnuScanItems As ToolStripMenuItem
    Friend WithEvents mnuManualOperations As ToolStripMenuItem
    Friend WithEvents mnuData As ToolStripMenuItem
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents mnuDesignerEnvironment As ToolStripMenuItem
    Friend WithEvents mnuShowHMI As ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents HideAndShowHMIToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FlowTestToolStripMenuItem As ToolStripMenuItem
    Public WithEvents CustomizationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RestartToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UtilitiesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents XMLToMultilineStringDeclarationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EncapsulateImageToBase64StringToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents DisplayObjectMultiplyerToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents UniversalTagPickerToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents TernaryTestToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ParseTestToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
End Class
