' Stand-in for the maker's AMS (manufacturing execution system) client for the Drarivia Texas
' customization: there is no AMS host here, so every call answers as an unreachable host does.
Namespace Global.DataservCustomizations.Drarivia.Texas

    Public NotInheritable Class AmsTools

        ''' <summary>Milliseconds a call waits for the host.</summary>
        Public Shared Property DefaultTimeout As Integer = 5000

        Private Const Unreachable As String = "AMS host is not reachable"

        Private Sub New()
        End Sub

        ''' <summary>0, "API execution failed": the host did not answer.</summary>
        Public Shared Function IsOKToTest(server As String, application As String, serial As String, key As String, product As String) As Task(Of Integer)
            Return Task.FromResult(0)
        End Function

        ''' <summary>Nothing: the host did not answer.</summary>
        Public Shared Function IsOKToTestDetailed(server As String, application As String, serial As String, key As String, product As String) As Task(Of Object)
            Return Task.FromResult(Of Object)(Nothing)
        End Function

        Public Shared Function GetRecipeData(server As String, application As String, serial As String, model As String, revision As String, key As String, version As String, product As String) As Task(Of Dictionary(Of String, String))
            Return Task.FromResult(Of Dictionary(Of String, String))(Nothing)
        End Function

        ''' <summary>The failure code and its text.</summary>
        Public Shared Function GetRecipeFailure(server As String, application As String, serial As String, model As String, revision As String, key As String, version As String, product As String) As Task(Of String())
            Return Task.FromResult({"0", Unreachable & ": " & server})
        End Function

        Public Shared Function SaveTestResult(host As String, testerId As String, serial As String, stationId As String, operatorId As String, values As Dictionary(Of String, String), code As String) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Shared Function SaveTestCode(host As String, testerId As String, serial As String, stationId As String, operatorId As String, values As Dictionary(Of String, String), code As String) As Task(Of String)
            Return Task.FromResult(Unreachable & ": " & host)
        End Function

    End Class

End Namespace
