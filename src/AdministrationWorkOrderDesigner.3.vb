' Reads, writes, lists and deletes work order XML files under the data folder's WorkOrders
' directory, and keeps the designer's header, page list and element list in sync with the
' in-memory definition. Loading goes from ReadRawXml through DeserializeFromXml and
' NormalizeDefinition to the header and page list, with _suspendUi raised so UI handlers do not
' write a half-loaded model back. Page positions in lstPages refer to pages sorted by Number, and
' FlushEditing uses those positions to write the bound element editor back before any
' serialization or validation. Validation runs the XSD check, then deserialization, then business
' rules on the serialized model. A remote data path can be read from, but saving, deleting and
' listing throw or stop early.
#Region "Imports"

Imports AlveZa.BeltadorData.WorkOrder.Models
Imports AlveZa.WorkOrder.Validation
Imports System.IO
Imports System.Xml.Serialization
Imports System.Net
Imports System.Text

#End Region

Partial Public Class AdministrationWorkOrderDesigner

#Region "Editor chrome (save / validation)"

    ''' <summary>
    ''' Updates Save enabled state and round-trip validation message for current model.
    ''' </summary>
    Private Sub ApplyEditorChrome()
        ' While a load or rebuild has _suspendUi raised the model may be half filled, so flushing
        ' and validating it here would report misleading results.
        If _suspendUi Then Exit Sub

        ' Pending edits in the element editor are written into _definition first, so the
        ' validation below judges what the user sees rather than the last flushed state.
        FlushEditing()
        If _definition Is Nothing Then
            btnSave.Enabled = False
            lblValidation.Text = "—"
            lblValidation.ForeColor = Color.DimGray
            Exit Sub
        End If
        ' Save follows dirtiness only; the validation result below changes the label, not whether
        ' Save is enabled.
        btnSave.Enabled = IsDirty()
        Try
            ' A serialization failure throws here and reaches the Catch, so it shows in red just
            ' as a validation error does.
            Dim xml As String = SerializeToXml(_definition)
            Dim err As String = Nothing
            ' On failure err holds the message of whichever stage failed first: XSD,
            ' deserialization or business rules.
            If TryValidateXml(xml, err) Then
                lblValidation.Text = "Valid"
                lblValidation.ForeColor = Color.ForestGreen
            Else
                lblValidation.Text = err
                lblValidation.ForeColor = Color.Firebrick
            End If
        Catch ex As Exception
            lblValidation.Text = ex.Message
            lblValidation.ForeColor = Color.Firebrick
        End Try
    End Sub

#End Region

#Region "IO / Serialization"

    Private Function GetWorkOrdersDirectory() As String
        ' Callers must check for Nothing; EnsureLocalWorkOrdersDir does, and the other local paths
        ' only run when IsRemote is False.
        If IsRemote Then Return Nothing
        Return Path.Combine(sDataPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), "WorkOrders")
    End Function

    Private Sub EnsureLocalWorkOrdersDir()
        Dim dir = GetWorkOrdersDirectory()
        If dir Is Nothing Then Exit Sub
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
    End Sub

    ''' <summary>Loads IdLookups.xml (or IDLookups.xml) from the data folder, or from the remote data path.</summary>
    Private Function TryLoadIdLookupsDatasetForDesigner() As DataSet
        ' With no data path the result is Nothing, which leaves the lookup description cache
        ' empty.
        If String.IsNullOrWhiteSpace(sDataPath) Then Return Nothing

        ' Each spelling is tried in order; any download or parse error is swallowed and the next
        ' name is tried, and Nothing is returned only after both fail.
        If IsRemote Then
            ' Try both file name spellings on the remote data path
            Dim baseUrl As String = sDataPath.TrimEnd("/"c)
            Dim fileNames As String() = {"IdLookups.xml", "IDLookups.xml"}
            For Each fileName As String In fileNames
                Try
                    Dim remoteUrl As String = baseUrl & "/" & fileName
                    Using wc As New WebClient()
                        Dim xmlStr As String = wc.DownloadString(remoteUrl)
                        Dim ds As New DataSet()
                        ' The inline XSD is read before the data so the tables and column types
                        ' are fixed up front: LOOKUPLIST gets the description column the cache
                        ' reads, and ITEM attributes such as value and isDefault get decimal and
                        ' boolean types with their defaults.
                        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
                        ' ReadXml fills the tables the schema already defined rather than
                        ' inferring new ones.
                        ds.ReadXml(New StringReader(xmlStr))
                        Return ds
                    End Using
                Catch
                End Try
            Next
            Return Nothing
        End If

        Dim dataDir As String = sDataPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)

        ' Load IdLookups.xml (or IDLookups.xml)
        Dim idLookupsXmlPath As String = Nothing
        Dim path1 As String = System.IO.Path.Combine(dataDir, "IdLookups.xml")
        Dim path2 As String = System.IO.Path.Combine(dataDir, "IDLookups.xml")
        ' IdLookups.xml wins when both exist; on a case-insensitive file system both paths name
        ' the same file.
        If System.IO.File.Exists(path1) Then
            idLookupsXmlPath = path1
        ElseIf System.IO.File.Exists(path2) Then
            idLookupsXmlPath = path2
        End If
        If idLookupsXmlPath Is Nothing Then Return Nothing
        Try
            Dim ds As New DataSet()
            ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
            ds.ReadXml(idLookupsXmlPath)
            Return ds
        Catch
            ' A file that cannot be read or does not fit the schema is handled like a missing one.
            Return Nothing
        End Try
    End Function

    Private Sub ReloadIdLookupDescriptionCache()
        ' The cache is replaced with an empty list before loading, so after a failed load it is
        ' non-Nothing and EnsureIdLookupListCache will not retry; only a direct call here reloads.
        _idLookupListDescriptions = New List(Of String)()
        Dim ds As DataSet = TryLoadIdLookupsDatasetForDesigner()
        If ds Is Nothing OrElse ds.Tables Is Nothing OrElse Not ds.Tables.Contains("LOOKUPLIST") Then Exit Sub
        For Each dr As DataRow In ds.Tables("LOOKUPLIST").Rows
            ' Reading a field of a row in Deleted state throws, so such rows are skipped.
            If dr.RowState = DataRowState.Deleted Then Continue For
            Dim d = dr("description")?.ToString()
            ' Descriptions are trimmed and blank ones dropped; duplicates are kept.
            If Not String.IsNullOrWhiteSpace(d) Then _idLookupListDescriptions.Add(d.Trim())
        Next
        ' Culture-invariant, case-insensitive order, so "alpha" sorts before "Beta".
        _idLookupListDescriptions.Sort(StringComparer.InvariantCultureIgnoreCase)
    End Sub

    Private Sub EnsureIdLookupListCache()
        ' Nothing means the cache was never built; an empty list counts as built.
        If _idLookupListDescriptions IsNot Nothing Then Exit Sub
        ReloadIdLookupDescriptionCache()
    End Sub

    ''' <summary>Rebuilds the list of IdLookups descriptions (sorted), then selects the list matching the model or appends an orphan row.</summary>
    Private Sub FillSelLookupComboAndSelectFromModel(selEl As SelectElement)
        EnsureIdLookupListCache()
        cboSelLookupList.Items.Clear()
        ' Index 0 is always the none entry, so real lookup lists start at index 1.
        cboSelLookupList.Items.Add(SelLookupNoneItem)
        If _idLookupListDescriptions IsNot Nothing Then
            For Each s In _idLookupListDescriptions
                cboSelLookupList.Items.Add(s)
            Next
        End If

        ' Appending "" turns a Nothing LookupList into an empty string, so a missing element and
        ' an unset list both select the none entry.
        Dim want As String = ((If(selEl Is Nothing, "", selEl.LookupList) & "")).Trim()
        If want.Length = 0 Then
            cboSelLookupList.SelectedIndex = 0
        Else
            Dim found As Integer = -1
            ' The search starts at 1 to skip the none entry; TryCast yields Nothing for any
            ' non-string item, which then never matches.
            For i As Integer = 1 To cboSelLookupList.Items.Count - 1
                Dim line As String = TryCast(cboSelLookupList.Items(i), String)
                If String.Equals(line, want, StringComparison.OrdinalIgnoreCase) Then
                    found = i
                    Exit For
                End If
            Next
            If found >= 0 Then
                cboSelLookupList.SelectedIndex = found
            Else
                ' A list named by the model but absent from IdLookups is appended and selected, so
                ' the value survives the round trip; for example a model naming "Shifts" with no
                ' such description gets "Shifts" as the last item.
                cboSelLookupList.Items.Add(want)
                cboSelLookupList.SelectedIndex = cboSelLookupList.Items.Count - 1
            End If
        End If

        UpdateSelectInlineOptionsUi()
    End Sub

    Private Sub UpdateSelectInlineOptionsUi()
        ' Any index above 0 counts as a chosen list, including an appended orphan entry.
        Dim useList As Boolean = (cboSelLookupList.SelectedIndex > 0)
        txtSelOptions.ReadOnly = useList
        txtSelOptions.Enabled = Not useList
        lblSelOpts.Text = If(useList, "Inline options (ignored while a lookup list is selected)", "Inline options (one value per line)")
    End Sub

    Private Function ReadRawXml(workOrderId As String) As String
        ' Download or file errors are not caught here and propagate to the caller.
        If IsRemote Then
            Dim url = sDataPath.TrimEnd("/"c) & "/WorkOrders\" & workOrderId & ".xml"
            Using wc As New WebClient()
                Return wc.DownloadString(url)
            End Using
        Else
            ' The directory is not created here, so a missing folder or file throws.
            Dim filePath = Path.Combine(GetWorkOrdersDirectory(), workOrderId & ".xml")
            Return File.ReadAllText(filePath, Encoding.UTF8)
        End If
    End Function

    ''' <summary>
    ''' Writes <c>WorkOrders\{Id}.xml</c> exactly as given (the previous file goes to the Backup
    ''' folder), then tells the engine to reload its work order triggers. Remote installs are
    ''' read-only from this tool.
    ''' </summary>
    Private Sub WriteRawXml(workOrderId As String, xml As String)
        If IsRemote Then
            Throw New NotSupportedException("Saving work orders on a remote engine is not supported from this tool.")
        End If
        ' The id becomes the file name, as in btnNew_Click.
        If String.IsNullOrWhiteSpace(workOrderId) OrElse workOrderId.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New ArgumentException("The work order id '" & workOrderId & "' cannot be used as a file name.")
        End If
        ' The text is written unchanged, so reading it back gives the same snapshot and IsDirty
        ' stays False after a reload.
        [Global].Functions.WriteFileWithBackup(GetWorkOrdersDirectory(), workOrderId & ".xml", Encoding.UTF8.GetBytes(xml))
        ' Runs only after the write succeeded; an exception from the write skips the notification.
        ModWorkOrder.NotifyWorkOrderDefinitionsSaved()
    End Sub

    ''' <summary>
    ''' Lists the <c>WorkOrders\*.xml</c> files by id (file name without .xml), each item's Tag
    ''' holding the id. Nothing is selected, so no work order is loaded by the refresh.
    ''' </summary>
    Private Sub RefreshWorkOrderList()
        ' EndUpdate sits in Finally so the list repaints even when listing fails.
        lstWorkOrders.BeginUpdate()
        Try
            lstWorkOrders.Items.Clear()
            ' A blank data path leaves the list empty with no status message.
            If String.IsNullOrWhiteSpace(sDataPath) Then Exit Sub
            If IsRemote Then
                lblStatus.Text = "Work orders of a remote engine cannot be listed from this tool."
                Exit Sub
            End If
            ' Creating the folder first keeps GetFiles from throwing on a fresh install.
            EnsureLocalWorkOrdersDir()
            ' Ids sort ordinally ignoring case, so "wo10" comes before "WO2"; Name is set to the
            ' id so items can be found by key.
            Dim ids = Directory.GetFiles(GetWorkOrdersDirectory(), "*.xml").
                Select(Function(f) Path.GetFileNameWithoutExtension(f)).
                OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
            For Each id In ids
                lstWorkOrders.Items.Add(New ListViewItem(id) With {.Tag = id, .Name = id})
            Next
        Catch ex As Exception
            lblStatus.Text = "Could not list work orders: " & ex.Message
        Finally
            lstWorkOrders.EndUpdate()
        End Try
    End Sub

    ''' <summary>Removes the local <c>WorkOrders\{Id}.xml</c> file. Remote installs are read-only from this tool.</summary>
    Private Sub DeleteWorkOrderFile(workOrderId As String)
        If IsRemote Then
            Throw New NotSupportedException("Deleting work orders on a remote engine is not supported from this tool.")
        End If
        Dim filePath As String = Path.Combine(GetWorkOrdersDirectory(), workOrderId & ".xml")
        ' A file that is already gone is not an error.
        If File.Exists(filePath) Then File.Delete(filePath)
    End Sub

    ''' <summary>Clears which page/element row is bound to <see cref="txtElementEditor"/> (e.g. after selection or page edits).</summary>
    Private Sub ClearEditingContext()
        ' Negative indexes make FlushEditing a no-op until an element is bound again.
        _editingPageIdx = -1
        _editingElemIdx = -1
    End Sub

    ''' <summary>Writes visible element editor fields into <see cref="_definition"/> for the row currently bound to <see cref="_editingPageIdx"/>/<see cref="_editingElemIdx"/>.</summary>
    Private Sub FlushEditing()
        If _suspendUi Then Exit Sub
        ' Applies txtElementEditor (and dropdowns) into the model for _editingPageIdx/_editingElemIdx.
        If _definition Is Nothing OrElse _editingPageIdx < 0 OrElse _editingElemIdx < 0 Then Exit Sub
        ' The editing page index is a position in the Number-sorted order, the same order
        ' FillPagesList uses to build lstPages.
        Dim sortedPages As List(Of WorkOrderPage) = _definition.Pages.OrderBy(Function(x) x.Number).ToList()
        If _editingPageIdx >= sortedPages.Count Then Exit Sub
        Dim pg As WorkOrderPage = sortedPages(_editingPageIdx)
        ' Stale indexes that point past the current pages or elements are ignored instead of
        ' throwing.
        If pg Is Nothing OrElse pg.Elements Is Nothing OrElse _editingElemIdx >= pg.Elements.Count Then Exit Sub
        ApplyUiToElement(pg.Elements(_editingElemIdx))
    End Sub

    Private Function SerializeToXml(def As WorkOrderDefinition) As String
        ' A StringWriter reports UTF-16, so the produced text carries a utf-16 XML declaration.
        Dim ser As New XmlSerializer(GetType(WorkOrderDefinition))
        Using sw As New StringWriter()
            ser.Serialize(sw, def)
            Return sw.ToString()
        End Using
    End Function

    Private Function DeserializeFromXml(xml As String) As WorkOrderDefinition
        Dim ser As New XmlSerializer(GetType(WorkOrderDefinition))
        Using sr As New StringReader(xml)
            Return CType(ser.Deserialize(sr), WorkOrderDefinition)
        End Using
    End Function

    Private Function TryValidateXml(xml As String, ByRef err As String) As Boolean
        err = Nothing
        Try
            ' The raw text is checked against the XSD before deserializing, so structural errors
            ' are reported before business rules run; any exception's message becomes err.
            WorkOrderXsdValidator.Validate(xml)
            Dim def = DeserializeFromXml(xml)
            WorkOrderBusinessRulesValidator.Validate(def)
            Return True
        Catch ex As Exception
            err = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Model loading / serialization"

    ''' <summary>Reads file from disk or remote path, deserializes, normalizes, and synchronizes the header + page chrome.</summary>
    Private Sub LoadDefinitionFromId(fileId As String)
        ' Clearing the bound element first keeps later flushes from writing old page and element
        ' indexes into the newly loaded definition.
        ClearEditingContext()
        _suspendUi = True
        Try
            _selectedFileId = fileId
            _isNewUnsaved = False
            Dim xml As String = ReadRawXml(fileId)
            ' The raw text is kept unchanged as the baseline IsDirty compares against.
            _originalXmlSnapshot = xml
            _definition = DeserializeFromXml(xml)
            NormalizeDefinition(_definition)
            PushModelToHeader()
            ' Pages are renumbered 1..n in stored list order, not by their old numbers; stored
            ' pages numbered 7 then 3 become 1 and 2 in that order, so sorted order then equals
            ' stored order.
            RenumberPages()
            FillPagesList()
            ' With no pages lstPages stays unselected, so the element list and editor have to be
            ' cleared here by hand.
            If lstPages.Items.Count = 0 Then
                ' Page selection did not change, so SelectedIndexChanged won't fire — clear stale element rows.
                _lastListLoadedElementPageIdx = -2
                _lastListLoadedElementIdx = -2
                lstElements.Items.Clear()
                ClearEditingContext()
                UpdateElementEditor(Nothing)
            End If
            lblStatus.Text = ""
        Finally
            ' The flag is lowered even when reading or deserializing throws; the exception itself
            ' still reaches the caller.
            _suspendUi = False
        End Try
        ' Runs after the flag is lowered, since ApplyEditorChrome exits while _suspendUi is set.
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>Creates a minimal in-memory definition with one empty page and marks the session as unsaved-new.</summary>
    Private Sub NewEmptyDefinition(suggestedId As String)
        ClearEditingContext()
        _suspendUi = True
        Try
            _selectedFileId = suggestedId
            _isNewUnsaved = True
            _definition = New WorkOrderDefinition() With {
                .Id = suggestedId,
                .Title = suggestedId,
                .Pages = New List(Of WorkOrderPage) From {
                    New WorkOrderPage() With {.Number = 1, .Title = "Page 1", .Elements = New List(Of WorkOrderElementBase)()}
                }
            }
            ' No snapshot exists for an unsaved new definition.
            _originalXmlSnapshot = Nothing
            PushModelToHeader()
            FillPagesList()
            lblStatus.Text = "(new — save to write file)"
        Finally
            _suspendUi = False
        End Try
        ApplyEditorChromeFlushPending()
    End Sub

    Private Sub NormalizeDefinition(def As WorkOrderDefinition)
        If def Is Nothing Then Exit Sub
        ' Null collections from deserialization are replaced with empty lists so page and element
        ' code can iterate without null checks.
        If def.Pages Is Nothing Then def.Pages = New List(Of WorkOrderPage)()

        For Each pg In def.Pages
            If pg.Elements Is Nothing Then pg.Elements = New List(Of WorkOrderElementBase)()
        Next
    End Sub

    Private Sub RenumberPages()
        If _definition Is Nothing OrElse _definition.Pages Is Nothing Then Exit Sub
        Dim i As Integer = 1
        For Each pg In _definition.Pages
            pg.Number = i
            i += 1
        Next
    End Sub

    Private Sub PushModelToHeader()
        If _definition Is Nothing Then Exit Sub
        txtWorkOrderId.Text = _definition.Id
        ' If(x, "") turns a Nothing property into an empty box.
        txtTitle.Text = If(_definition.Title, "")
        txtTriggerTag.Text = If(_definition.TriggerTag, "")
        txtTriggerValue.Text = If(_definition.TriggerValue, "")
    End Sub

    Private Sub PullHeaderToModel()
        ' Skipped while suspended so PushModelToHeader's own text assignments are not trimmed and
        ' written back into the model.
        If _definition Is Nothing OrElse _suspendUi Then Exit Sub
        _definition.Id = txtWorkOrderId.Text.Trim()
        _definition.Title = txtTitle.Text.Trim()
        _definition.TriggerTag = txtTriggerTag.Text.Trim()
        _definition.TriggerValue = txtTriggerValue.Text.Trim()
    End Sub

    Private Sub FillPagesList()
        lstPages.Items.Clear()
        If _definition?.Pages Is Nothing Then
            ' With no pages the title box is still cleared and disabled.
            SyncPageTitleFromSelection()
            Exit Sub
        End If
        For Each pg In _definition.Pages.OrderBy(Function(x) x.Number)
            ' Captions look like "Page 2 — Inspection", or just "Page 2" when the title is blank.
            lstPages.Items.Add("Page " & pg.Number & If(String.IsNullOrWhiteSpace(pg.Title), "", " — " & pg.Title))
        Next
        If lstPages.Items.Count > 0 Then
            ' Selecting the first page makes the page list show a selection whenever pages exist.
            lstPages.SelectedIndex = 0
        End If
        SyncPageTitleFromSelection()
    End Sub

    Private Sub SyncPageTitleFromSelection()
        ' The flag stays set while the title box is filled from code, and Finally lowers it even
        ' if that fails.
        _loadingPageTitle = True
        Try
            Dim pg = CurrentPage()
            If pg Is Nothing Then
                txtPageTitle.Clear()
                txtPageTitle.Enabled = False
            Else
                txtPageTitle.Enabled = True
                txtPageTitle.Text = If(pg.Title, "")
            End If
        Finally
            _loadingPageTitle = False
        End Try
    End Sub

    Private Sub RefreshSelectedPageListCaption()
        Dim pgIdx As Integer = GetSelectedPageIndex()
        If pgIdx < 0 OrElse _definition?.Pages Is Nothing Then Exit Sub
        Dim sorted = _definition.Pages.OrderBy(Function(x) x.Number).ToList()
        If pgIdx >= sorted.Count OrElse pgIdx >= lstPages.Items.Count Then Exit Sub
        Dim pg = sorted(pgIdx)
        ' The caption is replaced in place, which keeps the list's selection instead of rebuilding
        ' it.
        lstPages.Items(pgIdx) = "Page " & pg.Number & If(String.IsNullOrWhiteSpace(pg.Title), "", " — " & pg.Title)
    End Sub

    Private Function GetSelectedPageIndex() As Integer
        Return lstPages.SelectedIndex
    End Function

    Private Function CurrentPage() As WorkOrderPage
        If _definition?.Pages Is Nothing OrElse GetSelectedPageIndex() < 0 Then Return Nothing
        ' Pages are re-sorted on every call, so the index always maps into Number order.
        Dim sorted = _definition.Pages.OrderBy(Function(x) x.Number).ToList()
        Dim idx = GetSelectedPageIndex()
        If idx >= sorted.Count Then Return Nothing
        Return sorted(idx)
    End Function

    Private Sub FillElementsList()
        ' Both markers are reset to -2, a value that matches neither a real index nor -1.
        _lastListLoadedElementPageIdx = -2
        _lastListLoadedElementIdx = -2
        lstElements.Items.Clear()
        Dim pg = CurrentPage()
        If pg?.Elements Is Nothing Then Exit Sub
        Dim i As Integer = 0
        For Each el In pg.Elements
            lstElements.Items.Add(ElementDisplayName(el, i))
            i += 1
        Next
    End Sub

    Private Function ElementDisplayName(el As WorkOrderElementBase, index As Integer) As String
        ' Indexes are zero-based positions in the page; the third element, an Input with Id "qty",
        ' shows as "#2 Input qty".
        If TypeOf el Is TextElement Then Return "#" & index & " Text"
        If TypeOf el Is ImageElement Then Return "#" & index & " Image"
        If TypeOf el Is InputElement Then Return "#" & index & " Input " & DirectCast(el, InputElement).Id
        If TypeOf el Is CheckboxElement Then Return "#" & index & " Checkbox " & DirectCast(el, CheckboxElement).Id
        If TypeOf el Is SelectElement Then Return "#" & index & " Select " & DirectCast(el, SelectElement).Id
        If TypeOf el Is ButtonElement Then Return "#" & index & " Button " & DirectCast(el, ButtonElement).Id
        Return "#" & index & " Element"
    End Function

    Private Function GetSelectedElementIndex() As Integer
        Return lstElements.SelectedIndex
    End Function

    Private Function CurrentElement() As WorkOrderElementBase
        Dim pg = CurrentPage()
        ' The element index is a position in the page's stored Elements list, with no sorting.
        If pg?.Elements Is Nothing OrElse GetSelectedElementIndex() < 0 Then Return Nothing
        Dim idx = GetSelectedElementIndex()
        If idx >= pg.Elements.Count Then Return Nothing
        Return pg.Elements(idx)
    End Function

#End Region

End Class
