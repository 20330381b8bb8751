Imports System.Globalization
Imports System.Text.RegularExpressions
Imports DataservNotification

Public Class frmTestMail
    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click

        ' Checked first, so a blank or malformed address never reaches the mail manager.
        If Not IsValidEmail(ToTextBox.Text) Then
            MsgBox("Invalid email address. Mail Failed To Enqueue.")
            Return
        End If

        ' The subject may be empty but the message may not. Whitespace-only text still passes this
        ' check.
        If String.IsNullOrEmpty(MessageTextBox.Text) Then
            MsgBox("Message is required. Mail Failed To Enqueue.")
            Return
        End If

        Dim result = DataservMailManager.getInstance().SendMailThroughDefault(ToTextBox.Text, SubjectTextBox.Text, MessageTextBox.Text)

        ' Any value other than 1 is reported as a failure.
        If result = 1 Then
            MsgBox("Mail Successfuly Enqueued.")
            Return
        End If

        MsgBox("Mail Failed To Enqueue.")

    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns False for null or whitespace input, for either regex timing out, and for a domain
    ''' that IdnMapping rejects.
    ''' </summary>
    Private Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then
            Return False
        End If

        Try
            ' Normalize the domain
            email = Regex.Replace(email, "(@)(.+)$", AddressOf Me.DomainMapper, RegexOptions.None, TimeSpan.FromMilliseconds(200))
        Catch e As RegexMatchTimeoutException
            Return False
        Catch e As ArgumentException
            Return False
        End Try

        Try
            Return Regex.IsMatch(email, "^[^@\s]+@[^@\s]+\.[^@\s]+$", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250))
        Catch e As RegexMatchTimeoutException
            Return False
        End Try
    End Function

    Private Function DomainMapper(match As Match) As String
        ' Use IdnMapping class to convert Unicode domain names.
        Dim idn = New IdnMapping()

        ' Pull out and process domain name (throws ArgumentException on invalid)
        Dim domainName As String = idn.GetAscii(match.Groups(2).Value)

        ' Replaces the matched text with "@" plus the ASCII domain, leaving the local part
        ' untouched.
        Return match.Groups(1).Value + domainName
    End Function
End Class
