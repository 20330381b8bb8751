' Stand-in for the maker's GaldeRix ABS bridge library (not available): the CAN adapter it drives is not attached here, so the bridge never opens.
Namespace Global.DataservCustomizations.GaldeRix

    Public Class AbsResponseArgs
        Inherits EventArgs

        Public Sub New(responseBuffer As Byte())
            Me.ResponseBuffer = responseBuffer
        End Sub

        Public ReadOnly Property ResponseBuffer As Byte()
    End Class

    ''' <summary>
    ''' Link to the ABS unit: commands come from CommandTag, results go to ResultTag through
    ''' WriteSpecificTag, and replies arrive through OnMessageReceived.
    ''' </summary>
    Public NotInheritable Class AbsBridge

        Private Sub New()
        End Sub

        Public Shared Property Tags As Global.AlveZa.Components.Tags.TagList
        Public Shared Property BeltadorLog As Object
        Public Shared Property WriteSpecificTag As Func(Of Global.AlveZa.Components.Tags.Tag, Integer)
        Public Shared Property CommandTag As String = ""
        Public Shared Property ResultTag As String = ""
        Public Shared Property Open As Boolean
        ''' <summary>
        ''' The last negative-response code handed in by ErrorReceived.
        ''' </summary>
        Public Shared Property LastErrorCode As Byte

        Public Shared Event OnMessageReceived(obj As Object, args As AbsResponseArgs)

        ''' <summary>
        ''' Looks for the CAN adapter; none is attached here, so the bridge stays closed.
        ''' </summary>
        Public Shared Function OpenConnection() As Boolean
            Open = False
            Return Open
        End Function

        ''' <summary>
        ''' Leaves the unit's diagnostic session; with no open connection there is nothing to leave.
        ''' </summary>
        Public Shared Sub ExitDiagnosticMode()
            If Not Open Then Return
            Open = False
        End Sub

        Public Shared Sub ErrorReceived(code As Byte)
            LastErrorCode = code
        End Sub
    End Class

    ''' <summary>
    ''' Open marks whether the RP1210 side of the gateway currently has traffic.
    ''' </summary>
    Public NotInheritable Class BoschBridge

        Private Sub New()
        End Sub

        Public Shared Property Open As Boolean
    End Class

    Public NotInheritable Class Tools

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The service byte of the last command sent to the unit (0 while nothing was sent).
        ''' </summary>
        Public Shared Property LastCommand As Byte

        Public Shared Function GetHexStringFromBytes(bytes As Byte()) As String
            Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
        End Function
    End Class

End Namespace
