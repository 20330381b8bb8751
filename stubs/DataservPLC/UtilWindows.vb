' Stand-in for the maker's DataservPLC library (not available): the serial test and register spy windows. No PLC or serial device is attached here.
Imports System.IO.Ports

Namespace Global.DataservPLC.Util

    ''' <summary>The serial test window: lists the serial ports of this computer.</summary>
    Public Class SerialUtil
        Inherits Form

        Public Sub New()
            Text = "Serial Test"
            ClientSize = New Size(360, 200)
            Dim ports As String() = {}
            Try
                ports = SerialPort.GetPortNames()
            Catch ex As Exception
            End Try
            Dim lst As New ListBox With {.Dock = DockStyle.Fill}
            lst.Items.AddRange(ports.OrderBy(Function(p) p).ToArray)
            Controls.Add(lst)
            Controls.Add(New Label With {.Dock = DockStyle.Top, .Height = 24,
                                         .Text = If(ports.Length = 0, "This computer has no serial ports.", "Serial ports of this computer:")})
        End Sub
    End Class

    ''' <summary>The PLC register spy. No PLC is reachable here.</summary>
    Public Class RegisterSpy
        Inherits Form

        Public Sub New()
            Text = "Register Spy"
            ClientSize = New Size(360, 80)
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Text = "No PLC is connected to this system."})
        End Sub
    End Class

End Namespace
