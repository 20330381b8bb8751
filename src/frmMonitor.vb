''' <summary>
''' Shows live tag values: on load the group list is filled with one item per tag group, and on each
''' timer tick the tags of every selected group are read from a cloned tag list and shown as rows of
''' name, source, value and alias. A change in group selection sets a shared flag, so the next tick
''' clears the tag rows and rebuilds them. Otherwise rows are matched by full name and only their
''' value cell is refreshed. Menu actions work on one selected tag row, either opening a write form
''' for it or copying its full name.
''' </summary>
Public Class frmMonitor
    ''' <summary>
    ''' Starts True so the first tick begins with an empty tag view. Each tick clears it, and any
    ''' group selection change sets it again.
    ''' </summary>
    Dim bWipeAll As Boolean = True

    Private Sub frmMonitor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '-------------------------------------------------------------------------------------------
        'Description        : Add list of groups to groups list view
        'Inputs             : None
        'Outputs            : None
        'Returns            : None
        'Date               : 16-Jan-2013
        For i As Integer = 0 To AllBeltadorTaglist.TagGroups.Count - 1
            Dim tg As Components.Tags.TagGroup = AllBeltadorTaglist.TagGroups(i)

            Dim lvi As ListViewItem = lvGroups.Items.Add(tg.GroupName)
            ' The group is stored on the item, but the tick finds groups by matching the item text
            ' against the cloned list.
            lvi.Tag = tg
        Next
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        '-------------------------------------------------------------------------------------------
        'Description        : Update tags
        'Inputs             : None
        'Outputs            : None
        'Returns            : None
        'Date               : 16-Jan-2013

        Dim bWipeTags As Boolean = False

        If bWipeAll = True Then
            ' Without this, rows of deselected groups would remain, because the loop below only
            ' adds or refreshes rows and never removes them.
            lvTags.Items.Clear()
        End If

        ' Every read in this tick uses tl, not AllBeltadorTaglist.
        Dim tl As Components.Tags.TagList = DirectCast([Global].Functions.Clone(AllBeltadorTaglist), Components.Tags.TagList)

        For Each lvi As ListViewItem In lvGroups.Items

            If lvi.Selected = True Then
                For Each tg As Components.Tags.TagGroup In tl.TagGroups
                    If tg.GroupName = lvi.Text Then
                        For Each t As Components.Tags.Tag In tg.Tags.Values

                            Dim dslvi As ListViewItem = Nothing
                            ' Linear search over the existing rows for each tag, so the cost grows
                            ' with rows times tags. It relies on every row's Tag holding a Tag,
                            ' which is set at the end of each pass.
                            For i As Integer = 0 To lvTags.Items.Count - 1
                                If DirectCast(lvTags.Items(i).Tag, Components.Tags.Tag).FullName = t.FullName Then
                                    dslvi = lvTags.Items(i)
                                    Exit For
                                End If
                            Next

                            If dslvi Is Nothing Then
                                dslvi = lvTags.Items.Add(t.Name)
                                ' Sub-item order is name, source, value, alias, so the value is at
                                ' index 2, which the update branch writes by position.
                                dslvi.SubItems.Add(t.Source)
                                ' A null value, or an exception while reading or formatting it,
                                ' shows "ERR" instead.
                                Try
                                    If t.Value Is Nothing Then
                                        dslvi.SubItems.Add("ERR")
                                    Else
                                        dslvi.SubItems.Add(t.Value.ToString)
                                    End If
                                Catch ex As Exception
                                    dslvi.SubItems.Add("ERR")
                                End Try

                                If String.IsNullOrEmpty(t.Alias) Then
                                    dslvi.SubItems.Add("N/A")
                                Else
                                    dslvi.SubItems.Add(t.Alias)
                                End If

                            Else
                                'The tag already exists
                                Try
                                    If t.Value Is Nothing Then
                                        dslvi.SubItems(2).Text = "ERR"
                                    Else
                                        ' The cell is written only when the text differs, so
                                        ' unchanged values are left as they are.
                                        If dslvi.SubItems(2).Text <> t.Value.ToString Then
                                            dslvi.SubItems(2).Text = t.Value.ToString
                                        End If
                                    End If
                                Catch ex As Exception
                                    dslvi.SubItems(2).Text = "ERR"
                                End Try

                            End If

                            ' Points the row at this tick's copy so the menu actions use the
                            ' latest tag object.
                            dslvi.Tag = t

                        Next
                    End If
                Next
            End If
        Next

        bWipeAll = False
    End Sub

    Private Sub lvGroups_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvGroups.ItemSelectionChanged
        ' Fires for both selection and deselection. Either way the view is rebuilt on the next
        ' tick.
        bWipeAll = True
    End Sub

    Private Sub SetValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetValueToolStripMenuItem.Click
        ' Does nothing unless exactly one row is selected.
        If lvTags.SelectedItems.Count = 1 Then
            Dim sst As New BeltadorPLC.WriteSingleTag
            sst.MdiParent = Me.MdiParent
            ' Passes "localhost", the listen port as text and the tag's full name to the write
            ' form.
            sst.DisplayForm("localhost", CStr(iListenPort), CType(lvTags.SelectedItems(0).Tag, Components.Tags.Tag).FullName, Nothing)
        End If
    End Sub

    Private Sub FullNameCopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FullPathCopyToolStripMenuItem.Click
        If lvTags.SelectedItems.Count = 1 Then
            Dim t As Components.Tags.Tag = CType(lvTags.SelectedItems(0).Tag, Components.Tags.Tag)
            Dim sFullName As String = t.FullName
            Clipboard.SetText(sFullName)
        End If
    End Sub
End Class
