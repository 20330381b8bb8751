Namespace Components.Tags

    ''' <summary>
    ''' One changed tag in the JSON that TagValueJsonDiff builds: the tag's full name, its value as
    ''' sent, its type number, and (left out when Nothing) its alias and the value's kind
    ''' ("Color" for a packed ARGB value).
    ''' </summary>
    Public Class TagValueDiffEntry
        Public Property FullName As String
        Public Property Value As String
        Public Property Type As Integer
        Public Property [Alias] As String
        Public Property Kind As String
    End Class

End Namespace
