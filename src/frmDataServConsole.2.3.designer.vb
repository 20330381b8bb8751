Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form

    Friend WithEvents DeserializeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
