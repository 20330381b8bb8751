' Handles the designer form's page and element list commands, the shared field-change handler,
' saving, preview and closing. Commands that move or remove pages or elements first call
' FlushEditing so pending editor values reach the model. They then change the definition's lists
' and call ClearEditingContext, so the editor's stale element is never flushed into whatever took
' its place. After that they refill the lists and call ApplyEditorChromeFlushPending. Field edits
' go through ElementFieldChanged, which starts the validation and highlight timers that are torn
' down when the form closes. Save writes validated XML and keeps it as _originalXmlSnapshot.
Imports AlveZa.BeltadorData.WorkOrder.Models
Imports System.Xml

Partial Public Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

    ' WorkOrderImagePlaceholderDataUrl, the 1×1 PNG a new image element starts with, is declared
    ' once, in AdministrationWorkOrderDesigner.6.vb.

#Region " Pages tab "

    ''' <summary>
    ''' When only one page is left, a message is shown and the model is left untouched; the flush
    ''' still runs first, so edits in the editor are kept.
    ''' </summary>
    Private Sub btnPageRemove_Click(sender As Object, e As EventArgs) Handles btnPageRemove.Click
        FlushEditing()
        Dim pg = CurrentPage()
        If pg Is Nothing OrElse _definition?.Pages Is Nothing Then Return
        If _definition.Pages.Count <= 1 Then
            MessageBox.Show("A work order must have at least one page.", "Pages", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _definition.Pages.Remove(pg)
        ' The editor still shows an element of the removed page: no flush may write it into the
        ' page that takes its place.
        ClearEditingContext()
        ' SwapPages orders pages by Number, so the remaining pages are renumbered before the list
        ' is refilled.
        RenumberPages()
        FillPagesList()
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnPageUp_Click(sender As Object, e As EventArgs) Handles btnPageUp.Click
        SwapPages(GetSelectedPageIndex(), GetSelectedPageIndex() - 1)
    End Sub

    Private Sub btnPageDown_Click(sender As Object, e As EventArgs) Handles btnPageDown.Click
        SwapPages(GetSelectedPageIndex(), GetSelectedPageIndex() + 1)
    End Sub

    ''' <summary>
    ''' Positions are taken in Number order: the pages are sorted into a new list, swapped, assigned
    ''' back and renumbered so Number follows the new order. For example, with pages 1, 2, 3 and the
    ''' second one selected, Up passes i=1, j=0 and the first two trade places. Up on the first page
    ''' (j=-1), Down on the last (j=Count) or no selection (i=-1) returns with nothing changed.
    ''' </summary>
    Private Sub SwapPages(ByVal i As Integer, ByVal j As Integer)
        FlushEditing()
        If _definition Is Nothing OrElse _definition.Pages Is Nothing Then Return
        Dim pages = _definition.Pages.OrderBy(Function(x) x.Number).ToList()
        If i < 0 OrElse j < 0 OrElse i >= pages.Count OrElse j >= pages.Count Then Return
        Dim t = pages(i)
        pages(i) = pages(j)
        pages(j) = t
        _definition.Pages = pages
        RenumberPages()
        ' The editor was flushed above and its page moved: the list refill below loads the first
        ' page, whose element the editor then shows, before position j is selected.
        ClearEditingContext()
        FillPagesList()
        ' Reselects the moved page at its new position.
        lstPages.SelectedIndex = j
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub lstElements_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstElements.SelectedIndexChanged
        Dim pi As Integer = GetSelectedPageIndex()
        Dim ei As Integer = lstElements.SelectedIndex

        If ei < 0 OrElse pi < 0 Then
            ' -2 matches no real index, including the -1 of an empty selection, so the next real
            ' selection always loads.
            _lastListLoadedElementPageIdx = -2
            _lastListLoadedElementIdx = -2
            FlushEditing()
            LoadElementToUi(Nothing)
            Return
        End If

        ' The same page and element are already in the editor, so the flush and reload are
        ' skipped.
        If pi = _lastListLoadedElementPageIdx AndAlso ei = _lastListLoadedElementIdx Then
            Return
        End If

        _lastListLoadedElementPageIdx = pi
        _lastListLoadedElementIdx = ei
        FlushEditing()
        LoadElementToUi(CurrentElement())
    End Sub

    Private Sub btnElemAdd_Click(sender As Object, e As EventArgs) Handles btnElemAdd.Click
        Dim pg = CurrentPage()
        If pg Is Nothing Then Return
        If pg.Elements Is Nothing Then pg.Elements = New List(Of WorkOrderElementBase)()
        ' With nothing chosen in the combo, a Text element is added.
        Dim type As String = If(cboAddElementType.SelectedItem?.ToString(), "Text")
        Dim el As WorkOrderElementBase = Nothing
        Select Case type
            Case "Text"
                el = New TextElement() With {.Content = "New text"}
            Case "Image"
                el = New ImageElement() With {.Src = WorkOrderImagePlaceholderDataUrl}
            Case "Input"
                ' Ids are a type prefix plus the element count before the add: on a page holding 3
                ' elements, a new Input gets "field3".
                el = New InputElement() With {.Id = "field" & pg.Elements.Count, .Label = "Field", .InputType = "text"}
            Case "Checkbox"
                el = New CheckboxElement() With {.Id = "ack" & pg.Elements.Count, .Label = "I acknowledge"}
            Case "Select"
                el = New SelectElement() With {.Id = "sel" & pg.Elements.Count, .Label = "Choose",
                                               .Options = New List(Of SelectOption) From {
                                                   New SelectOption() With {.Value = "A"},
                                                   New SelectOption() With {.Value = "B"}}}
            Case "Button"
                el = New ButtonElement() With {.Id = "btn" & pg.Elements.Count, .Label = "Action", .Action = "none"}
        End Select
        pg.Elements.Add(el)
        FillElementsList()
        ' Selecting the last entry, where the new element sits, loads it into the editor through
        ' lstElements_SelectedIndexChanged.
        lstElements.SelectedIndex = lstElements.Items.Count - 1
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnElemRemove_Click(sender As Object, e As EventArgs) Handles btnElemRemove.Click
        FlushEditing()
        Dim pg = CurrentPage()
        Dim idx As Integer = GetSelectedElementIndex()
        ' No page, no element list or a selection out of range leaves the page unchanged.
        If pg?.Elements Is Nothing OrElse idx < 0 OrElse idx >= pg.Elements.Count Then Return
        pg.Elements.RemoveAt(idx)
        ' The editor still shows the removed element: no later flush may write it into the element
        ' that moved into its place.
        ClearEditingContext()
        FillElementsList()
        If pg.Elements.Count > 0 Then
            ' Selects the element that moved into the freed position, or the new last one.
            ' Removing index 1 of 5 selects 1; removing index 4 of 5 selects 3.
            Dim s As Integer = Math.Min(idx, pg.Elements.Count - 1)
            lstElements.SelectedIndex = s
        Else
            ' The page is now empty, so there is nothing to select and the editor is blanked.
            ClearEditingContext()
            UpdateElementEditor(Nothing)
        End If
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnElemUp_Click(sender As Object, e As EventArgs) Handles btnElemUp.Click
        SwapElements(GetSelectedElementIndex(), GetSelectedElementIndex() - 1)
    End Sub

    Private Sub btnElemDown_Click(sender As Object, e As EventArgs) Handles btnElemDown.Click
        SwapElements(GetSelectedElementIndex(), GetSelectedElementIndex() + 1)
    End Sub

    Private Sub SwapElements(ByVal i As Integer, ByVal j As Integer)
        FlushEditing()
        Dim pg = CurrentPage()
        ' Same bounds rule as SwapPages, but positions follow Elements list order directly.
        If pg?.Elements Is Nothing OrElse i < 0 OrElse j < 0 OrElse i >= pg.Elements.Count OrElse j >= pg.Elements.Count Then Return
        Dim t = pg.Elements(i)
        pg.Elements(i) = pg.Elements(j)
        pg.Elements(j) = t
        FillElementsList()
        ' The edited element now sits at j, so the editing context is pointed there before the
        ' selection change. A flush raised by that change then writes to the moved element, not to
        ' the one swapped into i.
        _editingPageIdx = GetSelectedPageIndex()
        _editingElemIdx = j
        lstElements.SelectedIndex = j
        ApplyEditorChromeFlushPending()
    End Sub

#End Region

    ''' <summary>
    ''' One handler serves every editor field, so it works on whatever CurrentElement returns rather
    ''' than on the sender.
    ''' </summary>
    Private Sub ElementFieldChanged(sender As Object, e As EventArgs) Handles _
        txtSharedId.TextChanged, txtSharedLabel.TextChanged, txtTextContent.TextChanged, txtImageSrc.TextChanged,
        cboInType.SelectedIndexChanged, txtInMin.TextChanged, txtInMax.TextChanged, chkInRequired.CheckedChanged,
        chkCbRequireAck.CheckedChanged,
        chkSelRequired.CheckedChanged, cboSelLookupList.SelectedIndexChanged, txtSelOptions.TextChanged,
        txtBtAction.TextChanged
        ' While either flag is set, field changes are neither written to the element nor mark the
        ' work order as changed.
        If _suspendUi OrElse _highlightParseInsertInProgress Then Return

        ApplyUiToElement(CurrentElement())
        If TypeOf CurrentElement() Is SelectElement Then
            UpdateSelectInlineOptionsUi()
        End If

        Dim ei As Integer = GetSelectedElementIndex()
        If ei >= 0 AndAlso ei < lstElements.Items.Count Then
            Dim el = CurrentElement()
            If el IsNot Nothing Then
                Dim display = ElementDisplayName(el, ei)
                ' The list caption is replaced only when the display text differs by ordinal
                ' comparison.
                If Not String.Equals(display, lstElements.Items(ei).ToString(), StringComparison.Ordinal) Then
                    lstElements.Items(ei) = display
                End If
            End If
        End If

        If TypeOf CurrentElement() Is ImageElement Then
            RefreshImagePreview()
        End If
        ' Any accepted field change enables Save.
        If _definition IsNot Nothing Then btnSave.Enabled = True
        ScheduleValidationChrome()
        ' Only content and label edits schedule a parse-insert highlight refresh.
        If sender Is txtTextContent OrElse sender Is txtSharedLabel Then
            ScheduleParseInsertHighlightRefresh()
        End If
    End Sub

#Region " Save / Preview "

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Header and editor values are pulled into the model before the Id check, so the XML built
        ' below holds the latest edits.
        PullHeaderToModel()
        FlushEditing()
        If _definition Is Nothing OrElse String.IsNullOrWhiteSpace(_definition.Id) Then
            MessageBox.Show("Id is required.", "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim xml = SerializeToXml(_definition)
        Dim err As String = Nothing
        ' Invalid XML returns before anything is written, leaving the snapshot unchanged.
        If Not TryValidateXml(xml, err) Then
            MessageBox.Show("Cannot save — invalid XML: " & err, "Validation", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Try
            WriteRawXml(_definition.Id, xml)
            ' These are updated only after the write succeeds. A thrown write leaves them
            ' unchanged, so the work order still counts as unsaved.
            _selectedFileId = _definition.Id
            _isNewUnsaved = False
            _originalXmlSnapshot = xml
            lblStatus.Text = "Saved."
            RefreshWorkOrderList()
            ApplyEditorChromeFlushPending()
        Catch ex As Exception
            MessageBox.Show("Save failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        PullHeaderToModel()
        ' Prefers the definition's Id and falls back to the selected file's id.
        Dim fileId As String = If(Not String.IsNullOrWhiteSpace(_definition?.Id), _definition.Id, _selectedFileId)
        If String.IsNullOrWhiteSpace(fileId) Then
            MessageBox.Show("Select or define a work order id first.", "Preview", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim url As String
        If IsRemote Then
            ' In remote mode, the host and port come from sDataPath parsed as a URI. Otherwise the
            ' loopback address is used with the local listen port.
            Dim u = New Uri(sDataPath)
            ' The id is escaped for the query string, so "A B" is sent as "A%20B".
            url = $"http://{u.Host}:{u.Port}/WorkOrder?Action=Page&WorkOrder={Uri.EscapeDataString(fileId)}"
        Else
            Dim port = modMainProgram.iListenPort
            url = $"http://127.0.0.1:{port}/WorkOrder?Action=Page&WorkOrder={Uri.EscapeDataString(fileId)}"
        End If
        Try
            ' UseShellExecute lets the shell open the URL in the default browser; without it,
            ' Process.Start would try to run the URL as a program.
            Process.Start(New ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("Could not open the URL in your browser: " & ex.Message, "Preview", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region " Close "

    Private Sub AdministrationWorkOrderDesigner_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Flushed first, so the dirty check sees edits still held in the editor.
        FlushEditing()
        If Not IsDirty() Then Return
        Const sMsg As String = "Save changes before closing?"
        Dim dlg = MessageBox.Show(sMsg, "Save?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If dlg = System.Windows.Forms.DialogResult.Cancel Then e.Cancel = True : Return
        If dlg = System.Windows.Forms.DialogResult.Yes Then
            btnSave_Click(Nothing, EventArgs.Empty)
            ' A save that was refused or failed leaves the form dirty, and closing is cancelled so
            ' those changes are not lost. Answering No closes without saving.
            If IsDirty() Then e.Cancel = True
        End If
    End Sub

    Private Sub AdministrationWorkOrderDesigner_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Each timer is stopped, its Tick handler detached and the timer disposed, so no tick runs
        ' against the closed form.
        If _validationChromeTimer IsNot Nothing Then
            _validationChromeTimer.Stop()
            RemoveHandler _validationChromeTimer.Tick, AddressOf ValidationChromeTimer_Tick
            _validationChromeTimer.Dispose()
            _validationChromeTimer = Nothing
        End If
        If _parseInsertHighlightTimer IsNot Nothing Then
            _parseInsertHighlightTimer.Stop()
            RemoveHandler _parseInsertHighlightTimer.Tick, AddressOf ParseInsertHighlightTimer_Tick
            _parseInsertHighlightTimer.Dispose()
            _parseInsertHighlightTimer = Nothing
        End If
    End Sub

#End Region

End Class
