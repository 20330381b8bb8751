' Stand-in for the maker's DataservData library (not available): the data viewer window.
' A plain window over a configuration folder: the left list shows its XML data files, the grid
' shows the tables of the chosen file (read as a DataSet), one table at a time. Read only.
Namespace Global.DataservData

    Public Class DataservDataViewer
        Inherits Form

        Private ReadOnly lstFiles As New ListBox With {.Dock = DockStyle.Left, .Width = 220}
        Private ReadOnly cboTables As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly grdData As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
        Private _Folder As String = ""
        Private _Data As DataSet

        Public Sub New()
            Text = "Data Viewer"
            Width = 900
            Height = 600
            Controls.Add(grdData)
            Controls.Add(cboTables)
            Controls.Add(lstFiles)
            AddHandler lstFiles.SelectedIndexChanged, AddressOf FileChosen
            AddHandler cboTables.SelectedIndexChanged, AddressOf TableChosen
        End Sub

        ''' <summary>Lists the XML files of the folder and shows the window.</summary>
        Public Sub DisplayForm(sFolder As String)
            _Folder = If(sFolder, "")
            Text = "Data Viewer - " & _Folder
            lstFiles.Items.Clear()
            If IO.Directory.Exists(_Folder) Then
                For Each f As String In IO.Directory.GetFiles(_Folder, "*.xml").OrderBy(Function(x) x)
                    lstFiles.Items.Add(IO.Path.GetFileName(f))
                Next
            End If
            Show()
        End Sub

        Private Sub FileChosen(sender As Object, e As EventArgs)
            cboTables.Items.Clear()
            grdData.DataSource = Nothing
            If lstFiles.SelectedItem Is Nothing Then Return
            Try
                _Data = New DataSet
                _Data.ReadXml(IO.Path.Combine(_Folder, CStr(lstFiles.SelectedItem)))
                For Each dt As DataTable In _Data.Tables
                    cboTables.Items.Add(dt.TableName)
                Next
                If cboTables.Items.Count > 0 Then cboTables.SelectedIndex = 0
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Data Viewer", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        Private Sub TableChosen(sender As Object, e As EventArgs)
            If _Data Is Nothing OrElse cboTables.SelectedItem Is Nothing Then Return
            grdData.DataSource = _Data.Tables(CStr(cboTables.SelectedItem))
        End Sub

    End Class

End Namespace
