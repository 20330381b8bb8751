Partial Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form

    Friend WithEvents FileUploadTestToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FixersToolStripMenuItem As ToolStripMenuItem
End Class
