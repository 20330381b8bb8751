Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    Public Delegate Sub ClosedByUserEventHandler(ByVal frm As Form)

#Region "Menu Item Click Events"
    Private Async Sub SnifferTestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SnifferTestsToolStripMenuItem.Click
        ' The permission check is awaited before any screen is created; when it is denied, nothing
        ' opens.
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerSnifferTests", Me) Then
            Dim objSnifferTestAdministration As New AdministrationSnifferTest([Global].Configuration.ConfigurationDataPath)
            objSnifferTestAdministration.ShowDialog()
        End If
    End Sub
    Private Async Sub FileUploadConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadConfigurationToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerFileUploads", Me) Then
            Dim objAdminFileUpload As New BeltadorHybridUI.AdminFileUpload
            objAdminFileUpload.Datapath = [Global].Configuration.ConfigurationDataPath
            ' This opens as an MDI child of this console, unlike the modal sniffer-test dialog.
            objAdminFileUpload.MdiParent = Me
            ' CInt rounds halves to even, so a console width of 1201 gives 600.5, which becomes
            ' 600.
            objAdminFileUpload.Width = CInt(Me.Width / 2)
            objAdminFileUpload.Show()
        End If
    End Sub
#End Region


#Region "DS Update Menu Items"
    Private Async Sub mnuIgnoreAllUpdates_Click(sender As Object, e As EventArgs) Handles mnuIgnoreAllUpdates.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("UpdateSoftware", Me) Then
            Dim IsDsVersionUpdateIgnored As Boolean = IgnoreDSVersionUpdate("All") 'All updates will now be ignored.
            Dim IgnoreVersionUpdateResult As String = If(IsDsVersionUpdateIgnored = True, "All Version Updates Ignored", "Error Ignoring Update")
            Select Case IgnoreVersionUpdateResult
                Case "All Version Updates Ignored"
                    MessageBox.Show("All updates will now be ignored.", "Update Ignored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Error Ignoring Update"
                    MessageBox.Show("An error occurred while trying to ignore the update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case Else
                    MessageBox.Show("Unexpected response from update service.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Select
            ' The update menu is hidden whether or not ignoring succeeded.
            mnuUpdateDS.Visible = False
        End If
    End Sub
    Private Async Sub mnuIgnoreCurrentUpdate_Click(sender As Object, e As EventArgs) Handles mnuIgnoreCurrentUpdate.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("UpdateSoftware", Me) Then
            Dim strLatestDSVer As String = GetRemoteVersion()
            ' A null or empty remote version means there is no version to ignore, so nothing is
            ' passed to IgnoreDSVersionUpdate.
            If String.IsNullOrEmpty(strLatestDSVer) Then
                AllBeltadorLog.AddLogItem("Could not retrieve the remote version.", LogItem.BeltadorEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
                mnuUpdateDS.Visible = False
                StopTimer()
            Else
                ' Only the version string just fetched is passed to IgnoreDSVersionUpdate.
                Dim IsDsVersionUpdateIgnored As Boolean = IgnoreDSVersionUpdate(strLatestDSVer)
                Dim IgnoreVersionUpdateResult As String = If(IsDsVersionUpdateIgnored = True, "Current Version Update Ignored", "Error Ignoring Update")
                Select Case IgnoreVersionUpdateResult
                    Case "Current Version Update Ignored"
                        MessageBox.Show("The current update will now be ignored.", "Update Ignored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Case "Error Ignoring Update"
                        MessageBox.Show("An error occurred while trying to ignore the update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Case Else
                        MessageBox.Show("Unexpected response from update service.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Select
                mnuUpdateDS.Visible = False
            End If
        End If
    End Sub
    Private Async Sub mnuApplyUpdate_Click(sender As Object, e As EventArgs) Handles mnuApplyUpdate.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("UpdateSoftware", Me) Then
            ' The running-cycles check comes before the confirmation prompt, so the user is not
            ' asked to confirm an update that would be refused.
            If AllRunningCycles.Count > 0 Then
                Dim msg As New BeltadorMessaging.MessageDisplay("Cannot start update process while cycles are running.", BeltadorMessaging.Theme.Themes.Error, BeltadorMessaging.ButtonType.Okay, Nothing)
                Exit Sub
            End If
            Dim UpdateResult As DialogResult = New BeltadorMessaging.MessageDisplay("Confirm Update", "Do you want to start the update process?", BeltadorMessaging.Theme.Themes.Question, BeltadorMessaging.ButtonType.YesNo, Nothing).DialogResult
            ' Only an explicit No stops here; any other dialog result goes on to start the update.
            If UpdateResult = DialogResult.No Then Exit Sub

            ' Create and configure a new Form
            Dim DSUpdateStatusForm As New Form With {
                .Text = "Update Process",
                .StartPosition = FormStartPosition.CenterScreen,
                .Size = New System.Drawing.Size(340, 120),
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .ControlBox = False ' Disable the control box
            }

            ' Create and configure a new Label for the message
            Dim DSUpdateLabel As New Label With {
                .Text = "Update in progress, please wait...",
                .AutoSize = True,
                .Location = New System.Drawing.Point(10, 10)
            }

            ' Add the Label to the Form
            DSUpdateStatusForm.Controls.Add(DSUpdateLabel)

            ' Display the Form
            DSUpdateStatusForm.Show(Me)


            ' The update menu is hidden before the background work starts, so it cannot be clicked
            ' again while this update is in progress.
            Me.mnuUpdateDS.Visible = False

            Dim msgStart As New BeltadorMessaging.MessageDisplay("Update process started!", "Update Started", BeltadorMessaging.Theme.Themes.Informative, BeltadorMessaging.ButtonType.Okay, Nothing)
            ' Perform time-consuming update process in a background thread
            Dim success As Boolean = Await System.Threading.Tasks.Task.Run(Function()
                                                                               Try
                                                                                   ' UpdateSoftware runs on a thread-pool thread so the
                                                                                   ' UI stays responsive; the Await resumes on the UI
                                                                                   ' thread, where the status form is closed and
                                                                                   ' FinishUpdate is called.
                                                                                   Return UpdateSoftware()
                                                                               Catch ex As Exception
                                                                                   ' Any exception from UpdateSoftware becomes a False
                                                                                   ' result, so FinishUpdate still runs and the status
                                                                                   ' form is still closed.
                                                                                   Return False
                                                                               End Try
                                                                           End Function)
            Me.Enabled = True

            ' Close the update status form
            DSUpdateStatusForm.Close()

            ' Finish the update process
            FinishUpdate(DSUpdateStatusForm, success)
        End If
    End Sub
#End Region

End Class
