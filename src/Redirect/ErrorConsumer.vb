Namespace Redirect

    ''' <summary>
    ''' Hands each consumed error to every subscribed listener. An error consumed while nobody
    ''' listens is kept (the last 100) and delivered to the first listener that subscribes.
    ''' </summary>
    Public NotInheritable Class ErrorConsumer

        Private Shared ReadOnly _listeners As New List(Of IRedirectListener)
        Private Shared ReadOnly _undelivered As New List(Of DirectedError)

        Private Sub New()
        End Sub

        Public Shared Sub Subscribe(listener As IRedirectListener)
            Dim waiting As List(Of DirectedError)
            SyncLock _listeners
                If _listeners.Contains(listener) Then Exit Sub
                _listeners.Add(listener)
                waiting = New List(Of DirectedError)(_undelivered)
                _undelivered.Clear()
            End SyncLock
            For Each directedError In waiting
                listener.ErrorReceived(directedError)
            Next
        End Sub

        Public Shared Sub Consume(directedError As DirectedError)
            Dim listeners As List(Of IRedirectListener)
            SyncLock _listeners
                If _listeners.Count = 0 Then
                    _undelivered.Add(directedError)
                    If _undelivered.Count > 100 Then _undelivered.RemoveAt(0)
                    Exit Sub
                End If
                listeners = New List(Of IRedirectListener)(_listeners)
            End SyncLock
            For Each listener In listeners
                Try
                    listener.ErrorReceived(directedError)
                Catch ex As Exception
                    ' One failing listener must not keep the error from the others.
                End Try
            Next
        End Sub

    End Class

End Namespace
