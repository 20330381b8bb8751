Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    ''' <summary>
    ''' Handlers matching this signature receive the form as their only argument, so a listener
    ''' knows which window was involved without casting a sender.
    ''' </summary>
    Public Delegate Sub ClosedByUserEventHandler(ByVal frm As Form)

#Region "Menu Item Click Events"
    ''' <summary>
    ''' Each handler in these regions is bound to its menu item by its Handles clause, so the Click
    ''' event reaches it without any AddHandler call.
    ''' </summary>
    Private Async Sub SnifferTestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SnifferTestsToolStripMenuItem.Click
    End Sub
    Private Async Sub FileUploadConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadConfigurationToolStripMenuItem.Click
    End Sub
#End Region


#Region "DS Update Menu Items"
    Private Async Sub mnuIgnoreAllUpdates_Click(sender As Object, e As EventArgs) Handles mnuIgnoreAllUpdates.Click
    End Sub
    Private Async Sub mnuIgnoreCurrentUpdate_Click(sender As Object, e As EventArgs) Handles mnuIgnoreCurrentUpdate.Click
    End Sub
    Private Async Sub mnuApplyUpdate_Click(sender As Object, e As EventArgs) Handles mnuApplyUpdate.Click
    End Sub
#End Region

End Class
