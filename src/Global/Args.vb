Namespace [Global]

    ''' <summary>
    ''' The program's command-line arguments as KEY -> value. An argument is written /KEY:value,
    ''' /KEY=value, -KEY:value or KEY=value; a bare /KEY is a flag with an empty value. Keys are
    ''' compared without regard to case, and a later argument with the same key wins.
    ''' Examples: /LISTENPORT:19400 /VERBOSELOGS /NOLOCALUPDATE /CONFIGURATIONDATAPATH:/srv/config
    ''' </summary>
    Public NotInheritable Class Args

        Private Shared _mappings As Dictionary(Of String, String)
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Mappings As Dictionary(Of String, String)
            Get
                SyncLock _lock
                    If _mappings Is Nothing Then
                        ' The first element is the program itself.
                        _mappings = Parse(Environment.GetCommandLineArgs().Skip(1))
                    End If
                    Return _mappings
                End SyncLock
            End Get
        End Property

        Private Shared Function Parse(arguments As IEnumerable(Of String)) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each argument As String In arguments
                If String.IsNullOrWhiteSpace(argument) Then Continue For
                Dim text As String = argument.Trim()
                Dim hadPrefix As Boolean = text.StartsWith("/") OrElse text.StartsWith("-")
                text = text.TrimStart("/"c, "-"c)
                ' The key ends at the first ':' or '=', so a value may itself hold either
                ' (C:\Data, a=b).
                Dim separator As Integer = text.IndexOfAny({":"c, "="c})
                Dim key As String
                Dim value As String
                If separator < 0 Then
                    ' A word without a prefix or a separator is not a mapping.
                    If Not hadPrefix Then Continue For
                    key = text
                    value = ""
                Else
                    key = text.Substring(0, separator)
                    value = text.Substring(separator + 1)
                End If
                key = key.Trim().ToUpperInvariant()
                If key.Length = 0 Then Continue For
                result(key) = value
            Next
            Return result
        End Function

    End Class

End Namespace
