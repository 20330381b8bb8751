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

    Private _editingPageIdx As Integer = -1
    Private _editingElemIdx As Integer = -1

    ''' <summary>
    ''' Starts at -2, which neither a valid index nor the -1 editing default can equal.
    ''' </summary>
    Private _lastListLoadedElementPageIdx As Integer = -2
    Private _lastListLoadedElementIdx As Integer = -2

    End Class
