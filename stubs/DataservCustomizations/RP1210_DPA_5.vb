' Stand-in for the maker's RP1210 / DPA-5 adapter library (not available): J1939 message coding is done for real, but no RP1210 adapter is attached here, so every adapter call reports the RP1210 "no device" codes; PCAN gateway frames go over real TCP sockets.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Global.DataservCustomizations.RP1210_DPA_5

    ''' <summary>
    ''' The RP1210 API of a vehicle adapter, bound through LoadDLLAndFunctions.
    ''' </summary>
    Public Class RP1210_Class

        ' RP1210 return codes and command numbers (TMC RP1210).
        Public Const NON_BLOCKING_IO As Short = 0
        Public Const BLOCKING_IO As Short = 1
        Public Const RP1210_Set_All_Filters_States_to_Pass As Short = 3
        Public Const RP1210_Protect_J1939_Address As Short = 19
        Public Const ERR_INVALID_CLIENT_ID As Short = 129
        Public Const ERR_HARDWARE_NOT_RESPONDING As Short = 142
        Public Const ERR_CANNOT_SET_CAN_BAUDRATE As Short = 224

        ''' <summary>
        ''' A J1939 message as sent or received through the adapter.
        ''' </summary>
        Public Structure sJ1939Message
            Public ulTimeStamp As UInteger
            Public nChannel As Short
            Public ulPGN As UInteger
            Public ucPriority As Byte
            Public ucSourceAddress As Byte
            Public ucDestAddress As Byte
            ''' <summary>
            ''' How the message travels: "BAM", "RTS/CTS" or, for gateway frames, "CAN".
            ''' </summary>
            Public sHow As String
            Public ulDataLength As UInteger
            Public ucData As Byte()
        End Structure

        Public Delegate Function RP1210_ClientConnect(hwndClient As IntPtr, nDeviceID As Short, fpchProtocol As StringBuilder, lTxBufferSize As Integer, lRcvBufferSize As Integer, nIsAppPacketizingIncomingMsgs As Short) As Short
        Public Delegate Function RP1210_ClientDisconnect(nClientID As Short) As Short
        Public Delegate Function RP1210_SendMessage(nClientID As Short, fpchClientMessage As Byte(), nMessageSize As Short, nNotifyStatusOnTx As Short, nBlockOnSend As Short) As Short
        Public Delegate Function RP1210_ReadMessage(nClientID As Short, fpchAPIMessage As Byte(), nBufferSize As Short, nBlockOnRead As Short) As Short
        Public Delegate Function RP1210_SendCommand(nCommandNumber As Short, nClientID As Short, fpchClientCommand As StringBuilder, nMessageSize As Short) As Short

        Public pRP1210_ClientConnect As RP1210_ClientConnect
        Public pRP1210_ClientDisconnect As RP1210_ClientDisconnect
        Public pRP1210_SendMessage As RP1210_SendMessage
        Public pRP1210_ReadMessage As RP1210_ReadMessage
        Public pRP1210_SendCommand As RP1210_SendCommand

        ''' <summary>
        ''' The adapter library the functions were bound for.
        ''' </summary>
        Public ReadOnly Property DllPath As String

        ''' <summary>
        ''' Binds the RP1210 functions for the adapter library at dllPath. No adapter is attached
        ''' to this host, so they are bound to the host's "no device" answers: connecting reports
        ''' ERR_HARDWARE_NOT_RESPONDING and every client call ERR_INVALID_CLIENT_ID.
        ''' </summary>
        Public Sub LoadDLLAndFunctions(dllPath As String)
            _DllPath = dllPath
            pRP1210_ClientConnect = Function(hwnd, device, protocol, tx, rx, packetizing) ERR_HARDWARE_NOT_RESPONDING
            pRP1210_ClientDisconnect = Function(client) ERR_INVALID_CLIENT_ID
            pRP1210_SendMessage = Function(client, message, size, notify, block) ERR_INVALID_CLIENT_ID
            pRP1210_ReadMessage = Function(client, buffer, size, block) -ERR_INVALID_CLIENT_ID
            pRP1210_SendCommand = Function(command, client, data, size) ERR_INVALID_CLIENT_ID
        End Sub

        Public Sub FreeLibraryAndFunctions()
            pRP1210_ClientConnect = Nothing
            pRP1210_ClientDisconnect = Nothing
            pRP1210_SendMessage = Nothing
            pRP1210_ReadMessage = Nothing
            pRP1210_SendCommand = Nothing
        End Sub

        ''' <summary>
        ''' Claims a J1939 source address for the client (Protect J1939 Address, blocking until
        ''' the claim completes). True when the adapter accepted it.
        ''' </summary>
        Public Function ClaimJ1939Address(clientId As Short, address As Byte) As Boolean
            ' Address, then the 8-byte J1939 NAME (all zero), then 0 = block until done.
            Dim command As New StringBuilder
            command.Append(ChrW(address))
            command.Append(New String(ChrW(0), 8))
            command.Append(ChrW(0))
            Return pRP1210_SendCommand(RP1210_Protect_J1939_Address, clientId, command, CShort(command.Length)) = 0
        End Function

        ''' <summary>
        ''' Reads an RP1210 J1939 receive buffer: 4-byte big-endian timestamp, PGN (3 bytes, low
        ''' byte first), how/priority, source, destination, then the data.
        ''' </summary>
        Public Function DecodeRxJ1939Message(buffer As Byte(), length As Short, channel As Short) As sJ1939Message
            Dim msg = DecodeBody(buffer, 4, length, channel)
            msg.ulTimeStamp = (CUInt(buffer(0)) << 24) Or (CUInt(buffer(1)) << 16) Or (CUInt(buffer(2)) << 8) Or buffer(3)
            Return msg
        End Function

        ''' <summary>
        ''' Reads an RP1210 J1939 send buffer: PGN (3 bytes, low byte first), how/priority, source,
        ''' destination, then the data.
        ''' </summary>
        Public Function DecodeTxJ1939Message(buffer As Byte(), length As Short, channel As Short) As sJ1939Message
            Return DecodeBody(buffer, 0, length, channel)
        End Function

        Public Function J1939RxMessageToString(msg As sJ1939Message) As String
            Return "Rx " & MessageText(msg)
        End Function

        Public Function J1939TxMessageToString(msg As sJ1939Message) As String
            Return "Tx " & MessageText(msg)
        End Function

        Private Shared Function DecodeBody(buffer As Byte(), start As Integer, length As Integer, channel As Short) As sJ1939Message
            If length < start + 6 Then Throw New ArgumentException($"A J1939 message needs at least {start + 6} bytes; {length} given.")
            Dim msg As New sJ1939Message
            msg.nChannel = channel
            msg.ulPGN = CUInt(buffer(start)) Or (CUInt(buffer(start + 1)) << 8) Or (CUInt(buffer(start + 2)) << 16)
            msg.ucPriority = CByte(buffer(start + 3) And &H7)
            msg.sHow = If((buffer(start + 3) And &H80) <> 0, "BAM", "RTS/CTS")
            msg.ucSourceAddress = buffer(start + 4)
            msg.ucDestAddress = buffer(start + 5)
            Dim dataLength = length - (start + 6)
            msg.ulDataLength = CUInt(dataLength)
            msg.ucData = New Byte(dataLength - 1) {}
            Array.Copy(buffer, start + 6, msg.ucData, 0, dataLength)
            Return msg
        End Function

        Private Shared Function MessageText(msg As sJ1939Message) As String
            Dim data = If(msg.ucData, New Byte() {})
            Return $"Ch{msg.nChannel} T={msg.ulTimeStamp} PGN=0x{msg.ulPGN:X5} P={msg.ucPriority} SA=0x{msg.ucSourceAddress:X2} DA=0x{msg.ucDestAddress:X2} {msg.sHow} Len={msg.ulDataLength} [{String.Join(" ", data.Select(Function(b) b.ToString("X2")))}]"
        End Function
    End Class

    <Flags>
    Public Enum CAN_FD_Frame_Flags As UShort
        Frame_Is_Extended_ID = &H2
        Priority_Should_Be_Ignored = &H8
    End Enum

    ''' <summary>
    ''' One CAN frame in the PCAN gateway's TCP format (big-endian): length (2), message type (2),
    ''' tag (8), timestamp low (4), timestamp high (4), channel (1), DLC (1), flags (2), CAN ID (4),
    ''' then the data; the header is 28 bytes.
    ''' </summary>
    Public Class PCAN_GATEWAY_CAN_FD_FRAME
        Public Const HeaderSize As Integer = 28

        Public Length As UShort
        Public MessageType As UShort
        Public Tag As ULong
        Public TimeStampLow As UInteger
        Public TimeStampHigh As UInteger
        Public Channel As Byte
        Public DLC As Byte
        Public Flags As CAN_FD_Frame_Flags
        Public CANID As UInteger
        Public CANDATA As Byte() = {}

        Public Sub New()
        End Sub

        Public Sub New(bytes As Byte())
            If bytes Is Nothing OrElse bytes.Length < HeaderSize Then Throw New ArgumentException("A gateway frame needs its 28-byte header.")
            Length = CUShort(ReadBigEndian(bytes, 0, 2))
            MessageType = CUShort(ReadBigEndian(bytes, 2, 2))
            Tag = ReadBigEndian(bytes, 4, 8)
            TimeStampLow = CUInt(ReadBigEndian(bytes, 12, 4))
            TimeStampHigh = CUInt(ReadBigEndian(bytes, 16, 4))
            Channel = bytes(20)
            DLC = bytes(21)
            Flags = CType(ReadBigEndian(bytes, 22, 2), CAN_FD_Frame_Flags)
            CANID = CUInt(ReadBigEndian(bytes, 24, 4))
            Dim dataLength = Math.Min(CInt(Length), bytes.Length) - HeaderSize
            CANDATA = New Byte(Math.Max(dataLength, 0) - 1) {}
            Array.Copy(bytes, HeaderSize, CANDATA, 0, CANDATA.Length)
        End Sub

        Public Function GetBytes() As Byte()
            Dim data = If(CANDATA, New Byte() {})
            Dim bytes(HeaderSize + data.Length - 1) As Byte
            WriteBigEndian(bytes, 0, 2, CULng(bytes.Length))
            WriteBigEndian(bytes, 2, 2, MessageType)
            WriteBigEndian(bytes, 4, 8, Tag)
            WriteBigEndian(bytes, 12, 4, TimeStampLow)
            WriteBigEndian(bytes, 16, 4, TimeStampHigh)
            bytes(20) = Channel
            bytes(21) = DLC
            WriteBigEndian(bytes, 22, 2, CULng(Flags))
            WriteBigEndian(bytes, 24, 4, CANID)
            Array.Copy(data, 0, bytes, HeaderSize, data.Length)
            Return bytes
        End Function

        ''' <summary>
        ''' Splits data longer than 8 bytes into NMEA 2000 fast-packet frames: the first carries the
        ''' sequence/frame counter, the total length and 6 bytes, each later one the counter and 7
        ''' bytes, padded with FF. sequenceId is the counter's upper three bits (0, 32, 64...).
        ''' </summary>
        Public Function GetBytes_NMEAFastPacket(sequenceId As Byte) As List(Of Byte())
            Dim data = If(CANDATA, New Byte() {})
            Dim frames As New List(Of Byte())
            Dim index = 0
            Dim frameNumber = 0
            Do
                Dim payload As New List(Of Byte) From {CByte((sequenceId And &HE0) Or (frameNumber And &H1F))}
                If frameNumber = 0 Then payload.Add(CByte(data.Length And &HFF))
                While payload.Count < 8
                    payload.Add(If(index < data.Length, data(index), CByte(&HFF)))
                    index += 1
                End While
                Dim part As New PCAN_GATEWAY_CAN_FD_FRAME With {
                    .MessageType = MessageType, .Tag = Tag, .TimeStampLow = TimeStampLow, .TimeStampHigh = TimeStampHigh,
                    .Channel = Channel, .DLC = 8, .Flags = Flags, .CANID = CANID, .CANDATA = payload.ToArray}
                part.Length = CUShort(HeaderSize + 8)
                frames.Add(part.GetBytes())
                frameNumber += 1
            Loop While index < data.Length
            Return frames
        End Function

        Private Shared Function ReadBigEndian(bytes As Byte(), offset As Integer, count As Integer) As ULong
            Dim value As ULong = 0
            For i = 0 To count - 1
                value = (value << 8) Or bytes(offset + i)
            Next
            Return value
        End Function

        Private Shared Sub WriteBigEndian(bytes As Byte(), offset As Integer, count As Integer, value As ULong)
            For i = count - 1 To 0 Step -1
                bytes(offset + i) = CByte(value And &HFFUL)
                value >>= 8
            Next
        End Sub
    End Class

    ''' <summary>
    ''' TCP links to PCAN gateways: each one received frames into a shared queue that
    ''' GetPCANFrames empties.
    ''' </summary>
    Public Module PCANGatewaySocketConnect

        Private ReadOnly _frames As New BlockingCollection(Of PCAN_GATEWAY_CAN_FD_FRAME)

        ''' <summary>
        ''' Connects to the gateway at hostAddress:port and starts receiving its frames. Throws
        ''' when the gateway cannot be reached.
        ''' </summary>
        Public Sub PCANSETTINGSetup(hostAddress As String, port As Integer)
            Dim client As New TcpClient()
            Try
                client.Connect(hostAddress, port)
            Catch
                client.Close()
                Throw
            End Try
            Dim receiver As New Thread(Sub() ReceiveFrames(client)) With {.IsBackground = True, .Name = $"PCAN gateway {hostAddress}:{port}"}
            receiver.Start()
        End Sub

        ''' <summary>
        ''' The frames received since the last call; waits up to 100 ms when none is queued.
        ''' </summary>
        Public Function GetPCANFrames() As List(Of PCAN_GATEWAY_CAN_FD_FRAME)
            Dim result As New List(Of PCAN_GATEWAY_CAN_FD_FRAME)
            Dim frame As PCAN_GATEWAY_CAN_FD_FRAME = Nothing
            If _frames.TryTake(frame, 100) Then
                result.Add(frame)
                While _frames.TryTake(frame)
                    result.Add(frame)
                End While
            End If
            Return result
        End Function

        Private Sub ReceiveFrames(client As TcpClient)
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim header(1) As Byte
                    If Not ReadFully(stream, header, 0, 2) Then Exit Do
                    Dim length = (CInt(header(0)) << 8) Or header(1)
                    If length < PCAN_GATEWAY_CAN_FD_FRAME.HeaderSize Then Exit Do
                    Dim frameBytes(length - 1) As Byte
                    Array.Copy(header, frameBytes, 2)
                    If Not ReadFully(stream, frameBytes, 2, length - 2) Then Exit Do
                    _frames.Add(New PCAN_GATEWAY_CAN_FD_FRAME(frameBytes))
                Loop
            End Using
        End Sub

        Private Function ReadFully(stream As IO.Stream, buffer As Byte(), offset As Integer, count As Integer) As Boolean
            While count > 0
                Dim read As Integer
                Try
                    read = stream.Read(buffer, offset, count)
                Catch ex As IO.IOException
                    Return False
                End Try
                If read <= 0 Then Return False
                offset += read
                count -= read
            End While
            Return True
        End Function

    End Module

End Namespace
