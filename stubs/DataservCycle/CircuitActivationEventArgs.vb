' Stand-in for the maker's DataservData library (not available): what plugins are told of a circuit's completion.
Namespace Global.DataservData

    ''' <summary>A circuit that completed: the circuit, its cycle's name and its Circuit table id.</summary>
    <Serializable>
    Public Class CircuitActivationEventArgs
        Inherits EventArgs

        Public ReadOnly Property Circuit As DataservCycle.Circuit
        Public ReadOnly Property CycleName As String
        Public ReadOnly Property CircuitID As Long

        Public Sub New(circuit As DataservCycle.Circuit)
            Me.Circuit = circuit
            If circuit IsNot Nothing Then
                CycleName = circuit.Cycle
                CircuitID = circuit.CircuitID
            End If
        End Sub
    End Class

End Namespace
