''' <summary>
''' Sends a test mail from the To, Subject and Message boxes through the mail manager's default
''' route, then reports the outcome in a message box.
''' </summary>
Public Class frmTestMail

    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        Dim sendResult As Integer

        sendResult = BeltadorNotification.BeltadorMailManager.getInstance.SendMailThroughDefault(ToTextBox.Text, SubjectTextBox.Text, MessageTextBox.Text)
        ' Only a result of exactly 1 counts as success; any other value shows the failure message.
        If sendResult = 1 Then
            MsgBox("Mail Successfuly Sent.")
        Else
            MsgBox("Mail Failed To Send.")
        End If


    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub
End Class
