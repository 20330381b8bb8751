''' <summary>
''' Gathers one transfer's bytes until Length arrive; Length is a Byte, capping it at 255.
''' </summary>
Public Class J1939MultiPacket
    Private _PGN As Long
    Private _SequenceID As Byte
    Private _Length As Byte
    Private _Data As List(Of Byte)

    Public Sub New(newPGN As Long, newSequence As Byte, newLength As Byte)
        _PGN = newPGN
        _SequenceID = newSequence
        _Length = newLength
        _Data = New List(Of Byte)
    End Sub

    Public ReadOnly Property PGN() As Long
        Get
            Return _PGN
        End Get
    End Property
    Public ReadOnly Property SequenceID() As Byte
        Get
            Return _SequenceID
        End Get
    End Property
    Public ReadOnly Property Length() As Byte
        Get
            Return _Length
        End Get
    End Property
    Public ReadOnly Property Data() As List(Of Byte)
        Get
            Return _Data
        End Get
    End Property
    Public Function IsComplete()
        Dim Complete As Boolean = False
        'if the byte list count equal or exceeds the length indicated by the initial multi-packet message, then return true
        If _Data IsNot Nothing AndAlso _Data.Count >= _Length Then
            Complete = True
        End If

        Return Complete
    End Function
    ''' <summary>
    ''' Order is unchecked. Skips byte 0, plus byte 1 of the first packet, and keeps at most Length
    ''' bytes: Length 20, 8-byte packets give 6, 13, 20. Always returns False.
    ''' </summary>
    Public Function AppendData(newdata() As Byte)
        Dim VALUE As Boolean = False
        Dim startindex As Integer = 1
        If _Data.Count = 0 Then startindex = 2
        For i = startindex To newdata.Length - 1
            If _Data.Count < _Length Then _Data.Add(newdata(i))
        Next
        ' Passing 255 throws OverflowException under default checking.
        _SequenceID += 1
        Return VALUE
    End Function

End Class
