' A text box that suggests the engine's tag names as the user types.
Namespace Controls

    Public Class AutoFillTextBox
        Inherits TextBox

        ''' <summary>The engine's tags, shared by every AutoFillTextBox.</summary>
        Public Shared Property DataservTags As Global.AlveZa.Components.Tags.TagList

        Public Sub New()
            AutoCompleteMode = AutoCompleteMode.SuggestAppend
            AutoCompleteSource = AutoCompleteSource.CustomSource
        End Sub

        ''' <summary>Takes the current full tag names ("TAGGROUP::group::TAG::name") as suggestions.</summary>
        Protected Overrides Sub OnEnter(e As EventArgs)
            Dim names As New AutoCompleteStringCollection
            If DataservTags IsNot Nothing Then
                For Each group In DataservTags.TagGroups
                    For Each t In group.Tags
                        names.Add(t.FullName)
                    Next
                Next
            End If
            AutoCompleteCustomSource = names
            MyBase.OnEnter(e)
        End Sub
    End Class

End Namespace
