' Holds the console form's redirect and software-update handlers. Redirect requests open the given
' URL through the operating system. Both update handlers first await a permission check on
' "UpdateSoftware" and do nothing if it fails. The menu handler records the current remote version
' as ignored. The button handler runs the update on a worker thread while a progress window is
' shown, then passes the outcome to FinishUpdate.
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports BeltadorGlobal
Imports BeltadorMessaging
Imports BeltadorComponents
Public Class frmBeltaDorConsole
    Implements Redirect.IRedirectListener

    Private Sub Redirect(url As Uri) Implements Redirect.IRedirectListener.Redirect
        Try
            ' Opens the full URL with the system's default handler; any failure is reported in a
            ' warning box rather than thrown to the caller.
            Process.Start(url.AbsoluteUri)
        Catch ex As Exception
            Dim msg As String = "There was an issue opening the provided URL: " & url.AbsoluteUri
            MsgBox(msg, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Async Sub mnuUpdateDS_Click(sender As Object, e As EventArgs) Handles mnuUpdateDS.Click


        If (Await LoginScreen.HasPermissions("UpdateSoftware", Me)) Then
            Dim remoteVersion As String

            ' An empty or Nothing result means the remote version could not be fetched, so the
            ' version is never passed on to be ignored.
            remoteVersion = modBeltadorUpdate.GetRemoteVersion()
            If String.IsNullOrEmpty(remoteVersion) Then
                AllBeltadorLog.AddLogItem("Could not retrieve the remote version.", LogItem.BeltadorEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
                ' Hiding the menu and stopping the update timer keeps further checks from running
                ' while the remote source is unreachable.
                mnuUpdateDS.Visible = False
                modBeltadorUpdate.StopTimer()
                Exit Sub
            End If

            'get flag of ignore of updates
            Dim ignoreFlag As Boolean = modBeltadorUpdate.IgnoreDSVersionUpdate(remoteVersion)
            ' Maps the ignore result to one of two fixed messages, which the Select below uses to
            ' choose the dialog.
            Dim ignoreDSUpdatesMsg As String = If(ignoreFlag, "Current Version Update Ignored", "Error Ignoring Update")
            Select Case ignoreDSUpdatesMsg
                Case "Current Version Update Ignored"
                    MessageBox.Show("The current update will now be ignored.", "Update Ignored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Error Ignoring Update"
                    MessageBox.Show("An error occurred while trying to ignore the update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case Else
                    MessageBox.Show("Unexpected response from update service.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Select

            ' Once handled, the menu item is hidden whether or not the ignore succeeded.
            mnuUpdateDS.Visible = False
        End If

    End Sub

    Private Async Sub btnStartUpdateProcess_Click(sender As Object, e As EventArgs) Handles btnStartUpdateProcess.Click
        If (Await LoginScreen.HasPermissions("UpdateSoftware", Me)) Then
            ' An update is refused while any cycle is still running.
            If AllRunningCycles.Count > 0 Then
                Dim invalidStartMessage As New MessageDisplay("Cannot start update process while cycles are running.", Theme.Themes.[Error], ButtonType.Okay, Nothing)
                Exit Sub
            End If

            Dim ConfirmStartUpdate As DialogResult = (New MessageDisplay("Confirm Update", "Do you want to start the update process?", Theme.Themes.Question, ButtonType.YesNo, Nothing)).DialogResult
            ' Only an explicit No cancels, so any other dialog result goes ahead with the update.
            If ConfirmStartUpdate = DialogResult.No Then
                Exit Sub
            End If

            ' The progress window has no control box, so the user cannot close it; it is closed in
            ' code once the update task ends.
            Dim popUpForm As New Form
            With popUpForm
                .Text = "Update Process"
                .StartPosition = FormStartPosition.CenterScreen
                .Size = New Size(340, 120)
                .FormBorderStyle = FormBorderStyle.FixedDialog
                .ControlBox = False

            End With
            Dim messageLabel As New Label With {
                .Text = "Update in progress, please wait...",
                .AutoSize = True,
                .Location = New Point(10, 10)
            }
            popUpForm.Controls.Add(messageLabel)
            popUpForm.Show(Me)

            mnuUpdateDS.Visible = False
            Dim modalMessage As New MessageDisplay("Update process started!", "Update Started", Theme.Themes.Informative, ButtonType.Okay, Nothing)
            Dim updateSuccess As Boolean

            ' Running the update on the thread pool keeps the UI responsive; exceptions are logged
            ' and turned into False, so the Await always yields a Boolean.
            updateSuccess = Await Task.Run(Function()
                                               Try
                                                   Return modBeltadorUpdate.UpdateSoftware()
                                               Catch ex As Exception
                                                   AllBeltadorLog.AddLogItem("Software update failed: " & ex.ToString(), LogItem.BeltadorEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
                                                   Return False
                                               End Try
                                           End Function)


            Me.Enabled = True
            popUpForm.Close()
            ' FinishUpdate receives the already-closed progress window along with the success
            ' flag.
            FinishUpdate(popUpForm, updateSuccess)

        End If

    End Sub


End Class
