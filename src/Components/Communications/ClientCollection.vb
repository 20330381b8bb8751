Namespace Components.Communications

    ''' <summary>
    ''' The connected clients. Safe to use from several threads: enumerating works on a copy, and
    ''' an index past the end (the list may shrink meanwhile) gives Nothing.
    ''' </summary>
    Public Class ClientCollection
        Implements IEnumerable(Of Client)

        Private ReadOnly _clients As New List(Of Client)

        Public Sub Add(newClient As Client)
            SyncLock _clients
                _clients.Add(newClient)
            End SyncLock
        End Sub

        Public Sub Remove(oldClient As Client)
            SyncLock _clients
                _clients.Remove(oldClient)
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _clients
                    Return _clients.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Client
            Get
                SyncLock _clients
                    If index < 0 OrElse index >= _clients.Count Then Return Nothing
                    Return _clients(index)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The clients connected at this moment.
        ''' </summary>
        Public Function Snapshot() As List(Of Client)
            SyncLock _clients
                Return New List(Of Client)(_clients)
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Client) Implements IEnumerable(Of Client).GetEnumerator
            Return Snapshot().GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
