' Stand-in for the ParallelExtensionsExtras task helpers (not served here): TaskEx hands on to System.Threading.Tasks.Task.
Namespace Global.ParallelExtensionsExtras

    Public NotInheritable Class TaskEx

        Private Sub New()
        End Sub

        Public Shared Function Run(action As Action) As Task
            Return Task.Run(action)
        End Function

        Public Shared Function Run(Of TResult)(work As Func(Of TResult)) As Task(Of TResult)
            Return Task.Run(work)
        End Function
    End Class

End Namespace
