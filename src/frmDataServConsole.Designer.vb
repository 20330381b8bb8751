<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener
End Class
