' Stand-in for the maker's DPA-5 ISO 15765 pass-thru adapter library (not available): no pass-thru device is attached here, so sessions do not open and sends fail.
Namespace Global.DataservCustomizations.ISO_15765_DPA_5

    ''' <summary>
    ''' One diagnostic request and the state of its exchange.
    ''' </summary>
    Public Class ISO15765Request
        Public Sub New(request As String, positiveResponse As String, negativeResponse As String, timeoutMs As Integer, guid As String, command As String)
            Me.Request = request
            Me.PositiveResponse = positiveResponse
            Me.NegativeResponse = negativeResponse
            Me.TimeoutMs = timeoutMs
            Me.GUID = guid
            Me.Command = command
        End Sub

        Public ReadOnly Property Request As String
        Public ReadOnly Property PositiveResponse As String
        Public ReadOnly Property NegativeResponse As String
        Public ReadOnly Property TimeoutMs As Integer
        Public ReadOnly Property GUID As String
        Public ReadOnly Property Command As String
        Public Property Sent As Boolean
        Public Property Responded As Boolean
        Public Property Successful As Boolean
        Public Property TicksSent As Long
    End Class

    Public Class ISO15765Request_Collection
        Inherits List(Of ISO15765Request)
    End Class

    Public Module m15765_Declarations

        ''' <summary>
        ''' A received frame: the CAN identifier bytes followed by the payload.
        ''' </summary>
        Public Structure PASSTHRU_MSG
            Public DataSize As UInteger
            Public Data As Byte()
        End Structure

        Public ulProtocolBaud As UInteger = 500000

        ' The CAN identifier of the last session asked for; Nothing once freed.
        Private _requestId As Byte()

        ''' <summary>
        ''' Opens the pass-thru channel for the given 4-byte CAN identifier. status is "Success" only
        ''' when a device answered; here none is attached, so it carries the reason instead.
        ''' </summary>
        Public Function OpenPassThruSession(requestId As Byte(), ByRef status As String) As Boolean
            _requestId = requestId
            status = $"No DPA-5 pass-thru device found (ISO 15765 at {ulProtocolBaud} baud)."
            Return False
        End Function

        Public Function SendMessage(message As Byte(), ByRef bytesWritten As UInteger, ByRef response As String) As Boolean
            bytesWritten = 0
            If message Is Nothing Then
                response = "No message to send."
                Return False
            End If
            response = "Pass-thru session is not open: no DPA-5 device."
            Return False
        End Function

        ''' <summary>
        ''' Returns the next received frame, or one with Data Nothing when none is waiting.
        ''' </summary>
        Public Function ReadMessage() As PASSTHRU_MSG
            Return New PASSTHRU_MSG
        End Function

        Public Sub SetBaudRate(baud As UInteger)
            ulProtocolBaud = baud
        End Sub

        Public Sub FreeLibraryAndFunctions()
            _requestId = Nothing
        End Sub

        ''' <summary>
        ''' "18 DA 0B F9 10 40" gives its six bytes; Nothing when any part is not a hex byte.
        ''' </summary>
        Public Function GetBytesFromString(text As String) As Byte()
            If text Is Nothing Then Return Nothing
            Dim parts = text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim bytes(parts.Length - 1) As Byte
            For i = 0 To parts.Length - 1
                If Not Byte.TryParse(parts(i), Globalization.NumberStyles.HexNumber, Nothing, bytes(i)) Then Return Nothing
            Next
            Return bytes
        End Function

        ''' <summary>
        ''' The first size bytes as upper-case hex pairs separated by spaces.
        ''' </summary>
        Public Function GetHexStringFromBytes(bytes As Byte(), size As UInteger) As String
            Return String.Join(" ", bytes.Take(CInt(size)).Select(Function(b) b.ToString("X2")))
        End Function

        ''' <summary>
        ''' The unit's seed-to-key algorithm belongs to the adapter library and is not available here.
        ''' </summary>
        Public Function GetSecurityKey(seed As String) As String
            Throw New NotSupportedException($"No security key algorithm is available for seed '{seed}'.")
        End Function

    End Module

End Namespace
