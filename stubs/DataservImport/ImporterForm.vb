' Stand-in for the maker's DataservImport library (not available): the data importer window, a plain window.
Namespace Global.DataservImport

    Public Class ImporterForm
        Inherits Form

        Public Sub New()
            Text = "Data Importer"
            ClientSize = New Size(360, 80)
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Text = "The data importer is not available on this system."})
        End Sub
    End Class

End Namespace
