' Stand-in for the maker's DataservEngineerTools library (not available): the stepper valve and flowmeter tool windows. No such device is attached here, and the windows say so.
Namespace Global.DataservEngineerTools

    ''' <summary>The stepper valve tool. No stepper valve controller is attached here.</summary>
    Public Class Stepper
        Inherits Form

        Public Sub New()
            Text = "Stepper Valve"
            ClientSize = New Size(360, 80)
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Text = "No stepper valve controller is connected to this system."})
        End Sub
    End Class

    ''' <summary>The flowmeter serial tool. No flowmeter is attached here.</summary>
    Public Class SerialTool
        Inherits Form

        Public Sub New()
            Text = "Flowmeter Tools"
            ClientSize = New Size(360, 80)
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Text = "No flowmeter is connected to this system."})
        End Sub
    End Class

End Namespace
