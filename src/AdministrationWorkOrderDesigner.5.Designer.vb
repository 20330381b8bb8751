<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

End Class
