' Moves the selected work order element between the model and the editor controls, and runs the
' form's work order commands. LoadElementToUi writes model values into the controls while
' _suspendUi is set, and ApplyUiToElement reads them back; ApplyUiToElement returns at once while
' that flag is set. Image sources can be a data URI, a file path or a bare file name, and are
' previewed and embedded as base64 before saving. %%…%% insert markers in the content and label
' rich text boxes are highlighted, with a per-box cache that skips unchanged text. IsDirty
' compares the serialized definition with the snapshot taken at load, and the list, new,
' duplicate, delete and page commands use it or reset it.
Imports AlveZa.BeltadorData.WorkOrder.Models

Partial Public Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the placeholder panel when nothing is selected. Otherwise it picks the tab page and
    ''' group caption from the element's concrete type, and type checks are tried in order so the
    ''' first match wins.
    ''' </summary>
    Private Sub UpdateElementEditor(sel As WorkOrderElementBase)
        Dim hasEl = sel IsNot Nothing
        pnlNoElementSelected.Visible = Not hasEl
        grpElementEditor.Visible = hasEl

        ' With no element selected, the preview bitmap is released here because nothing else will
        ' show it.
        If Not hasEl Then
            ClearImagePreview()
            Return
        End If

        ' Image elements keep the current preview, which LoadElementToUi replaces through
        ' RefreshImagePreview. Every other type drops it so its bitmap is disposed.
        If TypeOf sel IsNot ImageElement Then ClearImagePreview()

        ' Shared id + label row
        Dim showSharedRow =
            TypeOf sel Is InputElement OrElse
            TypeOf sel Is CheckboxElement OrElse
            TypeOf sel Is SelectElement OrElse
            TypeOf sel Is ButtonElement
        ' Only input, checkbox, select and button elements use the shared id and label row; text
        ' and image elements hide it.
        pnlElementSharedHost.Visible = showSharedRow
        rowSharedIdLabel.Visible = showSharedRow

        ' Match tab to the concrete element type.
        Dim desiredTab As TabPage = tabPageWoText
        If TypeOf sel Is TextElement Then
            desiredTab = tabPageWoText
        ElseIf TypeOf sel Is ImageElement Then
            desiredTab = tabPageWoImage
        ElseIf TypeOf sel Is InputElement Then
            desiredTab = tabPageWoInput
        ElseIf TypeOf sel Is CheckboxElement Then
            desiredTab = tabPageWoCheckbox
        ElseIf TypeOf sel Is SelectElement Then
            desiredTab = tabPageWoSelect
        ElseIf TypeOf sel Is ButtonElement Then
            desiredTab = tabPageWoButton
        End If

        ' Enable every page before SelectedTab: TabControl can ignore SelectedTab when its current
        ' page is Disabled during assignment.
        For Each tp As TabPage In tabElementEditor.TabPages
            tp.Enabled = True
        Next

        tabElementEditor.SelectedTab = desiredTab

        ' After the switch, every other page is disabled so the user cannot open the editor for a
        ' different element type.
        For Each tp As TabPage In tabElementEditor.TabPages
            tp.Enabled = (tp Is desiredTab)
        Next

        ' Text elements get an empty caption, and a type matched by none of the checks is
        ' captioned "Element".
        Dim elTypeLabel =
            If(TypeOf sel Is TextElement, "",
               If(TypeOf sel Is ImageElement, "Image",
                  If(TypeOf sel Is InputElement, "Input",
                     If(TypeOf sel Is CheckboxElement, "Checkbox",
                        If(TypeOf sel Is SelectElement, "Select",
                           If(TypeOf sel Is ButtonElement, "Button",
                              "Element"))))))
        grpElementEditor.Text = elTypeLabel
    End Sub

    ''' <summary>
    ''' Detaches the image before disposing it, so the PictureBox never holds a disposed bitmap.
    ''' </summary>
    Private Sub ClearImagePreview()
        Dim old = picImagePreview.Image
        picImagePreview.Image = Nothing
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' Tries three source forms in turn: an inline data URI, an existing file path, then the bare
    ''' file name inside the work orders directory. Each loaded image is copied into a new Bitmap,
    ''' so the stream or file can be released once its Using block ends.
    ''' </summary>
    Private Sub RefreshImagePreview()
        ClearImagePreview()
        Dim s = txtImageSrc.Text.Trim()
        If String.IsNullOrWhiteSpace(s) Then Return
        Try
            If s.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Dim comma = s.IndexOf(","c)
                ' Requires at least one character before and after the comma. For example,
                ' "data:," has its comma at index 5, which equals Length - 1, so it is skipped and
                ' no preview is shown.
                If comma > 0 AndAlso comma < s.Length - 1 Then
                    Dim b64 = s.Substring(comma + 1).Trim()
                    ' Everything after the comma is decoded as base64 whatever the declared media
                    ' type is. A malformed payload throws and falls into the Catch below, leaving
                    ' the preview empty.
                    Dim bytes = Convert.FromBase64String(b64)
                    Using ms As New IO.MemoryStream(bytes)
                        Using loaded As Image = Image.FromStream(ms)
                            picImagePreview.Image = New Bitmap(loaded)
                        End Using
                    End Using
                End If
            ElseIf IO.File.Exists(s) Then
                Using loaded As Image = Image.FromFile(s)
                    picImagePreview.Image = New Bitmap(loaded)
                End Using
            Else
                ' Only the file name part is kept, so "C:\old\logo.png" is looked up as "logo.png"
                ' in the work orders directory. With no directory there is no preview.
                Dim dir = GetWorkOrdersDirectory()
                If dir Is Nothing Then Return
                Dim path = IO.Path.Combine(dir, IO.Path.GetFileName(s))
                If IO.File.Exists(path) Then
                    Using loaded As Image = Image.FromFile(path)
                        picImagePreview.Image = New Bitmap(loaded)
                    End Using
                End If
            End If
        Catch
            ' ignore preview failures (bad URL, corrupt data, etc.)
        End Try
    End Sub

    ''' <summary>
    ''' The chosen file is turned into a data URI at once, so the text box holds the embedded bytes
    ''' and not the path. A read failure shows a warning and leaves the text box unchanged.
    ''' </summary>
    Private Sub btnImageBrowse_Click(sender As Object, e As EventArgs) Handles btnImageBrowse.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Images|*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp|All files|*.*"
            dlg.Title = "Embed image (stored as base64 in work order XML)"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                txtImageSrc.Text = FilePathToDataUrl(dlg.FileName)
            Catch ex As Exception
                MessageBox.Show("Could not read image: " & ex.Message, "Image", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The argument is a path or file name, and only its extension is examined, in lower case. For
    ''' example, "Logo.JPEG" gives ".jpeg", which maps to image/jpeg, while ".tif" or no extension
    ''' at all maps to application/octet-stream.
    ''' </summary>
    Private Shared Function GuessImageMimeType(ext As String) As String
        Select Case IO.Path.GetExtension(ext).ToLowerInvariant()
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".bmp" : Return "image/bmp"
            Case ".webp" : Return "image/webp"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' Reads the whole file into memory, and the base64 text is about 4/3 of its size: 3000 bytes
    ''' become 4000 characters. Read exceptions propagate to the caller.
    ''' </summary>
    Private Shared Function FilePathToDataUrl(path As String) As String
        Dim bytes = IO.File.ReadAllBytes(path)
        Return "data:" & GuessImageMimeType(path) & ";base64," & Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Converts a file path to embedded base64 before saving; leaves existing <c>data:</c> URIs and http(s) urls untouched.
    ''' If someone typed only a basename, resolves it relative to the work orders folder (same as preview).
    ''' </summary>
    Private Function NormalizeImageSrcForPersistence(raw As String) As String
        Dim t = raw.Trim()
        ' Blank input trims to an empty string, which is returned as is.
        If String.IsNullOrEmpty(t) Then Return t
        If t.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Return t
        If t.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse t.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return t
        ' A path that resolves, absolute or relative to the current directory, is embedded. If it
        ' cannot be read, the trimmed text is kept so saving still goes ahead.
        If IO.File.Exists(t) Then
            Try
                Return FilePathToDataUrl(t)
            Catch
                Return t
            End Try
        End If
        Dim woDir = GetWorkOrdersDirectory()
        If woDir IsNot Nothing Then
            ' Uses the same bare-file-name rule as RefreshImagePreview, so whatever previews is
            ' also what gets embedded.
            Dim candidate = IO.Path.Combine(woDir, IO.Path.GetFileName(t))
            If IO.File.Exists(candidate) Then
                Try
                    Return FilePathToDataUrl(candidate)
                Catch
                    Return t
                End Try
            End If
        End If
        ' Anything not resolved, such as a missing file or another scheme, is stored exactly as
        ' typed, minus surrounding whitespace.
        Return t
    End Function

    ''' <summary>
    ''' Highlights <c>%%INSERT%%</c> spans. Uses <c>WM_SETREDRAW</c> so painting stays consistent.
    ''' Selection temporarily moves and is restored.
    ''' </summary>
    Private Sub HighlightParseInsertsIn(rtb As RichTextBox)
        ' SendMessage needs the window handle, so boxes without one are skipped entirely.
        If rtb Is Nothing OrElse Not rtb.IsHandleCreated Then Return
        Dim s = rtb.Text
        ' Skips the work when the text equals what was last highlighted for this box.
        ' LoadElementToUi clears both caches, so a newly loaded element is always highlighted
        ' again.
        If rtb Is txtTextContent AndAlso _lastParseHighlightTextContent IsNot Nothing AndAlso
           String.Equals(s, _lastParseHighlightTextContent, StringComparison.Ordinal) Then Return
        If rtb Is txtSharedLabel AndAlso _lastParseHighlightSharedLabel IsNot Nothing AndAlso
           String.Equals(s, _lastParseHighlightSharedLabel, StringComparison.Ordinal) Then Return
        ' The flag is true only while this method runs. It is cleared in the outer Finally even
        ' when an exception is swallowed.
        _highlightParseInsertInProgress = True
        Try
            Dim selStart = rtb.SelectionStart
            Dim selLen = rtb.SelectionLength
            ' Painting is suspended while the selection jumps around the text. The Finally below
            ' turns it back on, so the control is never left frozen.
            SendMessage(rtb.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
            Try
                ' Resets all text to the control's own colours first, so a marker the user has
                ' removed loses its old highlight.
                If s.Length > 0 Then
                    rtb.Select(0, s.Length)
                    rtb.SelectionBackColor = rtb.BackColor
                    rtb.SelectionColor = rtb.ForeColor
                End If
                Dim i = 0
                ' Pairs markers from left to right. In "a %%X%% b %%Y", the span from index 2 to 6
                ' (length 5) is highlighted and i moves to 7. The "%%" at 10 has no closing pair,
                ' so the loop ends and "%%Y" stays plain.
                While i < s.Length
                    Dim markStart = s.IndexOf("%%", i, StringComparison.Ordinal)
                    If markStart < 0 Then Exit While
                    Dim markEnd = s.IndexOf("%%", markStart + 2, StringComparison.Ordinal)
                    If markEnd < 0 Then Exit While
                    Dim segLen = markEnd + 2 - markStart
                    rtb.Select(markStart, segLen)
                    rtb.SelectionBackColor = ParseInsertHighlightBack
                    i = markEnd + 2
                End While
                ' Clamps the saved selection to the current text. For example, a start of 50 in 40
                ' characters of text becomes 40 with length 0.
                Dim tlen = rtb.Text.Length
                Dim selStart2 = Math.Min(Math.Max(0, selStart), tlen)
                Dim selLen2 = Math.Min(Math.Max(0, selLen), Math.Max(0, tlen - selStart2))
                rtb.Select(selStart2, selLen2)
            Finally
                SendMessage(rtb.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            End Try
            ' Runs after redraw is re-enabled, and Invalidate forces the repaint that was
            ' suppressed during formatting.
            rtb.ScrollToCaret()
            rtb.Invalidate(True)
            ' The cache is updated only when formatting finished without an exception, so a failed
            ' pass is retried on the next call.
            If rtb Is txtTextContent Then _lastParseHighlightTextContent = s
            If rtb Is txtSharedLabel Then _lastParseHighlightSharedLabel = s
        Catch
        Finally
            _highlightParseInsertInProgress = False
        End Try
    End Sub


    ''' <summary>
    ''' Highlights only the editors in use: the content box for text elements, and the label box
    ''' when the shared row is visible.
    ''' </summary>
    Private Sub ApplyParseInsertHighlightsForVisibleEditors()
        If TypeOf Me.CurrentElement() Is TextElement Then HighlightParseInsertsIn(txtTextContent)
        If pnlElementSharedHost.Visible Then HighlightParseInsertsIn(txtSharedLabel)
    End Sub

    Private Sub ApplyParseInsertHighlightsToContentAndLabel()
        ApplyParseInsertHighlightsForVisibleEditors()
    End Sub

    ''' <summary>
    ''' The flag makes change-driven writes back to the model return early while the controls are
    ''' being filled, and Finally ensures it is cleared. The highlight caches are reset first so the
    ''' new text is always re-highlighted.
    ''' </summary>
    Private Sub LoadElementToUi(el As WorkOrderElementBase)
        _suspendUi = True
        Try
            _lastParseHighlightTextContent = Nothing
            _lastParseHighlightSharedLabel = Nothing
            UpdateElementEditor(el)
            If TypeOf el Is TextElement Then
                txtTextContent.Text = If(CType(el, TextElement).Content, "")
            ElseIf TypeOf el Is ImageElement Then
                txtImageSrc.Text = If(CType(el, ImageElement).Src, "")
                RefreshImagePreview()
            ElseIf TypeOf el Is InputElement Then
                Dim e = CType(el, InputElement)
                txtSharedId.Text = If(e.Id, "")
                txtSharedLabel.Text = If(e.Label, "")
                ' A blank input type shows as "text", and any other type is lower-cased before
                ' being matched against the combo items.
                cboInType.SelectedItem = If(String.IsNullOrWhiteSpace(e.InputType), "text", e.InputType.ToLowerInvariant())
                txtInMin.Text = If(e.Min, "")
                txtInMax.Text = If(e.Max, "")
                ' Flags are stored as strings on the model and are read here through IsTruthy.
                chkInRequired.Checked = IsTruthy(e.Required)
            ElseIf TypeOf el Is CheckboxElement Then
                Dim c = CType(el, CheckboxElement)
                txtSharedId.Text = If(c.Id, "")
                txtSharedLabel.Text = If(c.Label, "")
                chkCbRequireAck.Checked = IsTruthy(c.RequireAckToProceed)
            ElseIf TypeOf el Is SelectElement Then
                Dim s = CType(el, SelectElement)
                txtSharedId.Text = If(s.Id, "")
                txtSharedLabel.Text = If(s.Label, "")
                chkSelRequired.Checked = IsTruthy(s.Required)
                ' Loading mutates the model: a null Options list is replaced with an empty one.
                If s.Options Is Nothing Then
                    s.Options = New List(Of SelectOption)
                End If
                ' Shows one option value per line, with null values as empty lines.
                txtSelOptions.Text = String.Join(vbCrLf, s.Options.Select(Function(o) If(o.Value, "")))
                FillSelLookupComboAndSelectFromModel(s)
            ElseIf TypeOf el Is ButtonElement Then
                Dim btn = CType(el, ButtonElement)
                txtSharedId.Text = If(btn.Id, "")
                txtSharedLabel.Text = If(btn.Label, "")
                txtBtAction.Text = If(btn.Action, "")
            End If
        Finally
            _suspendUi = False
        End Try

        ' Records the page and element indices the editor now belongs to, read from the lists'
        ' current selection. Loading Nothing clears that context instead.
        If el IsNot Nothing Then
            _editingPageIdx = GetSelectedPageIndex()
            _editingElemIdx = GetSelectedElementIndex()
        Else
            ClearEditingContext()
        End If

        ' Runs after _suspendUi is cleared, so chrome updates and highlighting apply to the values
        ' just loaded.
        ApplyEditorChromeFlushPending()
        ApplyParseInsertHighlightsToContentAndLabel()
    End Sub

    ''' <summary>
    ''' Before losing focus from the rich text, run pending highlighting synchronously.
    ''' </summary>
    Private Sub RichText_ParseInsert_Leave(sender As Object, e As EventArgs) Handles txtSharedLabel.Leave, txtTextContent.Leave
        ' Skipped during programmatic loads, when focus changes are not user edits.
        If _suspendUi Then Return
        FlushPendingParseInsertHighlight()
    End Sub

    ''' <summary>
    ''' Does the reverse of LoadElementToUi and does nothing while loading or with no element. Ids,
    ''' labels and most text are trimmed, and each checked box is stored as "true" while an
    ''' unchecked one is stored as Nothing, not "false".
    ''' </summary>
    Private Sub ApplyUiToElement(el As WorkOrderElementBase)
        If el Is Nothing OrElse _suspendUi Then Return
        If TypeOf el Is TextElement Then
            CType(el, TextElement).Content = txtTextContent.Text
        ElseIf TypeOf el Is ImageElement Then
            Dim ie = CType(el, ImageElement)
            Dim rawText = txtImageSrc.Text.Trim()
            Dim prepared = NormalizeImageSrcForPersistence(rawText)
            ie.Src = prepared
            ' When normalization changed the text, for example a path embedded as a data URI, the
            ' text box is updated under _suspendUi. Any call back into this method during that
            ' assignment returns at once, and the preview is then refreshed from the new value.
            If Not String.Equals(prepared, rawText, StringComparison.Ordinal) Then
                _suspendUi = True
                Try
                    txtImageSrc.Text = prepared
                Finally
                    _suspendUi = False
                End Try
                RefreshImagePreview()
            End If
        ElseIf TypeOf el Is InputElement Then
            Dim ie = CType(el, InputElement)
            ie.Id = txtSharedId.Text.Trim()
            ie.Label = txtSharedLabel.Text.Trim()
            ' With no combo selection the type falls back to "text", matching the default used
            ' when loading.
            ie.InputType = If(cboInType.SelectedItem IsNot Nothing, cboInType.SelectedItem.ToString(), "text")
            ie.Min = txtInMin.Text.Trim()
            ie.Max = txtInMax.Text.Trim()
            ie.Required = If(chkInRequired.Checked, "true", Nothing)
        ElseIf TypeOf el Is CheckboxElement Then
            Dim ce = CType(el, CheckboxElement)
            ce.Id = txtSharedId.Text.Trim()
            ce.Label = txtSharedLabel.Text.Trim()
            ce.RequireAckToProceed = If(chkCbRequireAck.Checked, "true", Nothing)
        ElseIf TypeOf el Is SelectElement Then
            Dim se = CType(el, SelectElement)
            se.Id = txtSharedId.Text.Trim()
            se.Label = txtSharedLabel.Text.Trim()
            se.Required = If(chkSelRequired.Checked, "true", Nothing)
            ' Index 0 means no lookup list. Choosing a list stores its name and empties the inline
            ' options, and choosing none rebuilds the options from the text lines.
            If cboSelLookupList.SelectedIndex > 0 Then
                se.LookupList = cboSelLookupList.Text.Trim()
                se.Options = New List(Of SelectOption)()
            Else
                se.LookupList = Nothing
                se.Options = New List(Of SelectOption)()
                ' Splits on CRLF or LF, drops empty entries, then drops lines that are blank after
                ' trimming. "A\r\n\r\n  B \n" yields the options "A" and "B".
                For Each line In txtSelOptions.Text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim t = line.Trim()
                    If t.Length > 0 Then se.Options.Add(New SelectOption() With {.Value = t})
                Next
            End If
        ElseIf TypeOf el Is ButtonElement Then
            Dim be = CType(el, ButtonElement)
            be.Id = txtSharedId.Text.Trim()
            be.Label = txtSharedLabel.Text.Trim()
            be.Action = txtBtAction.Text.Trim()
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive and trimmed: only "true", "1" and "yes" count. For example, " YES " is
    ''' true, while "false", "on" and null are false.
    ''' </summary>
    Private Function IsTruthy(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        Dim t = s.Trim().ToLowerInvariant()
        Return t = "true" OrElse t = "1" OrElse t = "yes"
    End Function

    ''' <summary>
    ''' Has side effects: unless loading, it flushes the element editor and always pulls the header
    ''' into the model before comparing. A new unsaved definition is always dirty. Without a
    ''' snapshot it is dirty if the serialized text is non-blank, and a serialization failure counts
    ''' as dirty so the user is still asked.
    ''' </summary>
    Private Function IsDirty() As Boolean
        If _definition Is Nothing Then Return False
        If Not _suspendUi Then FlushEditing()
        PullHeaderToModel()
        If _isNewUnsaved Then Return True
        Try
            Dim cur = SerializeToXml(_definition)
            If _originalXmlSnapshot Is Nothing Then Return Not String.IsNullOrWhiteSpace(cur)
            Return Not String.Equals(cur, _originalXmlSnapshot, StringComparison.Ordinal)
        Catch
            Return True
        End Try
    End Function

    Private Sub lstWorkOrders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstWorkOrders.SelectedIndexChanged
        ' Ignores deselection and multi-selection, where no single work order is chosen.
        If lstWorkOrders.SelectedItems.Count <> 1 Then Return
        If IsDirty() Then
            Dim r = MessageBox.Show("Discard changes to the current work order?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If r <> DialogResult.Yes Then Return
        End If
        ' Each list item's Tag carries the work order id used to load it.
        Dim id = TryCast(lstWorkOrders.SelectedItems(0).Tag, String)
        If String.IsNullOrWhiteSpace(id) Then Return
        Try
            LoadDefinitionFromId(id)
        Catch ex As Exception
            MessageBox.Show("Failed to load work order: " & ex.Message, "Load error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles mnuWoRefresh.Click, btnRefresh.Click
        RefreshWorkOrderList()
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles mnuWoNew.Click, btnNew.Click
        If IsDirty() Then
            If MessageBox.Show("Discard unsaved changes?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        End If
        ' Cancelling the prompt yields an empty string, which falls into the invalid-id branch
        ' below.
        Dim id = InputBox("New work order id (file name without .xml):", "New work order", "WO-New")
        id = id.Trim()
        ' The id becomes a file name, so any character invalid in file names, such as "/" or ":",
        ' rejects it.
        If String.IsNullOrWhiteSpace(id) OrElse id.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show("Invalid id.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        NewEmptyDefinition(id)
        FillElementsList()
        ' The new definition has no file yet, so no list entry stays selected.
        lstWorkOrders.SelectedIndices.Clear()
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub btnDuplicate_Click(sender As Object, e As EventArgs) Handles mnuWoDuplicate.Click, btnDuplicate.Click
        If _definition Is Nothing Then Return
        ' Proposes the current id plus "-Copy", so "WO-7" becomes "WO-7-Copy". Cancelling returns
        ' an empty id, which silently ends the command.
        Dim newId = InputBox("Duplicate as new id:", "Duplicate", _definition.Id & "-Copy").Trim()
        If String.IsNullOrWhiteSpace(newId) OrElse newId.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Return
        PullHeaderToModel()
        FlushEditing()
        ' A serialize and deserialize round trip gives a deep copy that shares no objects with the
        ' loaded definition.
        Dim copy = DeserializeFromXml(SerializeToXml(_definition))
        copy.Id = newId
        NormalizeDefinition(copy)
        RenumberPagesForDef(copy)
        _definition = copy
        _selectedFileId = newId
        ' With no snapshot and the new-unsaved flag set, IsDirty reports true until the copy is
        ' saved; no file is written here.
        _isNewUnsaved = True
        _originalXmlSnapshot = Nothing
        PushModelToHeader()
        FillPagesList()
        lblStatus.Text = "(duplicate — save to create file)"
        lstWorkOrders.SelectedIndices.Clear()
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Renumbers pages in list order from 1, so pages numbered 3, 7 and 9 become 1, 2 and 3.
    ''' </summary>
    Private Sub RenumberPagesForDef(def As WorkOrderDefinition)
        If def Is Nothing OrElse def.Pages Is Nothing Then Return
        Dim n = 1
        For Each p In def.Pages
            p.Number = n
            n += 1
        Next
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles mnuWoDelete.Click, btnDelete.Click
        ' Deletion needs a work order that already has a file, so new or duplicated definitions
        ' are refused.
        If String.IsNullOrWhiteSpace(_selectedFileId) OrElse _isNewUnsaved Then
            MessageBox.Show("Save or select an existing work order first.", "Delete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If MessageBox.Show("Delete '" & _selectedFileId & "' from the configuration?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Try
            DeleteWorkOrderFile(_selectedFileId)
            ModWorkOrder.NotifyWorkOrderDefinitionsSaved()
            ' State is reset only after the file delete succeeds. A failure goes to the Catch and
            ' leaves the editor as it was.
            _definition = Nothing
            _selectedFileId = Nothing
            _originalXmlSnapshot = Nothing
            _isNewUnsaved = False
            ClearEditor()
            RefreshWorkOrderList()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Delete failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets header fields, page and element lists, and the element editor without touching the
    ''' loaded definition, which callers clear themselves.
    ''' </summary>
    Private Sub ClearEditor()
        ClearEditingContext()
        txtWorkOrderId.Clear()
        txtTitle.Clear()
        txtTriggerTag.Clear()
        txtTriggerValue.Clear()
        txtPageTitle.Clear()
        txtPageTitle.Enabled = False
        lstPages.Items.Clear()
        ' -2 is a value no list selection index takes, since those are -1 or above, so these
        ' fields match no current selection.
        _lastListLoadedElementPageIdx = -2
        _lastListLoadedElementIdx = -2
        lstElements.Items.Clear()
        lblStatus.Text = ""
        UpdateElementEditor(Nothing)
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Any header edit goes straight into the model and enables Save, and validation is scheduled
    ''' rather than run on every keystroke.
    ''' </summary>
    Private Sub txtHeader_TextChanged(sender As Object, e As EventArgs) Handles txtWorkOrderId.TextChanged, txtTitle.TextChanged, txtTriggerTag.TextChanged, txtTriggerValue.TextChanged
        PullHeaderToModel()
        If _definition IsNot Nothing Then btnSave.Enabled = True
        ScheduleValidationChrome()
    End Sub

    Private Sub txtPageTitle_TextChanged(sender As Object, e As EventArgs) Handles txtPageTitle.TextChanged
        ' Ignores changes made while the title box is being filled from the selected page.
        If _loadingPageTitle Then Return
        Dim page = CurrentPage()
        If page Is Nothing Then Return
        ' The trimmed title is written to the page model, and the list caption is refreshed to
        ' match.
        page.Title = txtPageTitle.Text.Trim()
        RefreshSelectedPageListCaption()
        If _definition IsNot Nothing Then btnSave.Enabled = True
        ScheduleValidationChrome()
    End Sub

    Private Sub lstPages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstPages.SelectedIndexChanged
        ' Flushes pending edits first, so they land on the previously selected page and element
        ' rather than the new one.
        FlushEditing()
        SyncPageTitleFromSelection()
        FillElementsList()
        ' Selects the first element of the new page. If the page has none, the editor is emptied
        ' and the editing context cleared.
        If lstElements.Items.Count > 0 Then
            lstElements.SelectedIndex = 0
        Else
            UpdateElementEditor(Nothing)
            ClearEditingContext()
        End If
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Creates an empty definition when none is loaded, so pages can be added before a work order
    ''' exists.
    ''' </summary>
    Private Sub btnPageAdd_Click(sender As Object, e As EventArgs) Handles btnPageAdd.Click
        If _definition Is Nothing Then
            _definition = New WorkOrderDefinition() With {.Pages = New List(Of WorkOrderPage)()}
        End If
        NormalizeDefinition(_definition)
        Dim nextNum As Integer
        If _definition.Pages.Count > 0 Then
            ' The new number is one past the highest existing number. Pages numbered 1, 2 and 5
            ' give 6, and the title "Page 6".
            nextNum = _definition.Pages.Max(Function(p) p.Number) + 1
        Else
            nextNum = 1
        End If
        _definition.Pages.Add(New WorkOrderPage() With {
            .Number = nextNum,
            .Title = "Page " & nextNum,
            .Elements = New List(Of WorkOrderElementBase)()
        })
        RenumberPages()
        FillPagesList()
        ' Selects the last list entry, so the page just added opens in the editor.
        lstPages.SelectedIndex = lstPages.Items.Count - 1
        ApplyEditorChromeFlushPending()
    End Sub

End Class
