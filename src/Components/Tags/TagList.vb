Namespace Components.Tags

    ''' <summary>
    ''' All tag groups of the engine (or of one PLC), with lookups of tags by full name
    ''' ("TAGGROUP::group::TAG::name") or by group and tag name.
    ''' </summary>
    <Serializable>
    Public Class TagList

        ''' <summary>
        ''' Raised when AddOrUpdateIfNew has added a tag (or its group) at run time, so the
        ''' configuration can be saved.
        ''' </summary>
        <NonSerialized>
        Public Event TaglistSaveRequestEvent()

        Public Property TagGroups As New TagGroupCollection

        ''' <summary>The group of this name, or Nothing.</summary>
        Default Public ReadOnly Property Item(groupName As String) As TagGroup
            Get
                Return TagGroups(groupName)
            End Get
        End Property

        Public Function Add(group As TagGroup) As Integer
            Return TagGroups.Add(group)
        End Function

        ''' <summary>
        ''' The tag with this full name ("TAGGROUP::group::TAG::name", keywords in any case), or
        ''' Nothing.
        ''' </summary>
        Public Function Tag(fullName As String) As Tag
            If fullName Is Nothing Then Return Nothing
            Dim groupStart As Integer = fullName.IndexOf("TAGGROUP::", StringComparison.OrdinalIgnoreCase)
            If groupStart < 0 Then Return Nothing
            groupStart += "TAGGROUP::".Length
            Dim tagStart As Integer = fullName.IndexOf("::TAG::", groupStart, StringComparison.OrdinalIgnoreCase)
            If tagStart < 0 Then Return Nothing
            Return Tag(fullName.Substring(groupStart, tagStart - groupStart), fullName.Substring(tagStart + "::TAG::".Length))
        End Function

        Public Function Tag(groupName As String, tagName As String) As Tag
            Dim group As TagGroup = TagGroups(groupName)
            If group Is Nothing Then Return Nothing
            Return group.Tags.Get(tagName)
        End Function

        ''' <summary>
        ''' Adds the tag to the group its GroupName names (creating an unpolled group with no
        ''' source if there is none) or, if a tag of that full name exists, gives that tag the new
        ''' tag's value when it differs.
        ''' </summary>
        Public Sub AddOrUpdateIfNew(newTag As Tag)
            Dim existing As Tag = Tag(newTag.GroupName, newTag.Name)
            If existing IsNot Nothing Then
                If Not Object.Equals(existing.Value, newTag.Value) Then existing.Value = newTag.Value
                Exit Sub
            End If
            Dim group As TagGroup = TagGroups(newTag.GroupName)
            If group Is Nothing Then
                group = New TagGroup(newTag.GroupName, "N/A", -1, "")
                TagGroups.Add(group)
            End If
            group.Tags.Add(newTag)
            RaiseEvent TaglistSaveRequestEvent()
        End Sub

    End Class

End Namespace
