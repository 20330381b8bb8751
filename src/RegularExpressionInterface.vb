' Exposes the shared RegularExpression.Parse through IRegularExpression, passing the value and
' default result straight through.
Imports AlveZa.Interfaces

Friend Class RegularExpressionInterface
    Implements IRegularExpression

    Public Function Parse(value As String, Optional defaultResult As Object = Nothing) As Object Implements IRegularExpression.Parse
        Return RegularExpression.Parse(value, defaultResult)
    End Function

End Class
