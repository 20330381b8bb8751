' Event handlers for a work order designer form that edit an in-memory definition made of numbered
' pages, each holding a list of elements, then save it as XML, preview it in a browser and clean
' up on close. Most structural handlers first call FlushEditing so pending editor values reach the
' model before indices shift. They then change _definition, rebuild the list boxes with
' FillPagesList or FillElementsList, restore a selection and finish with
' ApplyEditorChromeFlushPending. Page order is carried by each page's Number, and RenumberPages
' runs after every add, remove or swap.
Imports AlveZa.BeltadorData.WorkOrder.Models

Partial Public Class AdministrationWorkOrderDesigner

#Region "Pages"

    ''' <summary>
    ''' Creates an empty definition if none is loaded, so the first click on a blank form still
    ''' produces a page.
    ''' </summary>
    Private Sub btnPageAdd_Click(sender As Object, e As EventArgs)
        If _definition Is Nothing Then
            _definition = New WorkOrderDefinition() With {
                .Pages = New List(Of WorkOrderPage)()
            }
        End If
        NormalizeDefinition(_definition)
        ' Enumerable.Max throws on an empty sequence, so an empty list starts at 1; otherwise
        ' pages numbered 1, 2 and 5 give newNum 6 and the title "Page 6".
        Dim newNum As Integer = If(_definition.Pages.Count = 0, 1, _definition.Pages.Max(Function(x) x.Number) + 1)
        _definition.Pages.Add(New WorkOrderPage() With {
            .Number = newNum,
            .Title = "Page " & newNum,
            .Elements = New List(Of WorkOrderElementBase)()
        })
        RenumberPages()
        FillPagesList()
        ' Selects the last list entry so the editor moves to an entry after the list is rebuilt.
        lstPages.SelectedIndex = lstPages.Items.Count - 1
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnPageRemove_Click(sender As Object, e As EventArgs)
        ' Flushes before removal so edits still sitting in the editor controls are written to the
        ' model while the current page and indices are still valid.
        FlushEditing()
        Dim p = CurrentPage()
        If p Is Nothing OrElse _definition?.Pages Is Nothing Then Return
        ' Refuses to remove the only remaining page, so a definition edited here keeps at least
        ' one page.
        If _definition.Pages.Count <= 1 Then
            MessageBox.Show("A work order must have at least one page.", "Pages", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _definition.Pages.Remove(p)
        RenumberPages()
        FillPagesList()
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnPageUp_Click(sender As Object, e As EventArgs)
        ' With no selection (-1) or the first page selected, j is out of range and SwapPages
        ' returns without changing anything.
        SwapPages(GetSelectedPageIndex(), GetSelectedPageIndex() - 1)
    End Sub

    Private Sub btnPageDown_Click(sender As Object, e As EventArgs)
        SwapPages(GetSelectedPageIndex(), GetSelectedPageIndex() + 1)
    End Sub

    Private Sub SwapPages(i As Integer, j As Integer)
        FlushEditing()
        If _definition?.Pages Is Nothing Then Return
        ' Works on a copy sorted by Number, so i and j count positions in number order. The sorted
        ' list then replaces Pages and RenumberPages reassigns the numbers; moving index 2 up
        ' swaps sorted positions 2 and 1.
        Dim list = _definition.Pages.OrderBy(Function(x) x.Number).ToList()
        If i < 0 OrElse j < 0 OrElse i >= list.Count OrElse j >= list.Count Then Return
        Dim tm = list(i)
        list(i) = list(j)
        list(j) = tm
        _definition.Pages = list
        RenumberPages()
        FillPagesList()
        ' The editing index is set before the list selection so the editing context follows the
        ' moved page to its new position.
        _editingPageIdx = j
        lstPages.SelectedIndex = j
        ApplyEditorChromeFlushPending()
    End Sub

#End Region

#Region "Elements"

    Private Sub lstElements_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim p = GetSelectedPageIndex()
        Dim e2 = lstElements.SelectedIndex
        ' Resets both markers to -2, which matches no real index and differs from the -1 of an
        ' empty selection, so the next real selection always reloads.
        If e2 < 0 OrElse p < 0 Then
            _lastListLoadedElementPageIdx = -2
            _lastListLoadedElementIdx = -2
            FlushEditing()
            LoadElementToUi(Nothing)
            Return
        End If
        ' Skips flushing and reloading when the page/element pair equals the one last loaded into
        ' the editor.
        If p = _lastListLoadedElementPageIdx AndAlso e2 = _lastListLoadedElementIdx Then
            Return
        End If
        _lastListLoadedElementPageIdx = p
        _lastListLoadedElementIdx = e2
        FlushEditing()
        LoadElementToUi(CurrentElement())
    End Sub

    Private Sub btnElemAdd_Click(sender As Object, e As EventArgs)
        Dim p = CurrentPage()
        If p Is Nothing Then Return
        If p.Elements Is Nothing Then p.Elements = New List(Of WorkOrderElementBase)()
        Dim el As WorkOrderElementBase = Nothing
        ' Falls back to "Text" when no element type is chosen in the combo box.
        Dim ek = If(cboAddElementType.SelectedItem?.ToString(), "Text")
        Select Case ek
            Case "Text"
                el = New TextElement() With {.Content = "New text"}
            Case "Image"
                el = New ImageElement() With {.Src = WorkOrderImagePlaceholderDataUrl}
            Case "Input"
                ' The Id suffix is the element count before the add, so a page with 3 elements
                ' gets "field3".
                el = New InputElement() With {.Id = "field" & p.Elements.Count, .Label = "Field", .InputType = "text"}
            Case "Checkbox"
                el = New CheckboxElement() With {.Id = "ack" & p.Elements.Count, .Label = "I acknowledge"}
            Case "Select"
                el = New SelectElement() With {
                    .Id = "sel" & p.Elements.Count,
                    .Label = "Choose",
                    .Options = New List(Of SelectOption)() From {
                        New SelectOption() With {.Value = "A"},
                        New SelectOption() With {.Value = "B"}
                    }
                }
            Case "Button"
                el = New ButtonElement() With {.Id = "btn" & p.Elements.Count, .Label = "Action", .Action = "none"}
        End Select
        p.Elements.Add(el)
        FillElementsList()
        lstElements.SelectedIndex = lstElements.Items.Count - 1
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnElemRemove_Click(sender As Object, e As EventArgs)
        FlushEditing()
        Dim p = CurrentPage()
        Dim ei = GetSelectedElementIndex()
        If p?.Elements Is Nothing OrElse ei < 0 OrElse ei >= p.Elements.Count Then Return
        p.Elements.RemoveAt(ei)
        FillElementsList()
        ' Keeps the selection at the removed position, or at the new last item when the last one
        ' was removed; removing index 4 of 5 selects index 3.
        If p.Elements.Count > 0 Then
            Dim newI = Math.Min(ei, p.Elements.Count - 1)
            lstElements.SelectedIndex = newI
        Else
            ' With no elements left, the editing context and the element editor are cleared
            ' instead of selecting.
            ClearEditingContext()
            UpdateElementEditor(Nothing)
        End If
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnElemUp_Click(sender As Object, e As EventArgs)
        SwapElements(GetSelectedElementIndex(), GetSelectedElementIndex() - 1)
    End Sub

    Private Sub btnElemDown_Click(sender As Object, e As EventArgs)
        SwapElements(GetSelectedElementIndex(), GetSelectedElementIndex() + 1)
    End Sub

    Private Sub SwapElements(i As Integer, j As Integer)
        FlushEditing()
        Dim p = CurrentPage()
        If p?.Elements Is Nothing Then Return
        ' Same bounds rule as SwapPages, so moving the first element up or the last one down does
        ' nothing.
        If i < 0 OrElse j < 0 OrElse i >= p.Elements.Count OrElse j >= p.Elements.Count Then Return
        Dim tm = p.Elements(i)
        p.Elements(i) = p.Elements(j)
        p.Elements(j) = tm
        FillElementsList()
        ' Records the page and the new element position before selecting, so the editor stays
        ' bound to the moved element.
        _editingPageIdx = GetSelectedPageIndex()
        _editingElemIdx = j
        lstElements.SelectedIndex = j
        ApplyEditorChromeFlushPending()
    End Sub

#End Region

    ''' <summary>
    ''' Shared change handler for the element editor fields. It returns without touching the model
    ''' while _suspendUi or a highlight insert is in progress.
    ''' </summary>
    Private Sub ElementFieldChanged(sender As Object, e As EventArgs)
        If _suspendUi OrElse _highlightParseInsertInProgress Then
            Return
        End If
        ApplyUiToElement(CurrentElement())
        If TypeOf CurrentElement() Is SelectElement Then
            UpdateSelectInlineOptionsUi()
        End If
        Dim ei = GetSelectedElementIndex()
        If ei >= 0 AndAlso ei < lstElements.Items.Count Then
            Dim el = CurrentElement()
            If el IsNot Nothing Then
                Dim nm = ElementDisplayName(el, ei)
                ' The list item is rewritten only when the ordinal text differs.
                If Not String.Equals(nm, lstElements.Items(ei).ToString(), StringComparison.Ordinal) Then
                    lstElements.Items(ei) = nm
                End If
            End If
        End If
        If TypeOf CurrentElement() Is ImageElement Then
            RefreshImagePreview()
        End If
        If _definition IsNot Nothing Then
            ' Any field edit on a loaded definition enables Save.
            btnSave.Enabled = True
        End If
        ScheduleValidationChrome()
        ' Only changes to the text content and shared label boxes schedule the parse/insert
        ' highlight refresh.
        If sender Is txtTextContent OrElse sender Is txtSharedLabel Then
            ScheduleParseInsertHighlightRefresh()
        End If
    End Sub

#Region "Save, preview, form lifecycle"

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        ' Header fields and editor values are pulled in first so the serialized XML reflects every
        ' pending edit.
        PullHeaderToModel()
        FlushEditing()
        If _definition Is Nothing OrElse String.IsNullOrWhiteSpace(_definition.Id) Then
            MessageBox.Show("Id is required.", "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim xml = SerializeToXml(_definition)
        Dim verr As String = Nothing
        ' XML that fails validation is never written; the validator's message is shown instead.
        If Not TryValidateXml(xml, verr) Then
            MessageBox.Show("Cannot save — invalid XML: " & verr, "Validation", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Try
            WriteRawXml(_definition.Id, xml)
            _selectedFileId = _definition.Id
            _isNewUnsaved = False
            ' Stores the XML just written as the new snapshot and clears the unsaved-new flag.
            _originalXmlSnapshot = xml
            lblStatus.Text = "Saved."
            RefreshWorkOrderList()
            ApplyEditorChromeFlushPending()
        Catch ex As Exception
            MessageBox.Show("Save failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnPreview_Click(sender As Object, e As EventArgs)
        PullHeaderToModel()
        ' Uses the definition's Id when set, otherwise the selected file's id, which also covers a
        ' null _definition.
        Dim woId = If(String.IsNullOrWhiteSpace(_definition?.Id), _selectedFileId, _definition.Id)
        If String.IsNullOrWhiteSpace(woId) Then
            MessageBox.Show("Select or define a work order id first.", "Preview", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim url As String
        ' Remote mode takes host and port from sDataPath; local mode targets the loopback address
        ' on the listen port. The id is escaped, so "A B" becomes "A%20B".
        If IsRemote Then
            Dim u = New Uri(sDataPath)
            Dim esc = Uri.EscapeDataString(woId)
            url = $"http://{u.Host}:{u.Port}/WorkOrder?Action=Page&WorkOrder={esc}"
        Else
            Dim port As Integer = iListenPort
            url = $"http://127.0.0.1:{port}/WorkOrder?Action=Page&WorkOrder={Uri.EscapeDataString(woId)}"
        End If
        Try
            ' UseShellExecute is required to hand a URL to the default browser rather than run it
            ' as a program.
            Process.Start(New ProcessStartInfo() With {
                .FileName = url,
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show("Could not open the URL in your browser: " & ex.Message, "Preview", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AdministrationWorkOrderDesigner_FormClosing(sender As Object, e As FormClosingEventArgs)
        FlushEditing()
        If Not IsDirty() Then Return
        ' Cancel keeps the form open, No closes it without saving, and Yes tries to save first.
        Dim r = MessageBox.Show("Save changes before closing?", "Save?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If r = DialogResult.Cancel Then e.Cancel = True
        If r = DialogResult.Yes Then
            btnSave_Click(Nothing, EventArgs.Empty)
            ' A save that did not complete keeps the form open.
            If IsDirty() Then e.Cancel = True
        End If
    End Sub

    Private Sub AdministrationWorkOrderDesigner_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Each timer is stopped, unhooked and disposed so no tick handler runs against the closed
        ' form.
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
