Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Extracts a backup zip (such as the engine's GetBackup or periodic backups make: Config\, Log\,
''' Files\...) into a folder. Entry names written with "\" become folders on any system, and no
''' entry is written outside the chosen folder.
''' </summary>
Public Class BackupZipHandler
    Inherits Form

    ''' <summary>
    ''' txtZip and txtFolder are read as they stand when Extract is clicked, so a path typed by hand
    ''' works as well as one chosen with Browse.
    ''' </summary>
    Private ReadOnly txtZip As New TextBox With {.Location = New Point(110, 12), .Width = 360}
    Private ReadOnly txtFolder As New TextBox With {.Location = New Point(110, 42), .Width = 360}
    ''' <summary>
    ''' Shows the outcome of the last Extract click: the file count on success, or the exception
    ''' message on failure.
    ''' </summary>
    Private ReadOnly lblStatus As New Label With {.Location = New Point(12, 108), .Size = New Size(540, 40)}

    Public Sub New()
        Text = "Extract Backup"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        ClientSize = New Size(564, 156)

        Dim btnZip As New Button With {.Text = "Browse...", .Location = New Point(478, 10), .Width = 75}
        Dim btnFolder As New Button With {.Text = "Browse...", .Location = New Point(478, 40), .Width = 75}
        Dim btnExtract As New Button With {.Text = "Extract", .Location = New Point(478, 74), .Width = 75}
        AddHandler btnZip.Click, AddressOf BrowseZip
        AddHandler btnFolder.Click, AddressOf BrowseFolder
        AddHandler btnExtract.Click, AddressOf ExtractClicked

        Controls.AddRange(New Control() {New Label With {.Text = "Backup zip", .Location = New Point(12, 15), .AutoSize = True}, txtZip, btnZip,
                                         New Label With {.Text = "Extract to", .Location = New Point(12, 45), .AutoSize = True}, txtFolder, btnFolder,
                                         btnExtract, lblStatus})
        ' Pressing Enter in either text box runs ExtractClicked.
        AcceptButton = btnExtract
    End Sub

    Private Sub BrowseZip(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog With {.Filter = "Zip files|*.zip|All Files|*.*", .Multiselect = False}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            txtZip.Text = dialog.FileName
            ' The backup's own name, beside it, unless a folder was chosen already.
            If txtFolder.Text = "" Then txtFolder.Text = Path.Combine(Path.GetDirectoryName(dialog.FileName), Path.GetFileNameWithoutExtension(dialog.FileName))
        End Using
    End Sub

    Private Sub BrowseFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog
            ' Only an existing folder becomes the dialog's starting path, because the folder
            ' proposed by BrowseZip is not created until Extract runs.
            If txtFolder.Text <> "" AndAlso Directory.Exists(txtFolder.Text) Then dialog.SelectedPath = txtFolder.Text
            If dialog.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = dialog.SelectedPath
        End Using
    End Sub

    Private Sub ExtractClicked(sender As Object, e As EventArgs)
        Try
            ' Every exception from Extract ends up in the Catch below, so a bad path or entry is
            ' reported in the label instead of ending the form.
            Dim count As Integer = Extract(txtZip.Text, txtFolder.Text)
            lblStatus.Text = count & " file(s) extracted to " & txtFolder.Text & "."
        Catch ex As Exception
            lblStatus.Text = "Could not extract the backup: " & ex.Message
            AllDataservLog.AddLogItem("Could not extract backup '" & txtZip.Text & "'.", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every file of the zip under folder (existing files are replaced) and returns how
    ''' many were written.
    ''' </summary>
    Public Shared Function Extract(zipPath As String, folder As String) As Integer
        ' These checks run before any folder is created, so a missing zip leaves the disk
        ' untouched.
        If String.IsNullOrWhiteSpace(zipPath) OrElse Not File.Exists(zipPath) Then Throw New FileNotFoundException("The backup zip does not exist.", zipPath)
        If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException("No folder to extract to was given.")

        ' A relative folder is resolved against the current directory, and every target below is
        ' compared with this full path.
        Dim root As String = Path.GetFullPath(folder)
        Directory.CreateDirectory(root)
        ' The added separator makes the prefix test exact: with root "C:\out", the target
        ' "C:\outside\x" would match "C:\out" but does not match "C:\out\".
        Dim rootWithSeparator As String = root.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim count As Integer = 0
        Using archive As ZipArchive = ZipFile.OpenRead(zipPath)
            For Each entry As ZipArchiveEntry In archive.Entries
                ' Both separators map to the platform's, so "Config\a.xml" becomes folder Config
                ' and file a.xml on Unix too. Leading separators are stripped so that Path.Combine
                ' does not treat "/Log/x" as an absolute path.
                Dim relative As String = entry.FullName.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar)
                ' An entry made only of separators, such as "/", leaves nothing to write.
                If relative = "" Then Continue For
                ' GetFullPath collapses "..", so "..\x" resolves outside root and fails the test
                ' below. That throw stops the loop, and files already written stay in place.
                Dim target As String = Path.GetFullPath(Path.Combine(root, relative))
                If Not target.StartsWith(rootWithSeparator, StringComparison.Ordinal) Then Throw New IOException("The entry '" & entry.FullName & "' lies outside the folder.")
                ' A name ending in a separator is a directory entry, so its folder is created even
                ' when empty but is not counted.
                If relative.EndsWith(Path.DirectorySeparatorChar) Then
                    Directory.CreateDirectory(target)
                    Continue For
                End If
                ' Parent folders are created here because a zip may list files without entries for
                ' their folders.
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                entry.ExtractToFile(target, True)
                count += 1
            Next
        End Using
        ' Only files are counted; directory entries and skipped names are not.
        Return count
    End Function

End Class
