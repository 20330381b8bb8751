Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run first so the menus and other controls exist before anything
    ''' else touches them.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
