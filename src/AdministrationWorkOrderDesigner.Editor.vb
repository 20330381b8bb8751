' Keeps a work-order editor form in step with its WorkOrderDefinition model. It loads a
' definition's XML from a local WorkOrders folder under sDataPath, or over HTTP when IsRemote,
' then deserializes, normalizes and renumbers it and fills the page and element lists. Pages are
' looked up by sorting on Number, so lstPages indexes and the _editingPageIdx/_editingElemIdx pair
' refer to that sorted order. Edits flow back through FlushEditing and PullHeaderToModel, which
' both return early while _suspendUi is set, so the load routines raise that flag while they
' refill controls. ApplyEditorChrome re-serializes the model to show XSD and business-rule
' validity, and a cache of LOOKUPLIST descriptions from IdLookups.xml feeds the select element's
' lookup-list combo.
Imports System.IO
Imports System.Xml.Serialization
Imports AlveZa.BeltadorData.WorkOrder.Models
Imports AlveZa.WorkOrder.Validation

Partial Public Class AdministrationWorkOrderDesigner
    Inherits Form

#Region "Editor chrome (save + XSD validity labels)"

    ''' <summary>
    ''' Pending element edits are flushed into the model first, so the snapshot validated below
    ''' matches what the user currently sees; nothing happens while the UI is suspended.
    ''' </summary>
    Private Sub ApplyEditorChrome()
        If _suspendUi Then Return
        FlushEditing()
        ' With no definition loaded, save is disabled and the label shows a neutral dash in grey.
        If _definition Is Nothing Then
            btnSave.Enabled = False
            lblValidation.Text = "—"
            lblValidation.ForeColor = Color.DimGray
            Return
        End If

        btnSave.Enabled = IsDirty()

        ' Each call validates a fresh serialization; a failure, including a serialization
        ' exception raised outside TryValidateXml, is shown as its message in red instead of
        ' propagating.
        Try
            Dim xmlSnap = SerializeToXml(_definition)
            Dim err As String = Nothing
            If TryValidateXml(xmlSnap, err) Then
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

#Region "Paths"

    ''' <summary>
    ''' Returns Nothing in remote mode, so the path-combining code in ReadRawXml and
    ''' DeleteWorkOrderFile only runs locally. Trailing separators are trimmed first, e.g.
    ''' "C:\Data\" gives "C:\Data\WorkOrders".
    ''' </summary>
    Private Function GetWorkOrdersDirectory() As String
        If IsRemote Then Return Nothing
        Return Path.Combine(sDataPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), "WorkOrders")
    End Function

    ''' <summary>
    ''' Does nothing in remote mode; otherwise creates the folder only if it is absent.
    ''' </summary>
    Private Sub EnsureLocalWorkOrdersDir()
        Dim d = GetWorkOrdersDirectory()
        If d Is Nothing Then Return
        If Not Directory.Exists(d) Then Directory.CreateDirectory(d)
    End Sub

#End Region

#Region "IdLookups.xml cache (datasets + LOOKUPLIST → Select LookupList combo)"

    ''' <summary>
    ''' Returns Nothing when sDataPath is blank, when no file is found or when every read fails;
    ''' callers treat Nothing as having no lookup lists.
    ''' </summary>
    Private Function TryLoadIdLookupsDatasetForDesigner() As DataSet
        If String.IsNullOrWhiteSpace(sDataPath) Then Return Nothing

        ' The schema is read before the data so the DataSet gets a LOOKUPLIST table with a
        ' required description column and typed ITEM rows, instead of inferring structure from the
        ' file.
        Dim xsd =
            "<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "  <xs:element name=""ROOT"">" &
            "    <xs:complexType>" &
            "      <xs:sequence>" &
            "        <xs:element name=""LOOKUPLIST"">" &
            "          <xs:complexType>" &
            "            <xs:sequence>" &
            "              <xs:element name=""UNKNOWNSTATE"">" &
            "                <xs:complexType>" &
            "                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />" &
            "                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />" &
            "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" &
            "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" &
            "                </xs:complexType>" &
            "              </xs:element>" &
            "              <xs:element name=""SOURCE"">" &
            "                <xs:complexType>" &
            "                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />" &
            "                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />" &
            "                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />" &
            "                </xs:complexType>" &
            "              </xs:element>" &
            "              <xs:element maxOccurs=""unbounded"" name=""ITEM"">" &
            "                <xs:complexType>" &
            "                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />" &
            "                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />" &
            "                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />" &
            "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" &
            "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" &
            "                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />" &
            "                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />" &
            "                </xs:complexType>" &
            "              </xs:element>" &
            "            </xs:sequence>" &
            "            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />" &
            "          </xs:complexType>" &
            "        </xs:element>" &
            "      </xs:sequence>" &
            "    </xs:complexType>" &
            "  </xs:element>" &
            "</xs:schema>"

        ' Remote mode tries both spellings of the file name in turn; a failed download or parse of
        ' the first falls through to the second, and only after both fail is Nothing returned.
        If IsRemote Then
            Dim base = sDataPath.TrimEnd(CChar("/"))
            For Each fname In New String() {"IdLookups.xml", "IDLookups.xml"}
                Try
                    Dim url = base & "/" & fname
                    Using wc As New System.Net.WebClient()
                        Dim xbody = wc.DownloadString(url)
                        Dim ds As New DataSet()
                        ds.ReadXmlSchema(New StringReader(xsd))
                        ds.ReadXml(New StringReader(xbody))
                        Return ds
                    End Using
                Catch
                    ' try next fname
                End Try
            Next
            Return Nothing
        End If

        ' Local mode prefers IdLookups.xml and falls back to IDLookups.xml; on a case-insensitive
        ' file system both checks can match the same file.
        Dim dataDir = sDataPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim fullNew = Path.Combine(dataDir, "IdLookups.xml")
        Dim fullLegacy = Path.Combine(dataDir, "IDLookups.xml")
        Dim xmlPath As String = Nothing
        If File.Exists(fullNew) Then
            xmlPath = fullNew
        ElseIf File.Exists(fullLegacy) Then
            xmlPath = fullLegacy
        End If
        If xmlPath Is Nothing Then Return Nothing

        ' A schema or data read error yields Nothing rather than an exception.
        Try
            Dim ds2 As New DataSet()
            ds2.ReadXmlSchema(New StringReader(xsd))
            ds2.ReadXml(xmlPath)
            Return ds2
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The cache is replaced with a new list before loading, so even when loading fails it ends up
    ''' non-null and EnsureIdLookupListCache will not reload it.
    ''' </summary>
    Private Sub ReloadIdLookupDescriptionCache()
        _idLookupListDescriptions = New List(Of String)()

        Dim ds = TryLoadIdLookupsDatasetForDesigner()
        If ds?.Tables Is Nothing OrElse Not ds.Tables.Contains("LOOKUPLIST") Then Return

        For Each rowObj As DataRow In ds.Tables("LOOKUPLIST").Rows
            ' Rows marked deleted are skipped.
            If rowObj.RowState = DataRowState.Deleted Then Continue For
            ' Blank descriptions are skipped and the rest trimmed; duplicates are kept.
            Dim d = rowObj("description")?.ToString()
            If String.IsNullOrWhiteSpace(d) Then Continue For
            _idLookupListDescriptions.Add(d.Trim())
        Next
        ' Invariant, case-insensitive sort, so "alpha", "Beta", "gamma" appear in that order
        ' regardless of case.
        _idLookupListDescriptions.Sort(StringComparer.InvariantCultureIgnoreCase)
    End Sub

    ''' <summary>
    ''' Lazy load: the file is read only when the cache is Nothing, normally on first use.
    ''' </summary>
    Private Sub EnsureIdLookupListCache()
        If _idLookupListDescriptions IsNot Nothing Then Return
        ReloadIdLookupDescriptionCache()
    End Sub

    ''' <summary>
    ''' Rebuilds the combo with the none entry at index 0 followed by the cached descriptions, then
    ''' selects the entry matching the element's LookupList and refreshes the inline-options
    ''' controls on every path.
    ''' </summary>
    Private Sub FillSelLookupComboAndSelectFromModel(selEl As SelectElement)
        EnsureIdLookupListCache()

        cboSelLookupList.Items.Clear()
        cboSelLookupList.Items.Add(SelLookupNoneItem)
        If _idLookupListDescriptions IsNot Nothing Then
            For Each d In _idLookupListDescriptions
                cboSelLookupList.Items.Add(d)
            Next
        End If

        ' A null element or a null LookupList counts as empty and selects the none entry.
        Dim want As String = If(selEl?.LookupList, "")
        want = want.Trim()

        If want.Length = 0 Then
            cboSelLookupList.SelectedIndex = 0
            UpdateSelectInlineOptionsUi()
            Return
        End If

        ' The search starts at 1 to skip the none entry and ignores case, so a model value "pumps"
        ' selects a cached "Pumps".
        Dim idx = -1
        For j As Integer = 1 To cboSelLookupList.Items.Count - 1
            If String.Equals(TryCast(cboSelLookupList.Items(j), String), want, StringComparison.OrdinalIgnoreCase) Then
                idx = j
                Exit For
            End If
        Next
        If idx >= 0 Then
            cboSelLookupList.SelectedIndex = idx
            UpdateSelectInlineOptionsUi()
            Return
        End If

        ' A value not found in the cache is appended and selected, so the element's setting is
        ' still shown and is not lost when the combo is read back.
        cboSelLookupList.Items.Add(want)
        cboSelLookupList.SelectedIndex = cboSelLookupList.Items.Count - 1
        UpdateSelectInlineOptionsUi()
    End Sub

    ''' <summary>
    ''' Index 0 is the none entry, so any higher index means a lookup list is chosen and the inline
    ''' options box is locked.
    ''' </summary>
    Private Sub UpdateSelectInlineOptionsUi()
        Dim hasList = cboSelLookupList.SelectedIndex > 0
        txtSelOptions.ReadOnly = hasList
        txtSelOptions.Enabled = Not hasList
        lblSelOpts.Text =
            If(hasList,
               "Inline options (ignored while a lookup list is selected)",
               "Inline options (one value per line)")
    End Sub

#End Region

#Region "File I/O"

    ''' <summary>
    ''' Remote reads download from sDataPath; local reads use UTF-8 from the WorkOrders folder.
    ''' Errors from either path propagate to the caller.
    ''' </summary>
    Private Function ReadRawXml(workOrderId As String) As String
        If IsRemote Then
            Dim url = sDataPath.TrimEnd(CChar("/")) & "/WorkOrders\" & workOrderId & ".xml"
            Using wc As New System.Net.WebClient()
                Return wc.DownloadString(url)
            End Using
        End If

        Dim filePath = Path.Combine(GetWorkOrdersDirectory(), workOrderId & ".xml")
        Return File.ReadAllText(filePath, System.Text.Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Remote deletion is refused with NotSupportedException; locally a missing file is ignored.
    ''' </summary>
    Private Sub DeleteWorkOrderFile(workOrderId As String)
        If IsRemote Then
            Throw New NotSupportedException("Deleting work orders on a remote engine is not supported from this tool.")
        End If

        Dim filePath = Path.Combine(GetWorkOrdersDirectory(), workOrderId & ".xml")
        If File.Exists(filePath) Then File.Delete(filePath)
    End Sub

#End Region

#Region "Editing context helpers"

    ''' <summary>
    ''' A value of -1 in either index means no element is being edited, which makes FlushEditing
    ''' return without writing.
    ''' </summary>
    Private Sub ClearEditingContext()
        _editingPageIdx = -1
        _editingElemIdx = -1
    End Sub

    ''' <summary>
    ''' Writes the element editor's controls back into the element being edited. Indexes resolve
    ''' against pages sorted by Number, the same order FillPagesList shows, and an out-of-range
    ''' index is ignored instead of throwing.
    ''' </summary>
    Private Sub FlushEditing()
        If _suspendUi Then Return
        If _definition Is Nothing OrElse _editingPageIdx < 0 OrElse _editingElemIdx < 0 Then Return
        Dim pagesOrdered = _definition.Pages.OrderBy(Function(p) p.Number).ToList()
        If _editingPageIdx >= pagesOrdered.Count Then Return
        Dim pg = pagesOrdered(_editingPageIdx)
        If pg?.Elements Is Nothing OrElse _editingElemIdx >= pg.Elements.Count Then Return
        ApplyUiToElement(pg.Elements(_editingElemIdx))
    End Sub

#End Region

#Region "Serialize / deserialize / validate"

    ''' <summary>
    ''' StringWriter reports UTF-16 as its encoding, so the XML declaration in the result names
    ''' utf-16.
    ''' </summary>
    Private Function SerializeToXml(def As WorkOrderDefinition) As String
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

    ''' <summary>
    ''' Three checks must pass in order: the XSD check on the raw text, deserialization back into a
    ''' definition, then business-rule validation of that object. The first exception's message
    ''' becomes err.
    ''' </summary>
    Private Function TryValidateXml(xml As String, ByRef err As String) As Boolean
        err = Nothing
        Try
            WorkOrderXsdValidator.Validate(xml)
            Dim defCheck = DeserializeFromXml(xml)
            WorkOrderBusinessRulesValidator.Validate(defCheck)
            Return True
        Catch ex As Exception
            err = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Definition lifecycle"

    ''' <summary>
    ''' UI syncing is suspended while controls are refilled, so FlushEditing and PullHeaderToModel
    ''' cannot write half-loaded values into the new model; Finally clears the flag even if reading
    ''' or deserializing throws.
    ''' </summary>
    Private Sub LoadDefinitionFromId(fileId As String)
        ClearEditingContext()
        _suspendUi = True
        Try
            _selectedFileId = fileId
            _isNewUnsaved = False
            Dim xml = ReadRawXml(fileId)
            _originalXmlSnapshot = xml
            _definition = DeserializeFromXml(xml)
            ' Normalizing before renumbering and filling lists guarantees that Pages and each
            ' page's Elements are non-null for the steps that follow.
            NormalizeDefinition(_definition)
            PushModelToHeader()
            ' After renumbering, stored list order and Number order agree, so the sorted lookups
            ' used elsewhere match the file's page order.
            RenumberPages()
            FillPagesList()
            ' With no pages, the element list and editor are cleared explicitly and both
            ' last-loaded markers are set to -2.
            If lstPages.Items.Count = 0 Then
                _lastListLoadedElementPageIdx = -2
                _lastListLoadedElementIdx = -2
                lstElements.Items.Clear()
                ClearEditingContext()
                UpdateElementEditor(Nothing)
            End If
            lblStatus.Text = ""
        Finally
            _suspendUi = False
        End Try
        ' Called after Finally has cleared _suspendUi, because ApplyEditorChrome and FlushEditing
        ' return early while it is set.
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' A new definition starts with one empty page numbered 1, no original snapshot and the unsaved
    ''' flag set; the suggested id doubles as its title.
    ''' </summary>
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
            _originalXmlSnapshot = Nothing
            PushModelToHeader()
            FillPagesList()
            lblStatus.Text = "(new — save to write file)"
        Finally
            _suspendUi = False
        End Try
        ApplyEditorChromeFlushPending()
    End Sub

    ''' <summary>
    ''' Replaces null page and element lists with empty ones, so later code can iterate them without
    ''' null checks.
    ''' </summary>
    Private Sub NormalizeDefinition(def As WorkOrderDefinition)
        If def Is Nothing Then Return
        If def.Pages Is Nothing Then def.Pages = New List(Of WorkOrderPage)()
        For Each p In def.Pages
            If p.Elements Is Nothing Then p.Elements = New List(Of WorkOrderElementBase)()
        Next
    End Sub

    ''' <summary>
    ''' Assigns 1, 2, 3 by current list position, overwriting stored numbers; e.g. stored numbers 5
    ''' and 2 become 1 and 2 without reordering the list.
    ''' </summary>
    Private Sub RenumberPages()
        If _definition?.Pages Is Nothing Then Return
        Dim n = 1
        For Each p In _definition.Pages
            p.Number = n
            n += 1
        Next
    End Sub

    Private Sub PushModelToHeader()
        If _definition Is Nothing Then Return
        txtWorkOrderId.Text = _definition.Id
        txtTitle.Text = If(_definition.Title, "")
        txtTriggerTag.Text = If(_definition.TriggerTag, "")
        txtTriggerValue.Text = If(_definition.TriggerValue, "")
    End Sub

    ''' <summary>
    ''' All header fields are trimmed into the model; skipped while suspended, so PushModelToHeader
    ''' filling the boxes cannot echo back into the model.
    ''' </summary>
    Private Sub PullHeaderToModel()
        If _definition Is Nothing OrElse _suspendUi Then Return
        _definition.Id = txtWorkOrderId.Text.Trim()
        _definition.Title = txtTitle.Text.Trim()
        _definition.TriggerTag = txtTriggerTag.Text.Trim()
        _definition.TriggerValue = txtTriggerValue.Text.Trim()
    End Sub

#End Region

#Region "Pages"

    ''' <summary>
    ''' Captions follow pages sorted by Number, e.g. "Page 2 — Inspection", or just "Page 2" for a
    ''' blank title; selecting index 0 picks the lowest-numbered page.
    ''' </summary>
    Private Sub FillPagesList()
        lstPages.Items.Clear()
        If _definition?.Pages Is Nothing Then
            SyncPageTitleFromSelection()
            Return
        End If
        For Each p In _definition.Pages.OrderBy(Function(x) x.Number)
            lstPages.Items.Add($"Page {p.Number}{If(String.IsNullOrWhiteSpace(p.Title), "", " — " & p.Title)}")
        Next
        If lstPages.Items.Count > 0 Then
            lstPages.SelectedIndex = 0
        End If
        SyncPageTitleFromSelection()
    End Sub

    ''' <summary>
    ''' _loadingPageTitle stays true while the textbox is set programmatically, and Finally resets
    ''' it even if setting the text throws.
    ''' </summary>
    Private Sub SyncPageTitleFromSelection()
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

    ''' <summary>
    ''' Rewrites only the selected caption in place, using the same sorted mapping and caption
    ''' format as FillPagesList.
    ''' </summary>
    Private Sub RefreshSelectedPageListCaption()
        Dim idx = GetSelectedPageIndex()
        If idx < 0 OrElse _definition?.Pages Is Nothing Then Return
        Dim pagesOrdered = _definition.Pages.OrderBy(Function(p) p.Number).ToList()
        If idx >= pagesOrdered.Count OrElse idx >= lstPages.Items.Count Then Return
        Dim pg = pagesOrdered(idx)
        lstPages.Items(idx) = $"Page {pg.Number}{If(String.IsNullOrWhiteSpace(pg.Title), "", " — " & pg.Title)}"
    End Sub

    Private Function GetSelectedPageIndex() As Integer
        Return lstPages.SelectedIndex
    End Function

    ''' <summary>
    ''' Maps the list selection to a page by sorting on Number on each call; returns Nothing with no
    ''' selection or an index past the last page.
    ''' </summary>
    Private Function CurrentPage() As WorkOrderPage
        If _definition?.Pages Is Nothing Then Return Nothing
        If GetSelectedPageIndex() < 0 Then Return Nothing
        Dim list = _definition.Pages.OrderBy(Function(p) p.Number).ToList()
        Dim idx = GetSelectedPageIndex()
        If idx >= list.Count Then Return Nothing
        Return list(idx)
    End Function

#End Region

#Region "Elements"

    ''' <summary>
    ''' Both last-loaded markers are reset to -2, a value distinct from the -1 that a list reports
    ''' for no selection.
    ''' </summary>
    Private Sub FillElementsList()
        _lastListLoadedElementPageIdx = -2
        _lastListLoadedElementIdx = -2
        lstElements.Items.Clear()
        Dim pg = CurrentPage()
        If pg?.Elements Is Nothing Then Return
        Dim i = 0
        For Each el In pg.Elements
            lstElements.Items.Add(ElementDisplayName(el, i))
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Captions combine the zero-based position, the type and, for input-bearing types, the Id;
    ''' e.g. a third element that is a select with Id "pump" shows "#2 Select pump". Other
    ''' subclasses fall back to "#n Element".
    ''' </summary>
    Private Function ElementDisplayName(el As WorkOrderElementBase, index As Integer) As String
        If TypeOf el Is TextElement Then Return $"#{index} Text"
        If TypeOf el Is ImageElement Then Return $"#{index} Image"
        If TypeOf el Is InputElement Then Return $"#{index} Input {DirectCast(el, InputElement).Id}"
        If TypeOf el Is CheckboxElement Then Return $"#{index} Checkbox {DirectCast(el, CheckboxElement).Id}"
        If TypeOf el Is SelectElement Then Return $"#{index} Select {DirectCast(el, SelectElement).Id}"
        If TypeOf el Is ButtonElement Then Return $"#{index} Button {DirectCast(el, ButtonElement).Id}"
        Return $"#{index} Element"
    End Function

    Private Function GetSelectedElementIndex() As Integer
        Return lstElements.SelectedIndex
    End Function

    ''' <summary>
    ''' The element index is the position in the current page's Elements list, unsorted, matching
    ''' the order FillElementsList adds captions.
    ''' </summary>
    Private Function CurrentElement() As WorkOrderElementBase
        Dim pg = CurrentPage()
        If pg?.Elements Is Nothing OrElse GetSelectedElementIndex() < 0 Then Return Nothing
        Dim idx = GetSelectedElementIndex()
        If idx >= pg.Elements.Count Then Return Nothing
        Return pg.Elements(idx)
    End Function

#End Region

End Class
