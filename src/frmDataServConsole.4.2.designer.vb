Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form

    Public WithEvents NotificationMainScreenToolStripMenuItem As ToolStripMenuItem
End Class
