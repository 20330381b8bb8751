' Stand-in for the maker's DataservTetraCOMM library (not available): Tetra serial links (IPC3, LitePort, XMODEM download) over System.IO.Ports; no Tetra board is attached here.
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Namespace Global.DataservTetraCOMM

    ''' <summary>
    ''' What a Tetra utility window asks the engine to do.
    ''' </summary>
    Public Class CommEventRequestedEventArgs
        Inherits EventArgs

        Public Enum TetraMode
            IPC3
            LitePort
            XModem
            SendIPC3Command
        End Enum

        Public Sub New(requestedTetraMode As TetraMode)
            Me.RequestedTetraMode = requestedTetraMode
        End Sub

        Public ReadOnly Property RequestedTetraMode As TetraMode
        ''' <summary>
        ''' The serial port, or for SendIPC3Command the command text.
        ''' </summary>
        Public Property PortName As String = ""
        Public Property IPC3File As String = ""
        Public Property BinaryFilePath As String = ""
        Public Property TimeoutSeconds As Integer = 30
        Public Property MenuOptions As String() = {}
        Public Property Log As New StringBuilder
        Public Property Done As Boolean
    End Class

    Public NotInheritable Class TetraGlobals

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Bytes startIndex to endIndex, both included: GetSubBytes(80, 141, b) gives 62 bytes.
        ''' </summary>
        Public Shared Function GetSubBytes(startIndex As Integer, endIndex As Integer, source As Byte()) As Byte()
            Dim result(endIndex - startIndex) As Byte
            Array.Copy(source, startIndex, result, 0, result.Length)
            Return result
        End Function

        ''' <summary>
        ''' Hex bytes split by separator: "FC E6 05" gives {&amp;HFC, &amp;HE6, &amp;H05}.
        ''' </summary>
        Public Shared Function GetBytesFromString(text As String, separator As String) As Byte()
            Return text.Split({separator}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Convert.ToByte(s.Trim, 16)).ToArray
        End Function

        Public Shared Function BytesToSpaceDelimitedString(bytes As Byte()) As String
            Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
        End Function
    End Class

    ''' <summary>
    ''' Serial link to a Tetra IPC3 board. Reading opens or closes the port; sends go out as given,
    ''' pausing readPauseMs after every sendsBeforePause paced sends so the board can answer.
    ''' </summary>
    Public Class IPC3Messager
        Private ReadOnly _port As SerialPort
        Private ReadOnly _sendsBeforePause As Integer
        Private ReadOnly _readPauseMs As Integer
        Private _sendsSincePause As Integer

        ''' <summary>
        ''' Raised with a fresh tag group when the board reports its values.
        ''' </summary>
        Public Event IPC3TaglistUpdated(sender As Object, e As Global.AlveZa.Components.Tags.TagGroup)

        Public ReadOnly Property DatasetPath As String

        Public Sub New(datasetPath As String, portName As String, sendsBeforePause As Integer, readPauseMs As Integer, log As Object)
            Me.DatasetPath = datasetPath
            _port = New SerialPort(portName)
            _sendsBeforePause = sendsBeforePause
            _readPauseMs = readPauseMs
        End Sub

        ''' <summary>
        ''' True opens the port (throwing when it cannot be opened); False closes it.
        ''' </summary>
        Public Property Reading As Boolean
            Get
                Return _port.IsOpen
            End Get
            Set(value As Boolean)
                If value AndAlso Not _port.IsOpen Then _port.Open()
                If Not value AndAlso _port.IsOpen Then _port.Close()
            End Set
        End Property

        Public Sub SendMessage(message As Byte(), paced As Boolean)
            _port.Write(message, 0, message.Length)
            If paced AndAlso _sendsBeforePause > 0 Then
                _sendsSincePause += 1
                If _sendsSincePause >= _sendsBeforePause Then
                    _sendsSincePause = 0
                    Thread.Sleep(_readPauseMs)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Serial link to a Tetra LitePort board; Reading opens or closes the port.
    ''' </summary>
    Public Class LitePortMessager
        Private ReadOnly _port As SerialPort

        Public Event LitportTaglistUpdated(sender As Object, e As Global.AlveZa.Components.Tags.TagGroup)

        Public ReadOnly Property DatasetPath As String

        Public Sub New(datasetPath As String, portName As String)
            Me.DatasetPath = datasetPath
            _port = New SerialPort(portName)
        End Sub

        Public Property Reading As Boolean
            Get
                Return _port.IsOpen
            End Get
            Set(value As Boolean)
                If value AndAlso Not _port.IsOpen Then _port.Open()
                If Not value AndAlso _port.IsOpen Then _port.Close()
            End Set
        End Property
    End Class

    Public Class XModemDownloadResult
        Public Property Result As Boolean
        Public Property Logger As New StringBuilder
    End Class

    ''' <summary>
    ''' Sends a file to a board over XMODEM (128-byte blocks, CRC-16 or checksum as the receiver
    ''' asks), after typing the board's menu options to start its receiver.
    ''' </summary>
    Public Class XModemDownloader
        Private Const SOH As Byte = &H1
        Private Const EOT As Byte = &H4
        Private Const ACK As Byte = &H6
        Private Const NAK As Byte = &H15
        Private Const CAN As Byte = &H18
        Private Const CRC_MODE As Byte = &H43 ' "C"

        Private ReadOnly _port As SerialPort

        Public Event Timeout(sender As Object, e As EventArgs)

        Public Sub New(portName As String)
            _port = New SerialPort(portName) With {.ReadTimeout = 1000, .WriteTimeout = 5000}
        End Sub

        ''' <summary>
        ''' Never throws: every failure, including a timeout through the token, ends with Result
        ''' False and the reason in Logger.
        ''' </summary>
        Public Function DownloadFile(data As Byte(), token As CancellationToken, menuOptions As String()) As XModemDownloadResult
            Dim result As New XModemDownloadResult
            Dim log = result.Logger
            Try
                If Not _port.IsOpen Then _port.Open()
                log.AppendLine($"Port {_port.PortName} opened.")

                For Each opt In If(menuOptions, {})
                    _port.Write(opt & vbCr)
                    Thread.Sleep(500)
                    log.AppendLine($"Menu option '{opt}' sent; board replied '{_port.ReadExisting()}'.")
                Next

                Dim start = WaitFor(token, {CRC_MODE, NAK})
                Dim useCrc = (start = CRC_MODE)
                log.AppendLine($"Receiver ready ({If(useCrc, "CRC-16", "checksum")}).")

                Dim blockCount = Math.Max(1, CInt(Math.Ceiling(data.Length / 128.0)))
                For block = 0 To blockCount - 1
                    Dim payload(127) As Byte
                    For i = 0 To 127
                        payload(i) = If(block * 128 + i < data.Length, data(block * 128 + i), CByte(&H1A))
                    Next
                    Dim number = CByte((block + 1) And &HFF)
                    Dim frame As New List(Of Byte) From {SOH, number, CByte(255 - number)}
                    frame.AddRange(payload)
                    If useCrc Then
                        Dim crc = Crc16(payload)
                        frame.Add(CByte(crc >> 8))
                        frame.Add(CByte(crc And &HFF))
                    Else
                        frame.Add(CByte(payload.Sum(Function(b) CInt(b)) And &HFF))
                    End If
                    SendUntilAcknowledged(frame.ToArray, token, $"block {block + 1}")
                Next
                SendUntilAcknowledged({EOT}, token, "end of transfer")
                log.AppendLine($"{data.Length} bytes sent in {blockCount} blocks.")
                result.Result = True
            Catch ex As OperationCanceledException
                log.AppendLine("Download timed out.")
                RaiseEvent Timeout(Me, EventArgs.Empty)
            Catch ex As Exception
                log.AppendLine($"Download failed: {ex.Message}")
            End Try
            Return result
        End Function

        Public Sub ShutDown()
            If _port.IsOpen Then _port.Close()
            _port.Dispose()
        End Sub

        Private Sub SendUntilAcknowledged(frame As Byte(), token As CancellationToken, what As String)
            For attempt = 1 To 10
                _port.Write(frame, 0, frame.Length)
                Dim reply = WaitFor(token, {ACK, NAK, CAN})
                If reply = ACK Then Return
                If reply = CAN Then Throw New InvalidOperationException($"Receiver cancelled the transfer at {what}.")
            Next
            Throw New InvalidOperationException($"Receiver refused {what} ten times.")
        End Sub

        ''' <summary>
        ''' Reads until one of the wanted bytes arrives; other bytes (menu text) are skipped.
        ''' </summary>
        Private Function WaitFor(token As CancellationToken, wanted As Byte()) As Byte
            Do
                token.ThrowIfCancellationRequested()
                Try
                    Dim b = _port.ReadByte()
                    If b >= 0 AndAlso wanted.Contains(CByte(b)) Then Return CByte(b)
                Catch ex As TimeoutException
                End Try
            Loop
        End Function

        Private Shared Function Crc16(bytes As Byte()) As Integer
            Dim crc As Integer = 0
            For Each b In bytes
                crc = crc Xor (CInt(b) << 8)
                For i = 1 To 8
                    crc = If((crc And &H8000) <> 0, ((crc << 1) Xor &H1021), crc << 1) And &HFFFF
                Next
            Next
            Return crc
        End Function
    End Class

End Namespace
