Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Components.Communications

    ''' <summary>
    ''' Accepts TCP connections on the engine's port and hands each one over as a Client through
    ''' ClientConnected. Construction binds the port (on every local address, so 127.0.0.1
    ''' reaches it) and throws when the port is taken.
    ''' </summary>
    Public Class Listener

        ''' <summary>
        ''' Raised for each accepted connection with the new (not yet started) client and Nothing,
        ''' or with Nothing and the exception when accepting failed.
        ''' </summary>
        Public Event ClientConnected(newClient As Client, ex As Exception)

        Private ReadOnly _listener As TcpListener
        Private ReadOnly _acceptThread As Thread
        Private _stopping As Boolean = False

        Public ReadOnly Property Port As Integer

        Public Sub New(port As Integer)
            Me.Port = port
            _listener = New TcpListener(IPAddress.Any, port)
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then _listener.ExclusiveAddressUse = True
            Try
                _listener.Start()
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.AddressAlreadyInUse AndAlso
                                            Environment.OSVersion.Platform <> PlatformID.Win32NT AndAlso Not SomeoneListens(port)
                ' On Unix the port stays blocked for a while by closed connections of an earlier
                ' run (TIME_WAIT). Nobody listens on it, so it is taken over; a port that another
                ' program listens on is still refused above.
                _listener = New TcpListener(IPAddress.Any, port)
                _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                _listener.Start()
            End Try
            _acceptThread = New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "Listener " & port}
            _acceptThread.Start()
        End Sub

        Private Shared Function SomeoneListens(port As Integer) As Boolean
            Using probe As New TcpClient
                Try
                    Return probe.ConnectAsync(IPAddress.Loopback, port).Wait(1000) AndAlso probe.Connected
                Catch ex As Exception
                    Return False
                End Try
            End Using
        End Function

        Private Sub AcceptLoop()
            While Not _stopping
                Dim accepted As Socket = Nothing
                Try
                    accepted = _listener.AcceptSocket()
                Catch ex As Exception
                    If _stopping Then Exit While
                    RaiseEvent ClientConnected(Nothing, ex)
                    ' A listener that keeps failing must not spin the processor.
                    Thread.Sleep(100)
                    Continue While
                End Try

                Try
                    RaiseEvent ClientConnected(New Client(accepted), Nothing)
                Catch ex As Exception
                    ' A failing handler must not stop the accepting of further connections.
                End Try
            End While
        End Sub

        ''' <summary>
        ''' Stops accepting and frees the port. Connected clients stay open.
        ''' </summary>
        Public Sub [Stop]()
            _stopping = True
            _listener.Stop()
        End Sub

    End Class

End Namespace
