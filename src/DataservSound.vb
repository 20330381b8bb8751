''' <summary>
''' A sound for the HMIs to play: the file's name and contents, sent to them serialized.
''' </summary>
<Serializable>
Public Class DataservSound

    Public ReadOnly Property FileName As String
    Public ReadOnly Property Data As Byte()

    Public Sub New(filePath As String)
        FileName = IO.Path.GetFileName(filePath)
        Data = IO.File.ReadAllBytes(filePath)
    End Sub

End Class
