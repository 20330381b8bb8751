' Stand-in for the maker's Galradex hypot tester library (not available): a serial link through System.IO.Ports; no tester is attached here, so StartReading fails to open the port.
Imports System.IO.Ports
Imports AlveZa.Components.Tags

Namespace Global.DataservCustomizations.Galradex

    ''' <summary>
    ''' One value the tester reports; ShortName is its tag name in the Hypot group.
    ''' </summary>
    Public Class HypotCommand
        Public Sub New(shortName As String)
            Me.ShortName = shortName
        End Sub

        Public ReadOnly Property ShortName As String
        Public Property Value As String = ""
    End Class

    ''' <summary>
    ''' A hypot tester on a serial port. CustomData: port name, then optionally the baud rate
    ''' ("COM5|9600"). Each line the tester sends becomes the LAST value, or the ERROR value when
    ''' it starts with "ERR".
    ''' </summary>
    Public Class HypotTester
        Public Const GroupName As String = "Hypot"

        Private ReadOnly _port As SerialPort
        Private _handler As EventHandler
        Private ReadOnly _pending As New Text.StringBuilder

        Public ReadOnly Property LastResult As New HypotCommand("LAST")
        Public ReadOnly Property ErrorResult As New HypotCommand("ERROR")

        Public Sub New(customData As String)
            Dim fields = If(customData, "").Split("|"c)
            _port = New SerialPort(fields(0).Trim)
            If fields.Length > 1 AndAlso IsNumeric(fields(1)) Then _port.BaudRate = CInt(fields(1))
            _port.NewLine = vbCrLf
        End Sub

        ''' <summary>
        ''' The Hypot tag group with one text tag per reported value.
        ''' </summary>
        Public Function PopulateTags() As TagGroup
            Dim group As New TagGroup(GroupName, GroupName, 0, GroupName)
            For Each reported As HypotCommand In {LastResult, ErrorResult}
                Dim tag As New Tag(reported.ShortName, GroupName, "", Tag.Tag_Type.STR)
                tag.Value = reported.Value
                group.Tags.Add(tag)
            Next
            Return group
        End Function

        ''' <summary>
        ''' Opens the port (throwing when it cannot be opened); handler is called with the
        ''' HypotCommand as sender each time a value arrives.
        ''' </summary>
        Public Sub StartReading(handler As EventHandler)
            _handler = handler
            AddHandler _port.DataReceived, AddressOf PortDataReceived
            _port.Open()
        End Sub

        ''' <summary>
        ''' Sends the tag's value to the tester as one line; nothing is sent while the port is closed.
        ''' </summary>
        Public Sub WriteTag(tag As Tag)
            If Not _port.IsOpen Then Return
            _port.WriteLine(CStr(tag.Value))
        End Sub

        Private Sub PortDataReceived(sender As Object, e As SerialDataReceivedEventArgs)
            _pending.Append(_port.ReadExisting())
            Dim text = _pending.ToString()
            Dim lineEnd = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            While lineEnd >= 0
                Dim line = text.Substring(0, lineEnd).Trim
                text = text.Substring(lineEnd + 1)
                If line <> "" Then
                    Dim reported = If(line.StartsWith("ERR", StringComparison.OrdinalIgnoreCase), ErrorResult, LastResult)
                    reported.Value = line
                    _handler?.Invoke(reported, EventArgs.Empty)
                End If
                lineEnd = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            End While
            _pending.Clear().Append(text)
        End Sub
    End Class

    Public NotInheritable Class HypotInteractions

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when the tester has reported a result (the Hypot LAST tag holds text).
        ''' </summary>
        Public Shared Function CheckCompletion(hypot As HypotTester, tags As TagList) As Boolean
            Return HasText(hypot, tags, "LAST")
        End Function

        ''' <summary>
        ''' True when the tester has reported an error (the Hypot ERROR tag holds text).
        ''' </summary>
        Public Shared Function CheckError(hypot As HypotTester, tags As TagList) As Boolean
            Return HasText(hypot, tags, "ERROR")
        End Function

        Private Shared Function HasText(hypot As HypotTester, tags As TagList, name As String) As Boolean
            If hypot Is Nothing OrElse tags Is Nothing Then Return False
            Dim tag = tags.Tag(HypotTester.GroupName, name)
            Return tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(tag.Value))
        End Function
    End Class

End Namespace
