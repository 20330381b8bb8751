' Lists the tag groups of AllBeltadorTaglist when the form loads, then on every timer tick shows
' the tags of the selected groups with name, source, value and alias columns. Each group row keeps
' its TagGroup in Tag, but the tick handler matches selected rows to groups by text against a
' clone of the tag list. It then either adds tag rows or refreshes their value column. bWipeAll is
' set on load and on any group selection change, and it makes the next tick clear the tag rows
' first.
Imports AlveZa.Components.Tags
Imports AlveZa.[Global].Functions
Imports BeltadorPLC

Public Class frmMonitor
    ''' <summary>
    ''' Starts True so the first tick builds the tag rows from an empty list.
    ''' </summary>
    Private bWipeAll As Boolean = True
    Private Sub frmMonitor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'add the groups
        Dim i As Integer
        ' Each row's text is the GroupName, which the tick handler compares against to find the
        ' group again.
        For i = 0 To AllBeltadorTaglist.TagGroups.Count - 1
            Dim group As TagGroup = AllBeltadorTaglist.TagGroups(i)
            Dim item As ListViewItem = lvGroups.Items.Add(group.GroupName)
            item.Tag = group
        Next
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim bFast As Boolean = False
        If bWipeAll = True Then
            lvTags.Items.Clear()
        End If

        ' The loops below read only this copy, never AllBeltadorTaglist itself.
        Dim ListCopy As TagList = CType(Clone(AllBeltadorTaglist), TagList)

        For Each lv As ListViewItem In lvGroups.Items
            'check if this item is selected
            If lv.Selected Then
                ' Groups are matched by name, so two groups with the same GroupName would both
                ' fill in under one selected row.
                For Each group As TagGroup In ListCopy.TagGroups
                    If group.GroupName = lv.Text Then
                        'look for the tags within
                        For Each t As Tag In group.Tags.Values
                            Dim li As ListViewItem = Nothing
                            Dim i As Integer
                            ' This is a linear search by FullName, so an existing row is reused
                            ' and keeps its position and selection between ticks. For example, 50
                            ' rows and 10 tags can take up to 500 comparisons per tick.
                            For i = 0 To lvTags.Items.Count - 1
                                If CType(lvTags.Items.Item(i).Tag, Tag).FullName = t.FullName Then
                                    li = lvTags.Items(i)
                                    Exit For
                                End If
                            Next

                            If li Is Nothing Then
                                li = lvTags.Items.Add(t.Name)
                                'add the subitems for source and value
                                li.SubItems.Add(t.Source)
                                ' Both a Nothing value and a ToString that throws show "ERR".
                                Try
                                    If t.Value Is Nothing Then
                                        li.SubItems.Add("ERR")
                                    Else
                                        li.SubItems.Add(t.Value.ToString)
                                    End If
                                Catch ex As Exception
                                    li.SubItems.Add("ERR")
                                End Try

                                'the alias
                                If String.IsNullOrEmpty(t.Alias) Then
                                    li.SubItems.Add("N/A")
                                Else
                                    li.SubItems.Add(t.Alias)
                                End If
                            Else
                                'update the value
                                Try
                                    If (t.Value Is Nothing) Then
                                        ' Index 2 is the value column (0 name, 1 source, 2 value,
                                        ' 3 alias). Source and alias are written only when the row
                                        ' is first added.
                                        li.SubItems(2).Text = "ERR"
                                    Else
                                        ' The text is assigned only when it differs, so unchanged
                                        ' values are not rewritten each tick.
                                        If li.SubItems(2).Text <> t.Value.ToString Then
                                            li.SubItems(2).Text = t.Value.ToString
                                        End If
                                    End If
                                Catch ex As Exception
                                    li.SubItems(2).Text = "ERR"
                                End Try
                            End If
                            ' Points the row at this tick's cloned Tag, which the menu handlers
                            ' read FullName from.
                            li.Tag = t
                        Next
                    End If
                Next
            End If
        Next
        ' Rows are only updated from now on until a group selection change sets the flag again.
        bWipeAll = False
    End Sub


    Private Sub lvGroups_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvGroups.ItemSelectionChanged
        bWipeAll = True
    End Sub

    Private Sub SetValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetValueToolStripMenuItem.Click
        If lvTags.SelectedItems.Count = 1 Then
            Dim plcw As New WriteSingleTag
            plcw.MdiParent = Me.MdiParent
            ' Opens the writer as a sibling MDI child, aimed at localhost on iListenPort for the
            ' selected tag's FullName.
            plcw.DisplayForm("localhost", CStr(iListenPort), CType(lvTags.SelectedItems(0).Tag, Tag).FullName, Nothing)
        End If
    End Sub

    Private Sub FullNameCopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FullPathCopyToolStripMenuItem.Click
        If lvTags.SelectedItems.Count = 1 Then
            'get the tag
            Dim t As Tag = CType(lvTags.SelectedItems(0).Tag, Tag)

            Dim sFullName As String = t.FullName
            ' Copies the full tag name, not the displayed short Name.
            Clipboard.SetText(sFullName)
        End If
    End Sub
End Class
