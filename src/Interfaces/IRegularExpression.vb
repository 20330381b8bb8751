Namespace Interfaces

    ''' <summary>
    ''' The engine's expression parser as offered to other parts (RegularExpressionInterface).
    ''' </summary>
    Public Interface IRegularExpression
        Function Parse(value As String, Optional defaultResult As Object = Nothing) As Object
    End Interface

End Namespace
