''' <summary>
''' Control streams in scan item sources: "VAR,Display" asks the operator for a runtime value;
''' several commands are separated by ";". A source that is not a control stream holds none.
''' </summary>
Public Module parSTRM

    Public Function ParseControlStream(source As String) As List(Of String)
        Dim commands As New List(Of String)
        If String.IsNullOrWhiteSpace(source) OrElse Not source.TrimStart.StartsWith("VAR", StringComparison.OrdinalIgnoreCase) Then Return commands
        For Each command As String In source.Split(";"c)
            If command.Trim <> "" Then commands.Add(command.Trim)
        Next
        Return commands
    End Function

End Module
