Imports AlveZa.Redirect
Imports WindowsInput

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements IRedirectListener

End Class
