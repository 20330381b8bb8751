' Test form that validates the recipient and message, then queues the mail through the shared mail
' manager's default sender and shows the outcome. Validation converts the domain to ASCII, then
' applies a loose pattern, treating regex timeouts and unconvertible domains as invalid.
Imports BeltadorNotification
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class frmTestMail

    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        If Not IsValidEmail(ToTextBox.Text) Then
            MsgBox("Invalid email address. Mail Failed To Enqueue.")
            Exit Sub
        End If
        If String.IsNullOrEmpty(MessageTextBox.Text) Then
            MsgBox("Message is required. Mail Failed To Enqueue.")
            Exit Sub
        End If
        ' A return of 1 counts as enqueued; any other value is reported as a failure.
        Dim value As Integer = BeltadorMailManager.getInstance().SendMailThroughDefault(ToTextBox.Text, SubjectTextBox.Text, MessageTextBox.Text)
        If value = 1 Then
            MsgBox("Mail Successfuly Enqueued.")
        Else
            MsgBox("Mail Failed To Enqueue.")
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Private Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then
            Return False
        End If

        Try
            ' Normalize the domain
            email = Regex.Replace(email, "(@)(.+)$", New MatchEvaluator(AddressOf DomainMapper), RegexOptions.None, TimeSpan.FromMilliseconds(200))
        Catch e As RegexMatchTimeoutException
            Return False
        Catch e As ArgumentException
            ' GetAscii raises ArgumentException for a domain it cannot convert, so such addresses
            ' are rejected.
            Return False
        End Try

        Try
            Return Regex.IsMatch(email, "^[^@\s]+@[^@\s]+\.[^@\s]+$", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250))
        Catch e As RegexMatchTimeoutException
            Return False
        End Try
    End Function

    Private Function DomainMapper(match As Match) As String
        ' IdnMapping class with default property values.
        Dim idn As New IdnMapping()
        Dim domainName = idn.GetAscii(match.Groups(2).Value)

        Return match.Groups(1).Value + domainName
    End Function

End Class
