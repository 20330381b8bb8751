' Stand-in for the maker's HMI program (DataservHMI.exe), which is not here. It shows one window
' with the arguments the engine started it with (/PORT:, /USEDIFF:...) and does nothing else.
Imports System.Windows.Forms

Public Module HmiStandIn

    Public Sub Main(args As String())
        Dim window As New Form With {.Text = "DataservHMI"}
        window.Controls.Add(New Label With {.Dock = DockStyle.Fill, .Text = String.Join(" ", args)})
        Application.Run(window)
    End Sub

End Module
