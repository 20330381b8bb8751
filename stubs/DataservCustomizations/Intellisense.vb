' Stand-in for the maker's DataservCustomizations library (not available): the result codes of the MES interface calls.
Namespace Global.DataservCustomizations

    ''' <summary>Result codes of the MES interface calls; every other code names a failure.</summary>
    Public NotInheritable Class Intellisense

        ''' <summary>The call succeeded (callers test the result against 1).</summary>
        Public Const DONE As Integer = 1

        Private Sub New()
        End Sub
    End Class

End Namespace
