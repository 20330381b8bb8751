' Stand-in for the maker's DataservComponents library (not available): the sign-in window that guards the console's editors with the security library's users and permissions.
Namespace Global.DataservComponents

    ''' <summary>
    ''' Asks for a user name and password and checks them, and the permission asked for, against
    ''' DataservSecurity.SecurityManager.
    ''' </summary>
    Public Class LoginScreen
        Inherits Form

        Private ReadOnly txtUser As New TextBox With {.Location = New Point(110, 44), .Width = 220}
        Private ReadOnly txtPassword As New TextBox With {.Location = New Point(110, 74), .Width = 220, .UseSystemPasswordChar = True}
        Private ReadOnly lblMessage As New Label With {.Location = New Point(12, 10), .Size = New Size(320, 30)}

        Private Sub New(permission As String)
            Text = "Sign In"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(344, 146)
            lblMessage.Text = "Sign in with a user that holds the permission '" & permission & "'."
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(174, 108), .Width = 75}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(255, 108), .Width = 75}
            Controls.AddRange(New Control() {lblMessage,
                                             New Label With {.Text = "User name", .Location = New Point(12, 47), .AutoSize = True}, txtUser,
                                             New Label With {.Text = "Password", .Location = New Point(12, 77), .AutoSize = True}, txtPassword,
                                             ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        ''' <summary>
        ''' True when the signed-in user holds the permission. Otherwise the sign-in window asks for
        ''' a user until one that holds it signs in (True) or the user cancels (False).
        ''' </summary>
        Public Shared Function HasPermissions(permission As String, owner As IWin32Window) As Task(Of Boolean)
            Dim security = DataservSecurity.SecurityManager.getInstance()
            Dim current = security.CurrentUser
            If current IsNot Nothing AndAlso current.ChallengePermissions(permission) Then Return Task.FromResult(True)

            Using login As New LoginScreen(permission)
                If current IsNot Nothing Then login.txtUser.Text = current.Name
                Do While If(owner Is Nothing, login.ShowDialog(), login.ShowDialog(owner)) = DialogResult.OK
                    If Not security.BlockingAttemptStaticLogin(login.txtUser.Text.Trim, login.txtPassword.Text) Then
                        login.lblMessage.Text = "The user name or password is not correct."
                    ElseIf security.CurrentUser.ChallengePermissions(permission) Then
                        Return Task.FromResult(True)
                    Else
                        login.lblMessage.Text = "User '" & security.CurrentUser.Name & "' does not hold the permission '" & permission & "'."
                    End If
                    login.txtPassword.Clear()
                Loop
            End Using
            Return Task.FromResult(False)
        End Function

    End Class

End Namespace
