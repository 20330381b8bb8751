Namespace Components.Tags

    ''' <summary>
    ''' Tag groups in the order they were added, found by position or by group name (names
    ''' compare case-insensitively). Adding a group whose name is already present replaces that
    ''' group in its place. Safe to use from several threads: enumeration works on a copy, and a
    ''' missing name or position gives Nothing.
    ''' </summary>
    <Serializable>
    Public Class TagGroupCollection
        Implements IEnumerable(Of TagGroup)

        Private ReadOnly _groups As New List(Of TagGroup)

        Public Function Add(newGroup As TagGroup) As Integer
            SyncLock _groups
                Dim index As Integer = _groups.FindIndex(Function(g) String.Equals(g.GroupName, newGroup.GroupName, StringComparison.OrdinalIgnoreCase))
                If index >= 0 Then
                    _groups(index) = newGroup
                    Return index
                End If
                _groups.Add(newGroup)
                Return _groups.Count - 1
            End SyncLock
        End Function

        Default Public Property Item(index As Integer) As TagGroup
            Get
                SyncLock _groups
                    If index < 0 OrElse index >= _groups.Count Then Return Nothing
                    Return _groups(index)
                End SyncLock
            End Get
            Set(value As TagGroup)
                SyncLock _groups
                    _groups(index) = value
                End SyncLock
            End Set
        End Property

        Default Public ReadOnly Property Item(groupName As String) As TagGroup
            Get
                If groupName Is Nothing Then Return Nothing
                SyncLock _groups
                    Return _groups.Find(Function(g) String.Equals(g.GroupName, groupName, StringComparison.OrdinalIgnoreCase))
                End SyncLock
            End Get
        End Property

        Public Function Contains(group As TagGroup) As Boolean
            SyncLock _groups
                Return _groups.Contains(group)
            End SyncLock
        End Function

        Public Sub RemoveAt(index As Integer)
            SyncLock _groups
                _groups.RemoveAt(index)
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _groups
                    Return _groups.Count
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of TagGroup) Implements IEnumerable(Of TagGroup).GetEnumerator
            SyncLock _groups
                Return New List(Of TagGroup)(_groups).GetEnumerator
            End SyncLock
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
