' Stand-in for the maker's DataservPLC library (not available): the small "write one tag" window, which sends the write to the engine's listener.
Imports System.Net

Namespace Global.DataservPLC

    ''' <summary>
    ''' Asks for a new value for one tag and sends it to the engine at host:port as
    ''' GET /Write?WRITESTYLE=KEYPAIR&amp;&lt;tag full name&gt;=&lt;value&gt;; the engine's reply is shown.
    ''' </summary>
    Public Class WriteSingleTag
        Inherits Form

        Private ReadOnly lblTag As New Label With {.AutoSize = True, .Location = New Point(12, 12)}
        Private ReadOnly txtValue As New TextBox With {.Location = New Point(12, 40), .Width = 300}
        Private WithEvents btnWrite As New Button With {.Text = "Write", .Location = New Point(12, 72), .Width = 90}
        Private WithEvents btnClose As New Button With {.Text = "Close", .Location = New Point(108, 72), .Width = 90}
        Private ReadOnly lblResult As New Label With {.AutoSize = True, .Location = New Point(12, 106), .MaximumSize = New Size(400, 0)}

        Private _host As String = "localhost"
        Private _port As String = ""
        Private _tagName As String = ""

        Public Sub New()
            Text = "Write Tag"
            ClientSize = New Size(420, 150)
            Controls.AddRange(New Control() {lblTag, txtValue, btnWrite, btnClose, lblResult})
            AcceptButton = btnWrite
        End Sub

        Public Sub DisplayForm(host As String, port As String, tagFullName As String, value As Object)
            _host = host
            _port = port
            _tagName = tagFullName
            lblTag.Text = tagFullName
            txtValue.Text = If(value Is Nothing, "", value.ToString())
            lblResult.Text = ""
            Show()
        End Sub

        ''' <summary>The request sent to the listener for the current tag and value.</summary>
        Private Function BuildRequestUri(value As String) As String
            Return $"http://{_host}:{_port}/Write?WRITESTYLE=KEYPAIR&{Uri.EscapeDataString(_tagName)}={Uri.EscapeDataString(value)}"
        End Function

        Private Async Sub btnWrite_Click(sender As Object, e As EventArgs) Handles btnWrite.Click
            btnWrite.Enabled = False
            lblResult.Text = "Writing..."
            Try
                Using client As New WebClient()
                    lblResult.Text = Await client.DownloadStringTaskAsync(BuildRequestUri(txtValue.Text))
                End Using
            Catch ex As Exception
                lblResult.Text = "Write failed: " & ex.Message
            Finally
                btnWrite.Enabled = True
            End Try
        End Sub

        Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
            Close()
        End Sub

    End Class

End Namespace
