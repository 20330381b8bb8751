' Stand-in for the maker's DataservAnalytics library (not available): the analytics window, a plain modal window.
Namespace Global.DataservAnalytics

    Public Class AnalyticsPrompt
        Inherits Form

        Public Sub New()
            Text = "Analytics"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(360, 100)
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(273, 64), .Width = 75}
            Controls.Add(New Label With {.Location = New Point(12, 12), .Size = New Size(336, 40), .Text = "No analytics are collected on this system."})
            Controls.Add(ok)
            AcceptButton = ok
        End Sub
    End Class

End Namespace
