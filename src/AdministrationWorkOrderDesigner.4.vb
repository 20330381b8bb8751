' Drives the element-editing side of the work order designer and the list and button actions
' around it. Selecting an element shows one editor tab for its kind, and LoadElementToUi fills the
' controls while _suspendUi is raised, so ApplyUiToElement and the leave handler ignore those
' programmatic changes. ApplyUiToElement later writes the controls back into the model and embeds
' local image files as base64 data URLs. Rich text boxes get their %%…%% spans shaded, with the
' last highlighted text cached per box to skip repeat work. Dirty state compares freshly
' serialized XML against a stored snapshot, and the new, select and delete actions consult it or
' reset it.
Imports System.IO
Imports AlveZa.BeltadorData.WorkOrder.Models

Partial Class AdministrationWorkOrderDesigner

    ''' <summary>
    ''' Shows the placeholder panel when nothing is selected and the editor group otherwise. The
    ''' shared id/label host is shown only for input, checkbox, select and button elements.
    ''' </summary>
    Private Sub UpdateElementEditor(sel As WorkOrderElementBase)
        Dim has As Boolean = (sel IsNot Nothing)
        pnlNoElementSelected.Visible = Not has
        grpElementEditor.Visible = has
        If Not has Then
            ClearImagePreview()
            Return
        End If
        ' Any non-image selection drops the preview, so a stale bitmap is neither shown nor kept
        ' alive.
        If Not TypeOf sel Is ImageElement Then ClearImagePreview()
        Dim hasShared As Boolean = TypeOf sel Is InputElement OrElse TypeOf sel Is CheckboxElement OrElse TypeOf sel Is SelectElement OrElse TypeOf sel Is ButtonElement
        pnlElementSharedHost.Visible = hasShared
        rowSharedIdLabel.Visible = hasShared

        ' The text tab is the default, so an element of a type not listed below opens on the text
        ' tab.
        Dim targetPage As TabPage = tabPageWoText
        If TypeOf sel Is TextElement Then
            targetPage = tabPageWoText
        ElseIf TypeOf sel Is ImageElement Then
            targetPage = tabPageWoImage
        ElseIf TypeOf sel Is InputElement Then
            targetPage = tabPageWoInput
        ElseIf TypeOf sel Is CheckboxElement Then
            targetPage = tabPageWoCheckbox
        ElseIf TypeOf sel Is SelectElement Then
            targetPage = tabPageWoSelect
        ElseIf TypeOf sel Is ButtonElement Then
            targetPage = tabPageWoButton
        End If

        ' Every page is enabled before the switch so the target page is selected while enabled,
        ' whatever the previous selection disabled. All other pages are then disabled, which keeps
        ' the user on the one editor that matches the element.
        For Each tp As TabPage In tabElementEditor.TabPages
            tp.Enabled = True
        Next
        tabElementEditor.SelectedTab = targetPage
        For Each tp As TabPage In tabElementEditor.TabPages
            tp.Enabled = (tp Is targetPage)
        Next
        ' Text elements get an empty group caption, and unrecognised types fall back to "Element".
        Dim heading As String
        If TypeOf sel Is TextElement Then
            heading = ""
        ElseIf TypeOf sel Is ImageElement Then
            heading = "Image"
        ElseIf TypeOf sel Is InputElement Then
            heading = "Input"
        ElseIf TypeOf sel Is CheckboxElement Then
            heading = "Checkbox"
        ElseIf TypeOf sel Is SelectElement Then
            heading = "Select"
        ElseIf TypeOf sel Is ButtonElement Then
            heading = "Button"
        Else
            heading = "Element"
        End If
        grpElementEditor.Text = heading
    End Sub

    ''' <summary>
    ''' The image is detached before it is disposed so the PictureBox never holds a disposed image;
    ''' the null-conditional call covers the case of no previous image.
    ''' </summary>
    Private Sub ClearImagePreview()
        Dim old As Image = picImagePreview.Image
        picImagePreview.Image = Nothing
        old?.Dispose()
    End Sub

    ''' <summary>
    ''' Sources are resolved in order: a data URL, then an existing path, then the bare file name
    ''' under the work orders directory. Any failure, such as bad base64 or an unreadable image, is
    ''' swallowed and leaves the preview empty.
    ''' </summary>
    Private Sub RefreshImagePreview()
        ClearImagePreview()
        Dim raw As String = txtImageSrc.Text.Trim()
        If String.IsNullOrWhiteSpace(raw) Then Return
        Try
            If raw.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Dim comma As Integer = raw.IndexOf(","c)
                ' The comma must exist and must not be the last character, so
                ' "data:image/png;base64," or a data URL with no comma shows nothing. It still
                ' returns, skipping the file lookups.
                If comma > 0 AndAlso comma < raw.Length - 1 Then
                    Dim b64 As String = raw.Substring(comma + 1).Trim()
                    Dim bytes As Byte() = Convert.FromBase64String(b64)
                    Using ms As New MemoryStream(bytes)
                        Using img As Image = Image.FromStream(ms)
                            ' Image.FromStream needs its stream for the image's lifetime, so the
                            ' image is copied into a new Bitmap before the stream is disposed.
                            ' Likewise, copying from Image.FromFile releases the file lock.
                            picImagePreview.Image = New Bitmap(img)
                        End Using
                    End Using
                End If
                Return
            End If
            If File.Exists(raw) Then
                Using img As Image = Image.FromFile(raw)
                    picImagePreview.Image = New Bitmap(img)
                End Using
                Return
            End If
            Dim root As String = GetWorkOrdersDirectory()
            If root Is Nothing Then Return
            ' Only the file name is kept, so "C:\old\pics\logo.png" is looked up as root\logo.png.
            Dim alt As String = Path.Combine(root, Path.GetFileName(raw))
            If File.Exists(alt) Then
                Using img As Image = Image.FromFile(alt)
                    picImagePreview.Image = New Bitmap(img)
                End Using
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A browsed file is embedded at once as a data URL, so the stored source no longer depends on
    ''' the file staying where it is.
    ''' </summary>
    Private Sub btnImageBrowse_Click(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Images|*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp|All files|*.*"
            ofd.Title = "Embed image (stored as base64 in work order XML)"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                txtImageSrc.Text = FilePathToDataUrl(ofd.FileName)
            Catch ex As Exception
                MessageBox.Show("Could not read image: " & ex.Message, "Image", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Takes a full path despite the parameter name and matches its extension case-insensitively.
    ''' For example, "a.WEBP" gives image/webp and "a.tiff" gives application/octet-stream.
    ''' </summary>
    Private Shared Function GuessImageMimeType(ext As String) As String
        Dim e As String = Path.GetExtension(ext).ToLowerInvariant()
        Select Case e
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".bmp" : Return "image/bmp"
            Case ".webp" : Return "image/webp"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and builds "data:&lt;mime&gt;;base64,&lt;payload&gt;". Read
    ''' errors propagate, and every caller here catches them.
    ''' </summary>
    Private Shared Function FilePathToDataUrl(path As String) As String
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Return "data:" & GuessImageMimeType(path) & ";base64," & Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Empty text, data URLs and http/https URLs are returned unchanged. A local file, found
    ''' directly or by name in the work orders directory, is embedded. An unreadable or unresolvable
    ''' source returns the trimmed input, so the user's text is never lost.
    ''' </summary>
    Private Function NormalizeImageSrcForPersistence(raw As String) As String
        Dim s As String = raw.Trim()
        If String.IsNullOrEmpty(s) Then Return s
        If s.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Return s
        If s.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return s
        If File.Exists(s) Then
            Try
                Return FilePathToDataUrl(s)
            Catch
                Return s
            End Try
        End If
        Dim root As String = GetWorkOrdersDirectory()
        If root IsNot Nothing Then
            Dim alt As String = Path.Combine(root, Path.GetFileName(s))
            If File.Exists(alt) Then
                Try
                    Return FilePathToDataUrl(alt)
                Catch
                    Return s
                End Try
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Resets all formatting, then shades each %%…%% pair. txtTextContent and txtSharedLabel skip
    ''' the work when their text equals the last text highlighted for that box. The in-progress flag
    ''' is lowered in Finally even if an exception is swallowed.
    ''' </summary>
    Private Sub HighlightParseInsertsIn(rtb As RichTextBox)
        ' A window handle is needed for SendMessage, so boxes without one are left alone.
        If rtb Is Nothing OrElse Not rtb.IsHandleCreated Then Return
        Dim t As String = rtb.Text
        If rtb Is txtTextContent AndAlso _lastParseHighlightTextContent IsNot Nothing AndAlso
           String.Equals(t, _lastParseHighlightTextContent, StringComparison.Ordinal) Then
            Return
        End If
        If rtb Is txtSharedLabel AndAlso _lastParseHighlightSharedLabel IsNot Nothing AndAlso
           String.Equals(t, _lastParseHighlightSharedLabel, StringComparison.Ordinal) Then
            Return
        End If
        _highlightParseInsertInProgress = True
        Try
            Dim selStart As Integer = rtb.SelectionStart
            Dim selLen As Integer = rtb.SelectionLength
            ' WM_SETREDRAW with zero suspends painting during the many Select calls. The Finally
            ' re-enables painting so the box never stays frozen.
            SendMessage(rtb.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
            Try
                If t.Length > 0 Then
                    rtb.Select(0, t.Length)
                    rtb.SelectionBackColor = rtb.BackColor
                    rtb.SelectionColor = rtb.ForeColor
                End If
                ' Trace of "A %%x%% b %%y": the first start is 2 and finish is 5, so a span of 5
                ' covers "%%x%%" and the search resumes at 7. The next "%%" at 10 has no closing
                ' pair, so the loop exits and that marker stays unshaded.
                Dim i As Integer = 0
                While i < t.Length
                    Dim start As Integer = t.IndexOf("%%", i, StringComparison.Ordinal)
                    If start < 0 Then Exit While
                    Dim finish As Integer = t.IndexOf("%%", start + 2, StringComparison.Ordinal)
                    If finish < 0 Then Exit While
                    Dim spanLen As Integer = finish + 2 - start
                    rtb.Select(start, spanLen)
                    rtb.SelectionBackColor = ParseInsertHighlightBack
                    i = finish + 2
                End While
                ' The user's selection is restored, clamped to the text. For example, a start of
                ' 50 in a 40-character text becomes 40 with length 0.
                Dim nl As Integer = rtb.Text.Length
                Dim ss As Integer = Math.Min(Math.Max(0, selStart), nl)
                Dim sl As Integer = Math.Min(Math.Max(0, selLen), Math.Max(0, nl - ss))
                rtb.Select(ss, sl)
            Finally
                SendMessage(rtb.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            End Try
            rtb.ScrollToCaret()
            rtb.Invalidate(True)
            ' The caches are updated only after success, so a failed pass is retried on the next
            ' call even if the text is unchanged.
            If rtb Is txtTextContent Then _lastParseHighlightTextContent = t
            If rtb Is txtSharedLabel Then _lastParseHighlightSharedLabel = t
        Catch
        Finally
            _highlightParseInsertInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Content is highlighted only for text elements, and the label only when the shared host panel
    ''' is visible.
    ''' </summary>
    Private Sub ApplyParseInsertHighlightsForVisibleEditors()
        If TypeOf CurrentElement() Is TextElement Then HighlightParseInsertsIn(txtTextContent)
        If pnlElementSharedHost.Visible Then HighlightParseInsertsIn(txtSharedLabel)
    End Sub

    Private Sub ApplyParseInsertHighlightsToContentAndLabel()
        ApplyParseInsertHighlightsForVisibleEditors()
    End Sub

    ''' <summary>
    ''' Fills the controls for one element with _suspendUi raised, so the change and leave handlers
    ''' do not write partial values back. Both highlight caches are cleared, so the new element is
    ''' re-highlighted even if its text matches the previous one.
    ''' </summary>
    Private Sub LoadElementToUi(el As WorkOrderElementBase)
        _suspendUi = True
        Try
            _lastParseHighlightTextContent = Nothing
            _lastParseHighlightSharedLabel = Nothing
            UpdateElementEditor(el)
            If TypeOf el Is TextElement Then
                txtTextContent.Text = If(DirectCast(el, TextElement).Content, "")
            ElseIf TypeOf el Is ImageElement Then
                txtImageSrc.Text = If(DirectCast(el, ImageElement).Src, "")
                RefreshImagePreview()
            ElseIf TypeOf el Is InputElement Then
                Dim e As InputElement = DirectCast(el, InputElement)
                txtSharedId.Text = If(e.Id, "")
                txtSharedLabel.Text = If(e.Label, "")
                cboInType.SelectedItem = If(String.IsNullOrWhiteSpace(e.InputType), "text", e.InputType.ToLowerInvariant())
                txtInMin.Text = If(e.Min, "")
                txtInMax.Text = If(e.Max, "")
                chkInRequired.Checked = IsTruthy(e.Required)
            ElseIf TypeOf el Is CheckboxElement Then
                Dim cb As CheckboxElement = DirectCast(el, CheckboxElement)
                txtSharedId.Text = If(cb.Id, "")
                txtSharedLabel.Text = If(cb.Label, "")
                chkCbRequireAck.Checked = IsTruthy(cb.RequireAckToProceed)
            ElseIf TypeOf el Is SelectElement Then
                Dim s As SelectElement = DirectCast(el, SelectElement)
                txtSharedId.Text = If(s.Id, "")
                txtSharedLabel.Text = If(s.Label, "")
                chkSelRequired.Checked = IsTruthy(s.Required)
                ' A null option list is replaced on the model itself, so loading a select element
                ' can change it.
                If s.Options Is Nothing Then s.Options = New List(Of SelectOption)()
                txtSelOptions.Text = String.Join(vbCrLf, s.Options.Select(Function(o) If(o.Value, "")))
                FillSelLookupComboAndSelectFromModel(s)
            ElseIf TypeOf el Is ButtonElement Then
                Dim b As ButtonElement = DirectCast(el, ButtonElement)
                txtSharedId.Text = If(b.Id, "")
                txtSharedLabel.Text = If(b.Label, "")
                txtBtAction.Text = If(b.Action, "")
            End If
        Finally
            _suspendUi = False
        End Try
        ' Records the page and element indices this editor is now bound to. With no element, that
        ' context is cleared instead.
        If el IsNot Nothing Then
            _editingPageIdx = GetSelectedPageIndex()
            _editingElemIdx = GetSelectedElementIndex()
        Else
            ClearEditingContext()
        End If
        ApplyEditorChromeFlushPending()
        ApplyParseInsertHighlightsToContentAndLabel()
    End Sub

    Private Sub RichText_ParseInsert_Leave(sender As Object, e As EventArgs)
        If _suspendUi Then Return
        FlushPendingParseInsertHighlight()
    End Sub

    ''' <summary>
    ''' Ignored while _suspendUi is raised. Ids, labels, bounds and actions are trimmed, and each
    ''' check box is stored as "true" or Nothing, so unchecking removes the value rather than
    ''' writing "false".
    ''' </summary>
    Private Sub ApplyUiToElement(el As WorkOrderElementBase)
        If el Is Nothing OrElse _suspendUi Then Return
        If TypeOf el Is TextElement Then
            DirectCast(el, TextElement).Content = txtTextContent.Text
        ElseIf TypeOf el Is ImageElement Then
            Dim ie As ImageElement = DirectCast(el, ImageElement)
            Dim rawSrc As String = txtImageSrc.Text.Trim()
            Dim normalized As String = NormalizeImageSrcForPersistence(rawSrc)
            ie.Src = normalized
            ' When normalisation changed the source, for example a path turned into a data URL,
            ' the box is updated under _suspendUi so this method is not re-entered. The preview is
            ' then rebuilt.
            If Not String.Equals(normalized, rawSrc, StringComparison.Ordinal) Then
                _suspendUi = True
                Try
                    txtImageSrc.Text = normalized
                Finally
                    _suspendUi = False
                End Try
                RefreshImagePreview()
            End If
        ElseIf TypeOf el Is InputElement Then
            Dim ie As InputElement = DirectCast(el, InputElement)
            ie.Id = txtSharedId.Text.Trim()
            ie.Label = txtSharedLabel.Text.Trim()
            ie.InputType = If(cboInType.SelectedItem IsNot Nothing, cboInType.SelectedItem.ToString(), "text")
            ie.Min = txtInMin.Text.Trim()
            ie.Max = txtInMax.Text.Trim()
            ie.Required = If(chkInRequired.Checked, "true", Nothing)
        ElseIf TypeOf el Is CheckboxElement Then
            Dim cb As CheckboxElement = DirectCast(el, CheckboxElement)
            cb.Id = txtSharedId.Text.Trim()
            cb.Label = txtSharedLabel.Text.Trim()
            cb.RequireAckToProceed = If(chkCbRequireAck.Checked, "true", Nothing)
        ElseIf TypeOf el Is SelectElement Then
            Dim s As SelectElement = DirectCast(el, SelectElement)
            s.Id = txtSharedId.Text.Trim()
            s.Label = txtSharedLabel.Text.Trim()
            s.Required = If(chkSelRequired.Checked, "true", Nothing)
            ' Lookup index 0 means "no lookup". Any other selection stores the list name and
            ' empties the inline options. Otherwise each non-blank trimmed line becomes an option,
            ' so "A\r\n\r\n  B " gives A and B.
            If cboSelLookupList.SelectedIndex > 0 Then
                ' Canonical driver: LookupList name.
                s.LookupList = cboSelLookupList.Text.Trim()
                s.Options = New List(Of SelectOption)()
            Else
                ' Manual-add: inline options are the source of truth.
                s.LookupList = Nothing
                s.Options = New List(Of SelectOption)()
                For Each line As String In txtSelOptions.Text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim v As String = line.Trim()
                    If v.Length > 0 Then s.Options.Add(New SelectOption() With {.Value = v})
                Next
            End If
        ElseIf TypeOf el Is ButtonElement Then
            Dim b As ButtonElement = DirectCast(el, ButtonElement)
            b.Id = txtSharedId.Text.Trim()
            b.Label = txtSharedLabel.Text.Trim()
            b.Action = txtBtAction.Text.Trim()
        End If
    End Sub


    ''' <summary>
    ''' The check is case-insensitive and ignores surrounding spaces: " Yes " and "1" are true,
    ''' while "on", empty and Nothing are false.
    ''' </summary>
    Private Function IsTruthy(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        Dim t As String = s.Trim().ToLowerInvariant()
        Return t = "true" OrElse t = "1" OrElse t = "yes"
    End Function

    ''' <summary>
    ''' Pending edits and header fields are pushed into the model before the XML comparison. A new
    ''' unsaved definition is always dirty, and with no snapshot any non-blank XML counts as dirty.
    ''' A serialisation failure also counts as dirty, so the user is asked rather than losing work.
    ''' </summary>
    Private Function IsDirty() As Boolean
        If _definition Is Nothing Then Return False
        If Not _suspendUi Then FlushEditing()
        PullHeaderToModel()
        If _isNewUnsaved Then Return True
        Try
            Dim cur As String = SerializeToXml(_definition)
            If _originalXmlSnapshot Is Nothing Then Return Not String.IsNullOrWhiteSpace(cur)
            Return Not String.Equals(cur, _originalXmlSnapshot, StringComparison.Ordinal)
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Only a single selection loads. Declining the discard prompt, or a blank or non-string Tag,
    ''' leaves the current definition in place.
    ''' </summary>
    Private Sub lstWorkOrders_SelectedIndexChanged(sender As Object, e As EventArgs)
        If lstWorkOrders.SelectedItems.Count <> 1 Then Return
        If IsDirty() Then
            Dim r As DialogResult = MessageBox.Show("Discard changes to the current work order?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If r <> DialogResult.Yes Then Return
        End If
        Dim id As String = TryCast(lstWorkOrders.SelectedItems(0).Tag, String)
        If String.IsNullOrWhiteSpace(id) Then Return
        Try
            LoadDefinitionFromId(id)
        Catch ex As Exception
            MessageBox.Show("Failed to load work order: " & ex.Message, "Load error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs)
        RefreshWorkOrderList()
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs)
        If IsDirty() Then
            If MessageBox.Show("Discard unsaved changes?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        End If
        ' The id becomes a file name, so a blank id or one with invalid file name characters is
        ' rejected. Cancelling InputBox returns an empty string and also lands here.
        Dim id As String = InputBox("New work order id (file name without .xml):", "New work order", "WO-New").Trim()
        If String.IsNullOrWhiteSpace(id) OrElse id.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show("Invalid id.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        NewEmptyDefinition(id)
        FillElementsList()
        lstWorkOrders.SelectedIndices.Clear()
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Header and editor values are flushed first, then the definition is deep-copied by an XML
    ''' round trip so the clone shares no objects with the original. The clone is marked new with no
    ''' snapshot, so IsDirty stays true until it is saved. A blank or invalid id returns silently.
    ''' </summary>
    Private Sub btnDuplicate_Click(sender As Object, e As EventArgs)
        If _definition Is Nothing Then Return
        Dim newId As String = InputBox("Duplicate as new id:", "Duplicate", _definition.Id & "-Copy").Trim()
        If String.IsNullOrWhiteSpace(newId) OrElse newId.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return
        PullHeaderToModel()
        FlushEditing()
        Dim clone As WorkOrderDefinition = DeserializeFromXml(SerializeToXml(_definition))
        clone.Id = newId
        NormalizeDefinition(clone)
        RenumberPagesForDef(clone)
        _definition = clone
        _selectedFileId = newId
        _isNewUnsaved = True
        _originalXmlSnapshot = Nothing
        PushModelToHeader()
        FillPagesList()
        lblStatus.Text = "(duplicate — save to create file)"
        lstWorkOrders.SelectedIndices.Clear()
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Pages are numbered from 1 in list order, so numbers 3, 7, 9 become 1, 2, 3. A null
    ''' definition or page list does nothing.
    ''' </summary>
    Private Sub RenumberPagesForDef(def As WorkOrderDefinition)
        If def?.Pages Is Nothing Then Return
        Dim n As Integer = 1
        For Each p As WorkOrderPage In def.Pages
            p.Number = n
            n += 1
        Next
    End Sub

    ''' <summary>
    ''' Only a saved, selected work order can be deleted. On success the definition and snapshot are
    ''' dropped, so IsDirty returns False, and the editor and list are rebuilt. If the delete
    ''' throws, all state is kept.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_selectedFileId) OrElse _isNewUnsaved Then
            MessageBox.Show("Save or select an existing work order first.", "Delete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If MessageBox.Show("Delete '" & _selectedFileId & "' from the configuration?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Try
            DeleteWorkOrderFile(_selectedFileId)
            NotifyWorkOrderDefinitionsSaved()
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

    Private Sub ClearEditor()
        ClearEditingContext()
        txtWorkOrderId.Clear()
        txtTitle.Clear()
        txtTriggerTag.Clear()
        txtTriggerValue.Clear()
        txtPageTitle.Clear()
        txtPageTitle.Enabled = False
        lstPages.Items.Clear()
        _lastListLoadedElementPageIdx = -2
        _lastListLoadedElementIdx = -2
        lstElements.Items.Clear()
        lblStatus.Text = ""
        UpdateElementEditor(Nothing)
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Header edits go straight into the model and enable Save once a definition exists.
    ''' </summary>
    Private Sub txtHeader_TextChanged(sender As Object, e As EventArgs)
        PullHeaderToModel()
        If _definition IsNot Nothing Then btnSave.Enabled = True
        ScheduleValidationChrome()
    End Sub

    ''' <summary>
    ''' _loadingPageTitle blocks write-back while the title box is being filled from the page. The
    ''' stored title is trimmed and the page's list caption refreshed.
    ''' </summary>
    Private Sub txtPageTitle_TextChanged(sender As Object, e As EventArgs)
        If _loadingPageTitle Then Return
        Dim page As WorkOrderPage = CurrentPage()
        If page Is Nothing Then Return

        page.Title = txtPageTitle.Text.Trim()
        RefreshSelectedPageListCaption()
        If _definition IsNot Nothing Then btnSave.Enabled = True
        ScheduleValidationChrome()
    End Sub

    ''' <summary>
    ''' Edits are flushed before the switch so they land on the previously bound element. The first
    ''' element of the new page is then selected, or the editor is cleared when the page has none.
    ''' </summary>
    Private Sub lstPages_SelectedIndexChanged(sender As Object, e As EventArgs)
        FlushEditing()

        SyncPageTitleFromSelection()
        FillElementsList()
        If lstElements.Items.Count > 0 Then
            lstElements.SelectedIndex = 0
        Else
            UpdateElementEditor(Nothing)
            ClearEditingContext()
        End If
        ApplyEditorChromeFlushPending()
    End Sub

End Class
