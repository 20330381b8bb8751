' Sets up the work order designer form on load and debounces two editor refreshes, validation
' chrome and parse-insert highlights, through one-shot timers. Schedule calls restart a timer so
' only the last request in a burst runs. Tick handlers stop their timer and skip work while the
' form is disposing or _suspendUi is set. Flush calls cancel a pending tick and refresh at once.
' Before Load creates the timers, scheduling refreshes directly.
Imports System.ComponentModel
Imports DataservLookup
Imports DataservNotification

Partial Public Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

    Private ReadOnly Property IsRemote As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(sDataPath) AndAlso
                   sDataPath.Trim().ToUpperInvariant().StartsWith("HTTP")
        End Get
    End Property

    Public Property DataPath As String
        Get
            Return sDataPath
        End Get
        Set(value As String)
            sDataPath = value
            ' Drops the cached lookup descriptions so none from the previous path outlive the
            ' change.
            _idLookupListDescriptions = Nothing
        End Set
    End Property

    Private Sub AdministrationWorkOrderDesigner_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboAddElementType.Items.AddRange(New Object() {"Text", "Image", "Input", "Checkbox", "Select", "Button"})
        cboAddElementType.SelectedIndex = 0
        cboInType.Items.AddRange(New Object() {"text", "number"})
        cboInType.SelectedIndex = 0
        RefreshWorkOrderList()
        UpdateElementEditor(Nothing)
        lblStatus.Text = ""
        lblValidation.Text = "—"
        lblValidation.ForeColor = Color.DimGray

        ' The timers are created only after the initial refresh calls, so any scheduling done
        ' during those calls runs immediately instead of being deferred.
        _validationChromeTimer = New Timer() With {.Interval = ValidationChromeDebounceMs}
        AddHandler _validationChromeTimer.Tick, AddressOf ValidationChromeTimer_Tick
        _parseInsertHighlightTimer = New Timer() With {.Interval = ParseInsertHighlightDebounceMs}
        AddHandler _parseInsertHighlightTimer.Tick, AddressOf ParseInsertHighlightTimer_Tick
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub ValidationChromeTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first turns the timer into a single delayed run instead of a repeating one.
        _validationChromeTimer.Stop()
        If IsDisposed OrElse Disposing Then Exit Sub
        If _suspendUi Then Exit Sub
        ApplyEditorChrome()
    End Sub

    Private Sub ScheduleValidationChrome()
        If _validationChromeTimer Is Nothing Then
            ApplyEditorChrome()
            Exit Sub
        End If
        ' Stop then Start resets the countdown, so five requests within one interval give a single
        ' refresh after the last.
        _validationChromeTimer.Stop()
        _validationChromeTimer.Start()
    End Sub

    Private Sub ApplyEditorChromeFlushPending()
        If _validationChromeTimer IsNot Nothing Then _validationChromeTimer.Stop()
        ApplyEditorChrome()
    End Sub

    Private Sub ScheduleParseInsertHighlightRefresh()
        If _parseInsertHighlightTimer Is Nothing Then
            ApplyParseInsertHighlightsForVisibleEditors()
            Exit Sub
        End If
        _parseInsertHighlightTimer.Stop()
        _parseInsertHighlightTimer.Start()
    End Sub

    Private Sub ParseInsertHighlightTimer_Tick(sender As Object, e As EventArgs)
        _parseInsertHighlightTimer.Stop()
        If IsDisposed OrElse Disposing Then Exit Sub
        If _suspendUi Then Exit Sub
        ApplyParseInsertHighlightsForVisibleEditors()
    End Sub

    Private Sub FlushPendingParseInsertHighlight()
        If _parseInsertHighlightTimer IsNot Nothing Then _parseInsertHighlightTimer.Stop()
        ' Unlike ApplyEditorChromeFlushPending, this flush honours _suspendUi, and a suspended
        ' flush simply discards the pending tick.
        If _suspendUi Then Exit Sub
        ApplyParseInsertHighlightsForVisibleEditors()
    End Sub

End Class
