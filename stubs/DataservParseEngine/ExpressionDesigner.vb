' Stand-in for the maker's DataservParseEngine library (not available): the expression designer window, which evaluates the typed statement with the caller's function.
Namespace Global.DataservParseEngine

    ''' <summary>
    ''' A statement box and a Test button: Test passes the statement to the function the window was
    ''' given and shows what it returns (or the error it raises).
    ''' </summary>
    Public Class ExpressionDesigner
        Inherits Form

        Private ReadOnly _evaluate As Func(Of String, Object)
        Private ReadOnly txtStatement As New TextBox With {.Location = New Point(12, 30), .Size = New Size(536, 60), .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        Private ReadOnly txtResult As New TextBox With {.Location = New Point(12, 130), .Size = New Size(536, 60), .Multiline = True, .ReadOnly = True}

        Public Sub New(evaluate As Func(Of String, Object))
            Me.New("", evaluate)
        End Sub

        Public Sub New(statement As String, evaluate As Func(Of String, Object))
            _evaluate = evaluate
            Text = "Expressions"
            ClientSize = New Size(560, 202)
            txtStatement.Text = If(statement, "")
            Dim btnTest As New Button With {.Text = "Test", .Location = New Point(473, 98), .Width = 75}
            AddHandler btnTest.Click, AddressOf TestStatement
            Controls.AddRange(New Control() {New Label With {.Text = "Statement", .Location = New Point(12, 10), .AutoSize = True}, txtStatement, btnTest,
                                             New Label With {.Text = "Result", .Location = New Point(12, 110), .AutoSize = True}, txtResult})
            AcceptButton = btnTest
        End Sub

        Private Sub TestStatement(sender As Object, e As EventArgs)
            Try
                If _evaluate Is Nothing Then
                    txtResult.Text = "No evaluator was given."
                    Return
                End If
                Dim result As Object = _evaluate(txtStatement.Text)
                txtResult.Text = If(result Is Nothing, "[NULL]", result.ToString)
            Catch ex As Exception
                txtResult.Text = "Error: " & ex.Message
            End Try
        End Sub

    End Class

End Namespace
