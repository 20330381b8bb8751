' Stand-in for the maker's DataservCustomizations library (not available): the AMS test window of the Drarivia customization. No AMS interface is reachable here.
Namespace Global.DataservCustomizations.Drarivia.Texas

    Public Class AmsTestForm
        Inherits Form

        Public Sub New()
            Text = "AMS - Test"
            ClientSize = New Size(360, 80)
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Text = "The AMS interface is not reachable from this system."})
        End Sub
    End Class

End Namespace
