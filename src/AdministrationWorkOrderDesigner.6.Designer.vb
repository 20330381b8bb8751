<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

End Class
