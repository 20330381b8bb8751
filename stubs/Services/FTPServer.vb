' Stand-in for the FTP server component the engine was built with (not available): it takes the
' control port and answers every connection that the service is not available.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class FTPServer

    Private ReadOnly _port As Integer
    Private _listener As TcpListener

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public Sub StartServer()
        _listener = New TcpListener(IPAddress.Any, _port)
        _listener.Start()
        _listener.BeginAcceptTcpClient(AddressOf Refuse, Nothing)
    End Sub

    Private Sub Refuse(result As IAsyncResult)
        Try
            Using client = _listener.EndAcceptTcpClient(result)
                Dim reply = Encoding.ASCII.GetBytes("421 Service not available." & vbCrLf)
                client.GetStream().Write(reply, 0, reply.Length)
            End Using
            _listener.BeginAcceptTcpClient(AddressOf Refuse, Nothing)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

End Class
