Partial Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

End Class
