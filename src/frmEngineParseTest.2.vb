''' <summary>
''' Parses the statement box text with RegularExpression.Parse and shows the result, or opens an
''' ExpressionDesigner seeded with that text and handed the same parse call as a lambda.
''' </summary>
Public Class frmEngineParseTest

    Private Sub ParseTestButton_Click(sender As Object, e As EventArgs) Handles ParseTestButton.Click
        Try
            Dim result = BeltadorParseEngine.RegularExpression.Parse(ParseTestStatementTB.Text, Nothing)
            ' [NULL] marks a Nothing result, unlike the empty box a thrown parse leaves.
            If result Is Nothing Then ParseTestResultTB.Text = "[NULL]" Else ParseTestResultTB.Text = result.ToString
        Catch ex As Exception
            ParseTestResultTB.Text = ""
            Dim mb As New BeltadorMessaging.MessageDisplay("Your Parse String is likely malformed.", ex.Message, BeltadorMessaging.Theme.Themes.Error, BeltadorMessaging.ButtonType.Okay, Nothing)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim pexp = New BeltadorParseEngine.ExpressionDesigner(ParseTestStatementTB.Text, Function(s As String) (BeltadorParseEngine.RegularExpression.Parse(s, Nothing)))
        pexp.Show()
    End Sub
End Class
