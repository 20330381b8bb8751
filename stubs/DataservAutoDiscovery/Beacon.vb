' Stand-in for the maker's DataservAutoDiscovery library (not available): a UDP broadcast beacon that announces this engine on the network.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Global.DataservAutoDiscovery

    ''' <summary>
    ''' While started, broadcasts "type|port|BeaconData" (UTF-8) every IntervalMs to UDP port
    ''' DiscoveryPort, and answers the same text to any datagram that carries the type.
    ''' </summary>
    Public Class Beacon

        Public Const DiscoveryPort As Integer = 35891
        Public Const IntervalMs As Integer = 2000

        Private ReadOnly _type As String
        Private ReadOnly _advertisedPort As Integer
        Private _udp As UdpClient
        Private _timer As Timer

        Public Property BeaconData As String = ""

        Public Sub New(ByVal beaconType As String, ByVal advertisedPort As Integer)
            _type = beaconType
            _advertisedPort = advertisedPort
        End Sub

        Private Function Message() As Byte()
            Return Encoding.UTF8.GetBytes(_type & "|" & _advertisedPort & "|" & BeaconData)
        End Function

        Public Sub Start()
            If _udp IsNot Nothing Then Return
            _udp = New UdpClient
            _udp.EnableBroadcast = True
            _udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Try
                _udp.Client.Bind(New IPEndPoint(IPAddress.Any, DiscoveryPort))
                _udp.BeginReceive(AddressOf Received, Nothing)
            Catch ex As SocketException
                ' Another beacon owns the port: this one only announces.
            End Try
            _timer = New Timer(Sub(s) Announce(), Nothing, 0, IntervalMs)
        End Sub

        Private Sub Announce()
            Try
                Dim data = Message()
                _udp?.Send(data, data.Length, New IPEndPoint(IPAddress.Broadcast, DiscoveryPort))
            Catch
            End Try
        End Sub

        Private Sub Received(ByVal ar As IAsyncResult)
            Dim udp = _udp
            If udp Is Nothing Then Return
            Try
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim data = udp.EndReceive(ar, from)
                Dim text = Encoding.UTF8.GetString(data)
                ' A query carries the type alone; announcements (with '|') are not answered.
                If text = _type Then
                    Dim reply = Message()
                    udp.Send(reply, reply.Length, from)
                End If
                udp.BeginReceive(AddressOf Received, Nothing)
            Catch
            End Try
        End Sub

        Public Sub [Stop]()
            _timer?.Dispose()
            _timer = Nothing
            _udp?.Close()
            _udp = Nothing
        End Sub
    End Class

End Namespace
