' The data dump window: sends a request to this engine's listener and shows the answer.
Imports System.Net

''' <summary>
''' Sends the typed request (for example READ?TAGSCOPE=TAGLIST) to the engine's listener on
''' 127.0.0.1 and shows the raw answer.
''' </summary>
Public Class DataDump
    Inherits Form

    Private _port As Integer
    Private ReadOnly txtRequest As New TextBox With {.Dock = DockStyle.Fill, .Text = "READ?TAGSCOPE=TAGLIST"}
    Private ReadOnly txtAnswer As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}

    Public Sub New()
        Text = "Data Dump"
        ClientSize = New Size(720, 480)
        Dim btnSend As New Button With {.Text = "Send", .Dock = DockStyle.Right, .Width = 80}
        AddHandler btnSend.Click, AddressOf SendRequest
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        top.Controls.Add(txtRequest)
        top.Controls.Add(btnSend)
        Controls.Add(txtAnswer)
        Controls.Add(top)
        AcceptButton = btnSend
    End Sub

    ''' <summary>Shows the window for the listener on this port.</summary>
    Public Sub DisplayForm(listenPort As Integer)
        _port = listenPort
        Text = "Data Dump - 127.0.0.1:" & listenPort
        Show()
    End Sub

    Private Async Sub SendRequest(sender As Object, e As EventArgs)
        Dim address As String = "http://127.0.0.1:" & _port & "/" & txtRequest.Text.TrimStart("/"c)
        txtAnswer.Text = "Requesting " & address & " ..."
        Try
            Using client As New WebClient
                txtAnswer.Text = Await client.DownloadStringTaskAsync(address)
            End Using
        Catch ex As Exception
            txtAnswer.Text = "The request failed: " & ex.Message
        End Try
    End Sub
End Class
