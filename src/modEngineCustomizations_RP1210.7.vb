Imports System.IO
Imports DataservCustomizations.RP1210_DPA_5
Imports DataservData
Imports BeltadorGlobal
Imports DataservNeighborhood
Imports BeltadorTag
Imports Newtonsoft.Json
Imports SerialPort
Imports ParallelExtensionsExtras
Imports DataservOptionCodes
Imports System.Net
Imports System.Net.Sockets

Partial Public Module modEngineCustomizations_RP1210

#Region "Declarations"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Polls every 250 ms and calls UpdateInfoGroup each time, until CAN_RP1210_CloseRequested is
    ''' set; the delay comes before the first update.
    ''' </summary>
    Private Async Function UpdateInfoGroupLoop() As Task

        While Not CAN_RP1210_CloseRequested
            Await Task.Delay(250)
            modEngineCustomizations_RP1210.UpdateInfoGroup()
        End While

    End Function

    ''' <summary>
    ''' Accepts TCP connections on the given port from any local address and hands each accepted
    ''' socket to TcpClientListeningSocket on a pool thread, so one slow or blocking connection does
    ''' not hold up further accepts.
    ''' </summary>
    Private Async Function TcpClientListing(port As Integer) As Task

        Dim localEndPoint As New System.Net.IPEndPoint(IPAddress.Any, port)
        Dim listener As New Socket(
            localEndPoint.AddressFamily,
            SocketType.Stream,
            ProtocolType.Tcp)

        ' Bind the socket to the local endpoint
        listener.Bind(localEndPoint)
        ' Up to 100 pending connections may queue before AcceptAsync takes them.
        listener.Listen(100)

        Try
            While Not CAN_RP1210_CloseRequested
                ' The close flag is checked only between accepts, so this await holds the loop
                ' until the next client connects.
                Dim s As Socket = Await listener.AcceptAsync()
                ' The local endpoint is passed along so the reader can resolve the channel from
                ' its port through _ChannelMap.
                Task.Run(Sub() TcpClientListeningSocket(s, localEndPoint, port))
            End While
        Finally
            ' Runs whenever the accept loop ends, including on an exception, so the port is
            ' released.
            listener.Close()
        End Try

    End Function

    ''' <summary>
    ''' Connects out to remoteAddress on the same port and repeatedly sends queued transmit frames
    ''' for the channel mapped to that port; any failure is logged when debug logging is on and the
    ''' connection is retried after 5 seconds.
    ''' </summary>
    Private Async Function TcpClientSender(port As Integer, remoteAddress As String) As Task

        ' The port doubles as the key into _ChannelMap, so the port must already be mapped before
        ' this runs.
        Dim _channel = _ChannelMap(port)
        Dim RemoteEP As New IPEndPoint(IPAddress.Parse(remoteAddress), port)

        While Not CAN_RP1210_CloseRequested
            Try
                Using clientSocket = New Socket(RemoteEP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                    While Not CAN_RP1210_CloseRequested
                        Await clientSocket.ConnectAsync(RemoteEP)

                        Try
                            While Not CAN_RP1210_CloseRequested AndAlso clientSocket.Connected
                                ' Pulls the pending outgoing frames for this channel; the loop
                                ' repeats this every 50 ms while the socket stays connected.
                                Dim messages = ProcessTxMessages(_channel)
                                For Each pcan As PCAN_GATEWAY_CAN_FD_FRAME In messages
                                    ' Frames of up to 8 data bytes are sent as one serialized
                                    ' gateway frame; larger ones take the fast packet path below.
                                    If pcan.DLC <= 8 Then
                                        Dim buffer As New ArraySegment(Of Byte)(pcan.GetBytes())

                                        Dim bytes = Await clientSocket.SendAsync(buffer, SocketFlags.None)
                                    Else ' Fast Packet
                                        Try

                                            Dim sequenceId As Byte = 0
                                            ' _FastPacketSID is built lazily, keyed first by
                                            ' channel and then by CAN ID, so each ID on each
                                            ' channel keeps its own sequence counter starting at
                                            ' 0.
                                            If _FastPacketSID Is Nothing Then
                                                _FastPacketSID = New Dictionary(Of Integer, Dictionary(Of Long, Byte))
                                            End If
                                            If Not _FastPacketSID.ContainsKey(_channel) Then _FastPacketSID.Add(_channel, New Dictionary(Of Long, Byte))
                                            If _FastPacketSID(_channel) Is Nothing Then
                                                _FastPacketSID(_channel) = New Dictionary(Of Long, Byte)
                                            End If
                                            If _FastPacketSID(_channel).ContainsKey(CType(pcan.CANID, Long)) Then
                                                sequenceId = _FastPacketSID(_channel)(CType(pcan.CANID, Long))
                                            Else
                                                _FastPacketSID(_channel).Add(CType(pcan.CANID, Long), 0)
                                            End If
                                            ' The counter value read before the increment is the
                                            ' one used for this message.
                                            Dim canMessages = pcan.GetBytes_NMEAFastPacket(sequenceId)
                                            Console.WriteLine("TestDisplayWindow")
                                            ' The counter steps by 32 and wraps after 224, giving
                                            ' the cycle 0, 32, 64 … 224, 0; for example a stored
                                            ' 224 is used for this message and reset to 0 for the
                                            ' next.
                                            If _FastPacketSID(_channel)(pcan.CANID) >= 224 Then
                                                _FastPacketSID(_channel)(pcan.CANID) = 0
                                            Else
                                                _FastPacketSID(_channel)(pcan.CANID) += 32
                                            End If


                                            ' Each part of the split message is sent separately
                                            ' with a 50 ms pause so the parts arrive in order.
                                            For Each canMsg In canMessages
                                                Dim buffer As New ArraySegment(Of Byte)(canMsg)

                                                Dim bytes = Await clientSocket.SendAsync(buffer, SocketFlags.None)
                                                Await Task.Delay(50) ' Slight delay to ensure the processing order
                                            Next

                                        Catch ex As Exception
                                            If CAN_RP1210_DebugLoging = True Then AllBeltadorLog.AddLogItem("RP1210 - PCANGATEWAY - In Sender FastPacket.",
                                                    LogItem.DataservEvents.CustomizationError,
                                                    ex.Message,
                                                    ex.StackTrace,
                                                    LogLevel.Info)
                                        End Try
                                    End If

                                Next

                                Await Task.Delay(50)
                            End While

                        Catch Exception As Exception
                            If CAN_RP1210_DebugLoging = True Then AllBeltadorLog.AddLogItem("RP1210 - PCANGATEWAY - In Sender ProcessTX.",
                                                    LogItem.DataservEvents.CustomizationError,
                                                    Exception.Message,
                                                    Exception.StackTrace,
                                                    LogLevel.Info)

                        End Try
                    End While
                End Using

            Catch ex As Exception
                If CAN_RP1210_DebugLoging = True Then AllBeltadorLog.AddLogItem("RP1210 - PCANGATEWAY - In Sender Client Connection.",
                                            LogItem.DataservEvents.CustomizationError,
                                            ex.Message,
                                            ex.StackTrace,
                                            LogLevel.Info)

            End Try
            ' Reached after any connection or send failure, so reconnect attempts are spaced 5
            ' seconds apart.
            Await Task.Delay(5000)
        End While

    End Function

    ''' <summary>
    ''' Reads length-prefixed frames from an accepted socket, joins any partial frame left from the
    ''' previous read, cuts the bytes into gateway frames, stamps each with the channel mapped to
    ''' the local port and passes it to ProcessReceive_PCANGATEWAY; the socket is closed when the
    ''' loop ends for any reason.
    ''' </summary>
    Private Sub TcpClientListeningSocket(s As Socket, localEndPoint As IPEndPoint, port As Integer)
        ' Holds trailing bytes of an incomplete frame until the next read, where they are placed
        ' in front of the new data.
        Dim existBuffer() As Byte = Nothing

        Try
        While Not CAN_RP1210_CloseRequested AndAlso s.Connected
            Dim hdrBuffer(1) As Byte
            Dim dataBuffer(512) As Byte
            Dim Receive As Integer = 0
            Dim length As Integer = 0
            Try

                ' The first 2 bytes are a big-endian length that counts the header itself.
                Dim byteCount As Integer = ReceiveExact(s, hdrBuffer)

                If byteCount = hdrBuffer.Length Then
                    ' Reversed so BitConverter reads big-endian order on a little-endian host,
                    ' then reversed back so the header is copied on in wire order; header 00 24
                    ' gives length 36.
                    Array.Reverse(hdrBuffer)
                    length = BitConverter.ToUInt16(hdrBuffer, 0)
                    Array.Reverse(hdrBuffer)
                Else
                    Exit While
                End If

                ' A length below 2 cannot even cover its own header, so the stream is treated as
                ' broken.
                If length < hdrBuffer.Length Then
                    Exit While
                End If

                ' Sized for the rest of the frame; for length 36 that is 34 bytes.
                ReDim dataBuffer(length - hdrBuffer.Length - 1)

                Receive = ReceiveExact(s, dataBuffer)
                ' A short read means ReceiveExact saw the peer close, so reading stops.
                If Receive < dataBuffer.Length Then
                    Exit While
                End If

            Catch ex As SocketException
                Exit While
            End Try

            ' With no leftover this holds exactly header plus data; with leftover it is resized to
            ' hold leftover, header and data.
            Dim readBuffer(length - 1) As Byte

            If existBuffer IsNot Nothing AndAlso existBuffer.Length > 0 Then
                ' There is an existing buffer
                ReDim readBuffer(existBuffer.Length + hdrBuffer.Length + Receive - 1)
                Array.Copy(existBuffer, readBuffer, existBuffer.Length)
                Array.Copy(hdrBuffer, 0, readBuffer, existBuffer.Length, hdrBuffer.Length)
                Array.Copy(dataBuffer, 0, readBuffer, existBuffer.Length + hdrBuffer.Length, Receive)
                existBuffer = Nothing

            Else
                ' no existing bufffer
                Array.Copy(hdrBuffer, 0, readBuffer, 0, hdrBuffer.Length)
                Array.Copy(dataBuffer, 0, readBuffer, hdrBuffer.Length, Receive)

            End If

            Dim indexControl As Integer = 0
            ' Walks readBuffer frame by frame; indexControl marks the start of the next unread
            ' frame.
            While indexControl < readBuffer.Length - 1
                ' A length over 92 is not handled as one frame; instead each occurrence of the
                ' byte pattern, which opens with a 36-byte header, is located and cut as a 36-byte
                ' frame.
                If length > 92 Then
                    Dim n = Global.AlveZa.[Global].Functions.ByteIndexOf(readBuffer, {&H0, &H24, &H0, &H80, &H0, 0}, indexControl)
                    If n < 0 Then
                        Exit While
                    End If
                    indexControl = n
                    length = &H24

                End If
                ' A zero length would never advance indexControl, so the walk stops.
                If length = 0 Then
                    Exit While
                End If
                ' When the frame runs past the end of the buffer, the remaining bytes are kept in
                ' existBuffer for the next read.
                If indexControl + length > readBuffer.Length Then
                    ReDim existBuffer(readBuffer.Length - indexControl - 1)
                    Array.Copy(readBuffer, indexControl, existBuffer, 0, readBuffer.Length - indexControl)
                    Exit While
                End If

                Dim canFrameBuffer(length - 1) As Byte
                Array.Copy(readBuffer, indexControl, canFrameBuffer, 0, length)
                indexControl = indexControl + length

                Dim gatewayFrame As New PCAN_GATEWAY_CAN_FD_FRAME(canFrameBuffer)
                ' The channel comes from the local port, so every frame on one listener gets the
                ' same channel.
                gatewayFrame.Channel = CByte(_ChannelMap(localEndPoint.Port))
                Dim dataString As New System.Text.StringBuilder
                If CAN_RP1210_DebugLoging = True Then
                    ' When debug logging is on, logs the first Receive bytes of readBuffer as hex,
                    ' each wrapped in brackets.
                    For i = 0 To Receive - 1
                        dataString.Append("[")
                        dataString.Append(readBuffer(i).ToString("X2"))
                        dataString.Append("]")
                    Next
                    AllBeltadorLog.AddLogItem($"RP1210 - PCAN Gateway ({port}) : {dataString.ToString()}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                End If
                ProcessReceive_PCANGATEWAY(gatewayFrame)
            End While

        End While
        Finally
            s.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Calls Receive until the buffer is full or the peer closes (Receive returns 0), and returns
    ''' the number of bytes actually read, so the caller can spot a short read by comparing against
    ''' the buffer length.
    ''' </summary>
    Private Function ReceiveExact(s As Socket, buffer() As Byte) As Integer
        Dim total As Integer = 0
        While total < buffer.Length
            ' Each call fills from the current offset, so data split across several TCP segments
            ' ends up in order in the buffer.
            Dim n As Integer = s.Receive(buffer, total, buffer.Length - total, SocketFlags.None)
            If n <= 0 Then Exit While
            total += n
        End While
        Return total
    End Function


#End Region
#Region "Classes"
#End Region
#Region "Enumerations"
#End Region
End Module
#Region "Server Class"

#End Region
#Region "DataSets"

#End Region
#Region "DPA"

#End Region
#Region "XML"
#Region "Other"

#End Region
#End Region
