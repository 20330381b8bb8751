''' <summary>
''' Declares an empty public class with no members, so it holds no state and runs nothing.
''' </summary>
Public Class modFixes

End Class
