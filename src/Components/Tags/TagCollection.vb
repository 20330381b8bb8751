Namespace Components.Tags

    ''' <summary>
    ''' Tags in the order they were added, found by position or by name (names compare
    ''' case-insensitively). Adding a tag whose full name is already present replaces that tag in
    ''' its place. Safe to use from several threads: Values and enumeration work on a copy, and a
    ''' missing name or position gives Nothing.
    ''' </summary>
    <Serializable>
    Public Class TagCollection
        Implements IEnumerable(Of Tag)

        Private ReadOnly _tags As New List(Of Tag)
        Private ReadOnly _byFullName As New Dictionary(Of String, Tag)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _byName As New Dictionary(Of String, Tag)(StringComparer.OrdinalIgnoreCase)

        Public Function Add(newTag As Tag) As Integer
            SyncLock _tags
                Dim existing As Tag = Nothing
                If _byFullName.TryGetValue(newTag.FullName, existing) Then
                    Dim index As Integer = _tags.IndexOf(existing)
                    _tags(index) = newTag
                    _byFullName(newTag.FullName) = newTag
                    If _byName(newTag.Name) Is existing Then _byName(newTag.Name) = newTag
                    Return index
                End If
                _tags.Add(newTag)
                _byFullName(newTag.FullName) = newTag
                If Not _byName.ContainsKey(newTag.Name) Then _byName(newTag.Name) = newTag
                Return _tags.Count - 1
            End SyncLock
        End Function

        ''' <summary>
        ''' The tag of this name (a String) or at this position (a number).
        ''' </summary>
        Public Function [Get](key As Object) As Tag
            If key Is Nothing Then Return Nothing
            If TypeOf key Is String Then Return Item(CStr(key))
            Return Item(CInt(key))
        End Function

        Default Public ReadOnly Property Item(index As Integer) As Tag
            Get
                SyncLock _tags
                    If index < 0 OrElse index >= _tags.Count Then Return Nothing
                    Return _tags(index)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The tag of this name; where tags of several groups are collected, the first one added
        ''' of that name, or the one of this full name.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Tag
            Get
                If name Is Nothing Then Return Nothing
                SyncLock _tags
                    Dim found As Tag = Nothing
                    If Not _byName.TryGetValue(name, found) Then _byFullName.TryGetValue(name, found)
                    Return found
                End SyncLock
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Item(name) IsNot Nothing
        End Function

        ''' <summary>
        ''' Removes the tag that Item(name) gives.
        ''' </summary>
        Public Sub Remove(name As String)
            SyncLock _tags
                Dim existing As Tag = Item(name)
                If existing Is Nothing Then Exit Sub
                _tags.Remove(existing)
                _byFullName.Remove(existing.FullName)
                If _byName(existing.Name) Is existing Then
                    _byName.Remove(existing.Name)
                    Dim sameName As Tag = _tags.Find(Function(t) String.Equals(t.Name, existing.Name, StringComparison.OrdinalIgnoreCase))
                    If sameName IsNot Nothing Then _byName(sameName.Name) = sameName
                End If
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _tags
                    Return _tags.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>The tags at this moment, in order.</summary>
        Public ReadOnly Property Values As List(Of Tag)
            Get
                SyncLock _tags
                    Return New List(Of Tag)(_tags)
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Tag) Implements IEnumerable(Of Tag).GetEnumerator
            Return Values.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
