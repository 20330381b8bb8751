Namespace Components.Communications

    ''' <summary>
    ''' The requests the engine is working on. Adding with notify (or NotifyRequestAdded) raises
    ''' RequestAdded, which starts the handling of the request. Each request is also listed on
    ''' its client while it is here. Safe to use from several threads: enumerating works on a
    ''' copy, and an index past the end gives Nothing.
    ''' </summary>
    Public Class RequestCollection
        Implements IEnumerable(Of Request)

        Public Event RequestAdded(sender As Object, req As Request)

        Private ReadOnly _requests As New List(Of Request)

        Public Sub Add(newRequest As Request, notify As Boolean)
            SyncLock _requests
                _requests.Add(newRequest)
            End SyncLock
            If newRequest.Client IsNot Nothing Then
                SyncLock newRequest.Client.Requests
                    newRequest.Client.Requests.Add(newRequest)
                End SyncLock
            End If
            If notify Then NotifyRequestAdded(newRequest)
        End Sub

        Public Sub NotifyRequestAdded(addedRequest As Request)
            RaiseEvent RequestAdded(Me, addedRequest)
        End Sub

        Public Sub Remove(oldRequest As Request)
            If oldRequest Is Nothing Then Exit Sub
            SyncLock _requests
                _requests.Remove(oldRequest)
            End SyncLock
            If oldRequest.Client IsNot Nothing Then
                SyncLock oldRequest.Client.Requests
                    oldRequest.Client.Requests.Remove(oldRequest)
                End SyncLock
            End If
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _requests
                    Return _requests.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Request
            Get
                SyncLock _requests
                    If index < 0 OrElse index >= _requests.Count Then Return Nothing
                    Return _requests(index)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The request with this GUID (as text), or Nothing.
        ''' </summary>
        Public Function ByGUID(guidText As String) As Request
            Return Snapshot().FirstOrDefault(Function(r) String.Equals(r.GUID.ToString, guidText?.Trim, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub ForEach(action As Action(Of Request))
            Snapshot().ForEach(action)
        End Sub

        Private Function Snapshot() As List(Of Request)
            SyncLock _requests
                Return New List(Of Request)(_requests)
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Request) Implements IEnumerable(Of Request).GetEnumerator
            Return Snapshot().GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
