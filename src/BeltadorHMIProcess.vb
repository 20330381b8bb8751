Imports DataservNeighborhood

Public Class DataservHMIProcessCollection
    Inherits NotifiableCollection(Of DataservHMIProcess)

End Class

''' <summary>
''' Wraps one running operator-panel process.
''' </summary>
Public Class DataservHMIProcess
    Inherits PropertyNotifier


    Dim procProcess As Process

    Public ReadOnly Overrides Property Identity() As String
        Get
            ' A name without an underscore counts as instance "0". The Process must be set first,
            ' or reading this throws.
            If Not procProcess.ProcessName.Contains("_") Then Return "0"
            Dim strTemp As String = procProcess.ProcessName
            If strTemp.ToUpper.Contains("EXE") Then
                'ex: BeltadorHMI_2.exe
                Dim strSplitter() As String = Split(strTemp, "_")
                Dim strSplitter2() As String = Split(strSplitter(1), ".")
                Return strSplitter2(0)

            Else    'Try to handle a later version of the HMI which slightly changed the setup
                Dim strSplitter() As String = Split(strTemp, "_")
                Dim strSplitter2() As String = Split(strSplitter(1), ".")
                ' Returns only the segment after the first underscore, so "BeltadorHMI_2" gives
                ' "2".
                Return strSplitter(1)
            End If
        End Get
    End Property

    Public Property Process() As Process
        Get
            Return procProcess
        End Get
        Set(ByVal value As Process)
            procProcess = value

        End Set
    End Property

    Public Sub New(ByVal P As Process)
        procProcess = P
    End Sub
End Class
