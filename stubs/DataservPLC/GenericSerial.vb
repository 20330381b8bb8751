' Stand-in for the maker's DataservPLC library (not available): generic and ASCII serial devices from the GenericSerialDevices configuration. No serial device is attached here: the port never opens and the device reports that once through ErrorEvent.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.DataservPLC.Device.GenericSerial

    Public NotInheritable Class CommonFunctions
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The text as the smallest fitting numeric type (Integer, Long or Decimal, else Double), so
        ''' "1", "1.0" and "01" compare equal. Non-numeric text is returned unchanged.
        ''' </summary>
        Public Shared Function GetAppropriateNumericType(text As String) As Object
            Dim s As String = If(text, "").Trim()
            Dim i As Integer
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then Return i
            Dim l As Long
            If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then Return l
            Dim d As Decimal
            If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                If d = Decimal.Truncate(d) AndAlso d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then Return CInt(d)
                If d = Decimal.Truncate(d) AndAlso d >= Long.MinValue AndAlso d <= Long.MaxValue Then Return CLng(d)
                Return d
            End If
            Dim dbl As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, dbl) Then Return dbl
            Return text
        End Function
    End Class

    ''' <summary>
    ''' A device on a serial port (one GenericSerialDevice row: DeviceName, PortName, BaudRate,
    ''' Parity, DataBits, StopBits, WipeTag, WipeValue). Received packets would be queued in
    ''' DataQueue and announced by DataReceivedEvent. No device is attached: shortly after it is
    ''' built the device tries its port once and raises ErrorEvent, and no data arrives.
    ''' </summary>
    Public Class GenericSerialDevice
        Implements IDisposable

        Public Class ErrorEventArgs
            Inherits EventArgs
            Public ReadOnly Property Message As String
            Public Sub New(message As String)
                Me.Message = message
            End Sub
        End Class

        Public Class LogEventArgs
            Inherits EventArgs
            Public ReadOnly Property Message As String
            Public Sub New(message As String)
                Me.Message = message
            End Sub
        End Class

        Public Class HeartbeatEventArgs
            Inherits EventArgs
            Public ReadOnly Property LastReadTime As DateTime
            Public Sub New(lastReadTime As DateTime)
                Me.LastReadTime = lastReadTime
            End Sub
        End Class

        Public Event DataReceivedEvent(sender As GenericSerialDevice, e As EventArgs)
        Public Event ErrorEvent(sender As GenericSerialDevice, e As ErrorEventArgs)
        Public Event LogEvent(sender As GenericSerialDevice, e As LogEventArgs)
        Public Event HeartbeatEvent(sender As GenericSerialDevice, e As HeartbeatEventArgs)
        Public Event CleanupRequested(sender As GenericSerialDevice, e As EventArgs)

        Public Property Name As String
        Public Property PortName As String
        Public Property BaudRate As Integer
        Public Property Parity As Integer
        Public Property DataBits As Integer
        Public Property StopBits As Integer
        Public Property WipeTag As String
        Public Property WipeValue As String
        Public Property PreviousWipeTagValue As Object

        Public ReadOnly Property AccessLock As New Object
        Public ReadOnly Property DataQueue As New ConcurrentQueue(Of Byte())

        Private _disposed As Boolean

        Public Sub New(row As DataRow)
            Name = CStr(row("DeviceName"))
            PortName = TextOf(row, "PortName")
            BaudRate = IntOf(row, "BaudRate")
            Parity = IntOf(row, "Parity")
            DataBits = IntOf(row, "DataBits")
            StopBits = IntOf(row, "StopBits")
            WipeTag = TextOf(row, "WipeTag")
            WipeValue = TextOf(row, "WipeValue")
            ' The open attempt waits until the manager has attached its handlers.
            Task.Delay(1000).ContinueWith(Sub(t) TryOpenPort())
        End Sub

        Protected Shared Function TextOf(row As DataRow, column As String) As String
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ""
            Return CStr(row(column))
        End Function

        Private Shared Function IntOf(row As DataRow, column As String) As Integer
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return 0
            Return CInt(row(column))
        End Function

        Private Sub TryOpenPort()
            If _disposed Then Return
            RaiseEvent ErrorEvent(Me, New ErrorEventArgs($"Serial port '{PortName}' for '{Name}' is not available (no device attached)."))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

    ''' <summary>
    ''' A serial device that sends text lines. Each RegexValidator row (TagName, Regex) turns a
    ''' matching line into a tag value (the first capture group, or the whole match); when the
    ''' validator has AcceptedValues rows (Value), only those values are taken.
    ''' </summary>
    Public Class ASCIISerialDevice
        Inherits GenericSerialDevice

        Private ReadOnly _validators As New List(Of Tuple(Of String, Regex))
        Private ReadOnly _acceptedValues As New List(Of String)

        Public Sub New(row As DataRow, regexValidators As DataRow(), acceptedValues As DataRow())
            MyBase.New(row)
            For Each v As DataRow In regexValidators
                Dim pattern As String = TextOf(v, "Regex")
                If pattern <> "" Then _validators.Add(Tuple.Create(TextOf(v, "TagName"), New Regex(pattern)))
            Next
            For Each a As DataRow In acceptedValues
                _acceptedValues.Add(TextOf(a, "Value"))
            Next
        End Sub

        ''' <summary>(tag name, value) from the first validator that matches the text, or Nothing.</summary>
        Public Function ProcessRegexValidators(data As String) As Tuple(Of String, String)
            For Each v In _validators
                Dim m As Match = v.Item2.Match(If(data, ""))
                If Not m.Success Then Continue For
                Dim value As String = If(m.Groups.Count > 1, m.Groups(1).Value, m.Value).Trim()
                If _acceptedValues.Count > 0 AndAlso Not _acceptedValues.Contains(value) Then Continue For
                Return Tuple.Create(v.Item1, value)
            Next
            Return Nothing
        End Function
    End Class

End Namespace
