' Stand-in for the default web page service the engine was built with (not available): it takes
' the port, so a second engine sees it in use, and answers every request that no page is served.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class HttpPageService

    Private ReadOnly _listener As TcpListener

    Public Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Any, port)
        _listener.Start()
        _listener.BeginAcceptTcpClient(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(result As IAsyncResult)
        Try
            Using client = _listener.EndAcceptTcpClient(result)
                Dim reply = Encoding.ASCII.GetBytes("HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                client.GetStream().Write(reply, 0, reply.Length)
            End Using
            _listener.BeginAcceptTcpClient(AddressOf Answer, Nothing)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

End Class
