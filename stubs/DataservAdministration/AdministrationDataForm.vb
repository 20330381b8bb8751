' Stand-in for the maker's DataservAdministration library (not available): the common window of the configuration editor stand-ins.
Imports System.IO

Namespace Global.DataservAdministration

    ''' <summary>
    ''' A plain window that shows configuration data: one grid per table of the DataSets it is
    ''' given, or, when it is given none, of its configuration file read from DataPath. Grids are
    ''' read only unless the editor offers Save (AddSave), which writes the DataSets back to their
    ''' files in DataPath.
    ''' </summary>
    Public Class AdministrationDataForm
        Inherits Form

        Private ReadOnly _tabs As New TabControl With {.Dock = DockStyle.Fill}
        Private ReadOnly _buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        Private ReadOnly _status As New Label With {.Dock = DockStyle.Top, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _fileName As String
        Private ReadOnly _saved As New List(Of KeyValuePair(Of DataSet, String))
        Private _editable As Boolean
        Private _shown As Boolean

        ''' <summary>The configuration folder (or address) the data belongs to.</summary>
        Public Property DataPath As String

        ''' <param name="title">The window title: what the editor edits.</param>
        ''' <param name="fileName">The configuration file shown when no DataSet is given (Nothing for none).</param>
        Protected Sub New(title As String, fileName As String)
            Text = title
            _fileName = fileName
            Size = New Size(820, 520)
            Controls.Add(_tabs)
            Controls.Add(_status)
            Controls.Add(_buttons)
            AddButton("Close", Sub() Close())
        End Sub

        Protected Sub New(title As String)
            Me.New(title, Nothing)
        End Sub

        Protected Sub AddButton(caption As String, action As Action)
            Dim b As New Button With {.Text = caption, .AutoSize = True}
            AddHandler b.Click, Sub() action()
            _buttons.Controls.Add(b)
        End Sub

        Protected Sub SetStatus(message As String)
            _status.Text = message
        End Sub

        ''' <summary>Full name of a file in DataPath ("" when there is no DataPath).</summary>
        Protected Function DataFile(fileName As String) As String
            If String.IsNullOrEmpty(DataPath) Then Return ""
            Return Path.Combine(DataPath, fileName)
        End Function

        ''' <summary>Adds one grid per table of ds (tables with a name prefix when several sets are shown).</summary>
        Protected Sub ShowData(ds As DataSet)
            If ds Is Nothing Then Return
            _shown = True
            For Each table As DataTable In ds.Tables
                ' Rows are added with Add Row: Mono's grid throws when a row typed into its new-row line is committed.
                Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = table, .ReadOnly = Not _editable,
                                                   .AllowUserToAddRows = False, .AllowUserToDeleteRows = _editable}
                Dim page As New TabPage(table.TableName)
                page.Controls.Add(grid)
                _tabs.TabPages.Add(page)
            Next
            If _tabs.TabPages.Count = 0 Then SetStatus("The configuration holds no tables.")
        End Sub

        ''' <summary>Shows a list of objects, one row per item and one column per public property.</summary>
        Protected Sub ShowList(caption As String, items As IList)
            If items Is Nothing Then Return
            _shown = True
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = items, .ReadOnly = True,
                                               .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
            Dim page As New TabPage(caption)
            page.Controls.Add(grid)
            _tabs.TabPages.Add(page)
        End Sub

        ''' <summary>
        ''' Makes the grids editable and offers Save, which writes each registered DataSet to its
        ''' file in DataPath and then calls saved.
        ''' </summary>
        Protected Sub AddSave(saved As Action)
            _editable = True
            AddButton("Add Row", Sub() If _tabs.SelectedTab IsNot Nothing Then _tabs.SelectedTab.Controls.OfType(Of DataGridView).Single.DataSource.Rows.Add())
            AddButton("Save", Sub()
                                  Try
                                      For Each page As TabPage In _tabs.TabPages
                                          For Each grid In page.Controls.OfType(Of DataGridView)
                                              grid.EndEdit()
                                              If grid.DataSource IsNot Nothing Then BindingContext(grid.DataSource).EndCurrentEdit()
                                          Next
                                      Next
                                      For Each entry In _saved
                                          If entry.Key Is Nothing Then Continue For
                                          entry.Key.WriteXml(DataFile(entry.Value))
                                      Next
                                      SetStatus("Saved " & Now.ToString("T") & ".")
                                  Catch ex As Exception
                                      SetStatus("Could not save: " & ex.Message)
                                      Return
                                  End Try
                                  saved()
                              End Sub)
        End Sub

        ''' <summary>Registers ds to be written as fileName in DataPath by Save, and shows it.</summary>
        Protected Sub ShowSavedData(ds As DataSet, fileName As String)
            _saved.RemoveAll(Function(entry) entry.Value = fileName)
            _saved.Add(New KeyValuePair(Of DataSet, String)(ds, fileName))
            ShowData(ds)
        End Sub

        ''' <summary>When no data was given, shows the editor's file from DataPath (if there is one).</summary>
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If _shown OrElse String.IsNullOrEmpty(_fileName) Then Return
            Dim file As String = DataFile(_fileName)
            If file = "" Then Return
            If Not IO.File.Exists(file) Then
                SetStatus(_fileName & " does not exist in " & DataPath & ".")
                Return
            End If
            Try
                Dim ds As New DataSet
                ds.ReadXml(file)
                If _editable Then ShowSavedData(ds, _fileName) Else ShowData(ds)
                SetStatus(file)
            Catch ex As Exception
                SetStatus("Could not read " & file & ": " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
