' Two buttons exercise RegularExpression.Parse on the statement text box: one parses it once and
' shows the result or an error message, and the other opens an ExpressionDesigner seeded with that
' text.
Imports DataservMessaging
Public Class frmEngineParseTest

    Private Sub ParseTestButton_Click(sender As Object, e As EventArgs) Handles ParseTestButton.Click
        Try
            Dim BooleanResult As Object = RegularExpression.Parse(ParseTestStatementTB.Text, Nothing)
            If BooleanResult Is Nothing Then
                ' Shows a visible marker so a Nothing result can be told apart from a result whose
                ' text is empty.
                ParseTestResultTB.Text = "[NULL]"
            Else
                ParseTestResultTB.Text = BooleanResult.ToString
            End If
        Catch ex As Exception
            ' Clears the previous output so a stale result is not shown beside the error.
            ParseTestResultTB.Text = ""
            Dim msg As New MessageDisplay("Your Parse String is likely malformed.", ex.Message, Theme.Themes.Error, ButtonType.Okay, Nothing)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The lambda makes the same Parse call as the test button, with Nothing as its second
        ' argument.
        Dim exp As New BeltadorParseEngine.ExpressionDesigner(Me.ParseTestStatementTB.Text, Function(statement As String) RegularExpression.Parse(statement, Nothing))
        exp.Show()
    End Sub
End Class
