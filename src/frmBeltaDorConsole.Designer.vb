<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form

End Class
