' The module's members that only the console calls.
Partial Public Module modMainProgram

    ''' <summary>
    ''' The expression designer's evaluator: the value of a statement as the engine's parser reads
    ''' it (a tag, a number, a string, or Nothing).
    ''' </summary>
    Public Function ExpressionAcquireValue(statement As String) As Object
        Return RegularExpression.Parse(statement, Nothing)
    End Function

End Module
