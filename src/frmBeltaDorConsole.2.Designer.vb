<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form

    Friend WithEvents AdministerMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeparatorToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SeparatorToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SeparatorToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator

End Class
