Namespace GlobalCustomizations

    ''' <summary>
    ''' Customer routines that parse statements reach (DRARIVIACHECKDIGIT).
    ''' </summary>
    Public NotInheritable Class GlobalCustomizations

        Private Const Code39Characters As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The check character of a serial as Code 39 computes it: the sum of the characters'
        ''' values modulo 43. Characters outside the Code 39 set are skipped.
        ''' </summary>
        Public Shared Function GenerateDrariviaCheckDigit(serial As String) As String
            Dim sum As Integer = 0
            For Each c As Char In If(serial, "").ToUpperInvariant
                Dim value As Integer = Code39Characters.IndexOf(c)
                If value >= 0 Then sum += value
            Next
            Return Code39Characters(sum Mod 43).ToString
        End Function

    End Class

End Namespace
