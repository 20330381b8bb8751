' Holds the data-path setting plus the form's startup and debounce plumbing. Load fills the two
' combos, refreshes the work order list, clears the element editor, then creates two timers.
' Validation chrome and Insert highlighting are scheduled by restarting their timer, so a burst of
' calls runs the work once after the last call. Ticks stop their timer and skip work while
' disposing or when _suspendUi is set; flush methods cancel a pending tick and run at once.
Imports BeltadorCommunications
Imports BeltadorData
Imports BeltadorLookup
Imports Newtonsoft.Json

Partial Public Class AdministrationWorkOrderDesigner

#Region "State"


#End Region

#Region "Properties"

    Public Property DataPath As String
        Get
            Return sDataPath
        End Get
        Set(value As String)
            sDataPath = value
            ' Clearing the cached lookup descriptions ties them to the path they came from, so the
            ' next reader must rebuild them.
            _idLookupListDescriptions = Nothing
        End Set
    End Property

    ''' <summary>True when <see cref="DataPath"/> hints at a remote repository (URL).</summary>
    Private ReadOnly Property IsRemote As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(sDataPath) AndAlso sDataPath.Trim().ToUpperInvariant().StartsWith("HTTP")
        End Get
    End Property

#End Region

#Region "Helper Functions"

    ''' <summary>Populates combos, refreshes the work order list, and seeds an empty editor.</summary>
    Private Sub AdministrationWorkOrderDesigner_Load(sender As Object, e As EventArgs)
        cboAddElementType.Items.AddRange(New Object() {"Text", "Image", "Input", "Checkbox", "Select", "Button"})
        cboAddElementType.SelectedIndex = 0

        cboInType.Items.AddRange(New Object() {"text", "number"})
        cboInType.SelectedIndex = 0

        RefreshWorkOrderList()
        UpdateElementEditor(Nothing)

        lblStatus.Text = ""
        lblValidation.Text = "—"
        lblValidation.ForeColor = Color.DimGray

        ' The timers are created only after the refresh and editor reset above, so any scheduling
        ' during those calls takes the Nothing branch and runs immediately.
        _validationChromeTimer = New Timer() With {.Interval = ValidationChromeDebounceMs}
        AddHandler _validationChromeTimer.Tick, AddressOf ValidationChromeTimer_Tick

        _parseInsertHighlightTimer = New Timer() With {.Interval = ParseInsertHighlightDebounceMs}
        AddHandler _parseInsertHighlightTimer.Tick, AddressOf ParseInsertHighlightTimer_Tick

        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub ValidationChromeTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first makes each debounce fire once until the next schedule call restarts it.
        _validationChromeTimer.Stop()
        If IsDisposed OrElse Disposing Then Return
        If _suspendUi Then Return
        ApplyEditorChrome()
    End Sub

    Private Sub ScheduleValidationChrome()
        If _validationChromeTimer Is Nothing Then
            ApplyEditorChrome()
            Return
        End If
        ' Stop then Start resets the interval, so with rapid calls only the last one leads to a
        ' tick.
        _validationChromeTimer.Stop()
        _validationChromeTimer.Start()
    End Sub

    Private Sub ApplyEditorChromeFlushPending()
        ' Cancelling the queued tick keeps the chrome from being applied a second time afterwards.
        If _validationChromeTimer IsNot Nothing Then _validationChromeTimer.Stop()
        ApplyEditorChrome()
    End Sub

    ''' <summary>Debounce expensive <see cref="ApplyParseInsertHighlightsForVisibleEditors"/> while typing in <c>{{Insert}}</c> rich text boxes.</summary>
    Private Sub ScheduleParseInsertHighlightRefresh()
        If _parseInsertHighlightTimer Is Nothing Then
            ApplyParseInsertHighlightsForVisibleEditors()
            Return
        End If
        _parseInsertHighlightTimer.Stop()
        _parseInsertHighlightTimer.Start()
    End Sub

    Private Sub ParseInsertHighlightTimer_Tick(sender As Object, e As EventArgs)
        _parseInsertHighlightTimer.Stop()
        If IsDisposed OrElse Disposing Then Return
        If _suspendUi Then Return
        ApplyParseInsertHighlightsForVisibleEditors()
    End Sub

    Private Sub FlushPendingParseInsertHighlight()
        If _parseInsertHighlightTimer IsNot Nothing Then _parseInsertHighlightTimer.Stop()
        If _suspendUi Then Return
        ApplyParseInsertHighlightsForVisibleEditors()
    End Sub

#End Region

End Class
