' Stand-in for the maker's DataservAnalytics library (not available): usage events counted locally; nothing is sent anywhere.
Namespace Global.DataservAnalytics

    ''' <summary>Counts usage events in memory for this run. No network is used and nothing is stored.</summary>
    Public NotInheritable Class Analytics
        Private Shared ReadOnly _instance As New Analytics
        Private ReadOnly _counts As New Dictionary(Of String, Integer)

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As Analytics
            Get
                Return _instance
            End Get
        End Property

        Private _started As Boolean

        ''' <summary>Begins counting; the key is not used, as nothing leaves this process.</summary>
        Public Sub Start(ByVal key As String)
            _started = True
        End Sub

        Public Sub [Event](ByVal category As String, ByVal action As String, ByVal label As String)
            If Not _started Then Return
            Dim k = category & "/" & action
            SyncLock _counts
                Dim n As Integer
                _counts.TryGetValue(k, n)
                _counts(k) = n + 1
            End SyncLock
        End Sub
    End Class

End Namespace
