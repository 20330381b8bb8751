Imports System.IO
Imports System.IO.Compression
Imports AlveZa.Global

Partial Module modPeriodicBackups

    Partial Private Class BackupTask

        ''' <summary>
        ''' Zips the configuration (DataPath: its top-level files with the SCRIPTS and Assets folders)
        ''' into the storage path as &lt;name&gt;_&lt;date&gt;.zip, then deletes the oldest of this
        ''' task's zips beyond the number to keep. Returns True once the new zip is in place.
        ''' </summary>
        Private Function PerformBackup() As Boolean
            Dim configPath As String = If(String.IsNullOrEmpty(DataPath), Configuration.ConfigurationDataPath, DataPath)
            Dim baseName As String = String.Join("_", _sName.Split(Path.GetInvalidFileNameChars()))
            Try
                Directory.CreateDirectory(_sPath)
                ' Built in the temp folder, so a storage path inside the configuration folder never
                ' zips the zip itself.
                Dim tempZip As String = Path.GetTempFileName()
                File.Delete(tempZip)
                Using archive As ZipArchive = ZipFile.Open(tempZip, ZipArchiveMode.Create)
                    AddFilesToZipArchive(archive, configPath, "Config\", False)
                    For Each subFolder In {"SCRIPTS", "Assets"}
                        Dim found As String = Directory.GetDirectories(configPath).FirstOrDefault(Function(d) String.Equals(Path.GetFileName(d), subFolder, StringComparison.OrdinalIgnoreCase))
                        If found IsNot Nothing Then AddFilesToZipArchive(archive, found, "Config\" & Path.GetFileName(found) & "\", True)
                    Next
                End Using
                Dim target As String = Path.Combine(_sPath, $"{baseName}_{SortDate()}.zip")
                If File.Exists(target) Then File.Delete(target)
                File.Move(tempZip, target)

                ' Oldest first beyond the newest _iNumberToKeep (0 or less keeps every zip).
                If _iNumberToKeep > 0 Then
                    Dim zips = New DirectoryInfo(_sPath).GetFiles(baseName & "_*.zip").OrderByDescending(Function(f) f.LastWriteTimeUtc).ToList()
                    For Each oldZip In zips.Skip(_iNumberToKeep)
                        Try : oldZip.Delete() : Catch ex As Exception : End Try
                    Next
                End If
                AllBeltadorLog.AddLogItem($"Periodic backup '{_sName}' written to '{target}'.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Return True
            Catch ex As Exception
                AllBeltadorLog.AddLogItem($"Periodic backup '{_sName}' failed.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                Return False
            End Try
        End Function

    End Class

End Module
