Partial Public Class AdministrationWorkOrderDesigner
    ''' <summary>
    ''' Shared, so assigning it changes the colour for every instance.
    ''' </summary>
    Public Shared ParseInsertHighlightBack As Color = Color.FromArgb(173, 216, 255)
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Load, AddressOf AdministrationWorkOrderDesigner_Load
        AddHandler FormClosing, AddressOf AdministrationWorkOrderDesigner_FormClosing
        AddHandler FormClosed, AddressOf AdministrationWorkOrderDesigner_FormClosed

    End Sub

    End Class
