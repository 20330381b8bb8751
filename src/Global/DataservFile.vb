Imports System.IO

Namespace [Global]

    ''' <summary>A file's name and content, as sent to and received from clients (File, PutFile...).</summary>
    <Serializable()>
    Public Class DataServFile
        Implements IDisposable

        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property LastWriteTime As DateTime
        Public Property FileBytes As Byte() = New Byte() {}

        Public Sub New()
        End Sub

        ''' <summary>Reads the file at filePath.</summary>
        Public Sub New(filePath As String)
            Dim info As New FileInfo(filePath)
            Name = info.Name
            FullName = info.FullName
            LastWriteTime = info.LastWriteTime
            ' Shared reading, so a file another process holds open can still be sent.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using ms As New MemoryStream()
                    fs.CopyTo(ms)
                    FileBytes = ms.ToArray()
                End Using
            End Using
        End Sub

        Public ReadOnly Property Length As Long
            Get
                Return If(FileBytes Is Nothing, 0, FileBytes.LongLength)
            End Get
        End Property

        ''' <summary>Releases the content.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            FileBytes = New Byte() {}
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    <Serializable()>
    Public Class DataservFileCollection
        Inherits List(Of DataServFile)
    End Class

    ''' <summary>
    ''' A folder as a client sees it: its details and, when built with its contents, the names of its
    ''' files and its subfolders (one level).
    ''' </summary>
    <Serializable()>
    Public Class DataservDirectoryInfo

        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property Exists As Boolean
        Public Property LastWriteTime As DateTime
        Public Property Files As New List(Of String)
        Public Property Directories As New List(Of DataservDirectoryInfo)

        Public Sub New()
        End Sub

        Public Sub New(folder As String, withContents As Boolean)
            Dim info As New DirectoryInfo(folder)
            Name = info.Name
            FullName = info.FullName
            Exists = info.Exists
            If Not Exists Then Exit Sub
            LastWriteTime = info.LastWriteTime
            If withContents Then
                For Each f As FileInfo In info.GetFiles()
                    Files.Add(f.Name)
                Next
                For Each d As DirectoryInfo In info.GetDirectories()
                    Directories.Add(New DataservDirectoryInfo(d.FullName, False))
                Next
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return FullName
        End Function

    End Class

    ''' <summary>A drive (mount) of this machine as a client sees it.</summary>
    <Serializable()>
    Public Class DataservDrive

        Public Property Name As String = ""
        Public Property DriveType As String = ""
        Public Property IsReady As Boolean
        Public Property VolumeLabel As String = ""
        Public Property DriveFormat As String = ""
        Public Property TotalSize As Long
        Public Property AvailableFreeSpace As Long

        Public Sub New()
        End Sub

        Public Sub New(drive As DriveInfo)
            Name = drive.Name
            DriveType = drive.DriveType.ToString()
            IsReady = drive.IsReady
            If Not IsReady Then Exit Sub
            ' Some mounts refuse one detail or another; the rest are still reported.
            Try : VolumeLabel = drive.VolumeLabel : Catch ex As Exception : End Try
            Try : DriveFormat = drive.DriveFormat : Catch ex As Exception : End Try
            Try : TotalSize = drive.TotalSize : Catch ex As Exception : End Try
            Try : AvailableFreeSpace = drive.AvailableFreeSpace : Catch ex As Exception : End Try
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    <Serializable()>
    Public Class DataservDriveCollection
        Inherits List(Of DataservDrive)
    End Class

End Namespace
