' Gates two admin tools behind an awaited permission check on the console: the sniffer-test tool
' opens as a modal dialog, and the file uploader opens as a non-modal MDI child window inside this
' form.
Option Strict Off
Imports System.Net.Sockets
Imports System.Security.Permissions
Imports BeltadorTetraCOMM.TetraHRESTAPI
Imports FastColoredTextBoxNS
Imports BeltadorCommunications
Imports BeltadorTetraCOMM
Imports BeltadorOptionCodes
Imports BeltadorCycle
Imports BeltadorAdministration
Imports BeltadorComponents
Imports BeltadorData.Theme
Imports BeltadorHybridUI
Imports BeltadorTranslation
Imports BeltadorMessaging
Imports BeltadorPLC

Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form


Private Async Sub miAdminSnifferTest_Click(ByVal sender As Object, ByVal e As System.EventArgs)
  If Await LoginScreen.HasPermissions("AdministerSnifferTests", Me) Then
    Dim FormAdmin = New AdministrationSnifferTest([Global].Configuration.ConfigurationDataPath)
    FormAdmin.ShowDialog()
    ' A form shown with ShowDialog is not disposed when it closes, so it is released here after
    ' the dialog returns.
    FormAdmin.Dispose()
  End If
End Sub

    Private Async Sub miFileUploader_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerFileUploads", Me) Then
      Dim FileUploader = New AdminFileUpload With {.Datapath = [Global].Configuration.ConfigurationDataPath}
      FileUploader.MdiParent = Me
      ' Sets the uploader to half the console width, for example 1201 / 2 = 600.5, which CInt
      ' rounds to 600.
      FileUploader.Width = CInt(Width / 2)
      FileUploader.Show()
    End If
    End Sub

End Class
