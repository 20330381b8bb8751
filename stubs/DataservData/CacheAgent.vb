' Stand-in for the maker's DataservData library (not available): the output cache agent.
' The program writes each output record as a DataSet file (a DESTINATION row naming the table, and
' the row itself) under <configuration data path>/OutputCache/<table>/. ProcessOutputCache writes
' every such file into its table's database and deletes it. When the database refuses, the file
' stays for the next sweep, unless the table names a local cache table that takes the record
' instead. A file that cannot be read, or names a table that does not exist, is moved to
' OutputCache_Failed/ and the clients are told. AttemptFailureRetry puts the FailedWrite_*.xml
' files (written to the data path when the cache folder could not be written) back into the cache.
Imports DataservLog

Namespace Global.DataservData

    Public Class CacheAgent

        Private Shared ReadOnly _Instance As New CacheAgent
        Private ReadOnly _SweepLock As New Object

        Public Shared Function GetInstance() As CacheAgent
            Return _Instance
        End Function

        Private Shared Function DataPath() As String
            Dim root As String = Global.AlveZa.[Global].Configuration.ConfigurationDataPath
            If String.IsNullOrEmpty(root) Then root = Environment.CurrentDirectory
            Return root
        End Function

        ''' <summary>Writes every cached output file into its table. bErrorDetected is set when the
        ''' cache itself cannot be swept. fParse is the program's parser; the cached rows are
        ''' already parsed, so it is not needed here. fNotify tells the clients about a file that
        ''' had to be set aside.</summary>
        Public Sub ProcessOutputCache(oLog As Log, colTables As TableCollection, fParse As Func(Of String, Object), ByRef bErrorDetected As Boolean, fNotify As Func(Of String, String))
            SyncLock _SweepLock
                Dim cacheRoot As String = IO.Path.Combine(DataPath(), "OutputCache")
                Try
                    If Not IO.Directory.Exists(cacheRoot) Then Return
                    Dim refused As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each file As String In IO.Directory.GetFiles(cacheRoot, "*.xml", IO.SearchOption.AllDirectories).OrderBy(Function(f) IO.File.GetLastWriteTimeUtc(f))
                        Dim ds As New DataSet
                        Dim target As Table = Nothing
                        Try
                            ds.ReadXml(file)
                            Dim name As String = DestinationName(ds)
                            target = colTables(name)
                            If target Is Nothing Then Throw New InvalidOperationException($"The output table '{name}' is not configured.")
                            If target.Database Is Nothing Then Throw New InvalidOperationException($"The output table '{name}' has no database.")
                        Catch ex As Exception
                            SetAside(file, cacheRoot)
                            oLog.AddLogItem($"Output cache file '{file}' could not be processed and was moved to OutputCache_Failed.", LogItem.DataservEvents.OutputCacheProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                            If fNotify IsNot Nothing Then fNotify($"Output data file '{IO.Path.GetFileName(file)}' could not be written: {ex.Message}")
                            Continue For
                        End Try
                        ' Records of a table with processing disabled wait in the cache; after one
                        ' refusal per table and sweep, that table's other files wait too.
                        If target.DisableProcessing OrElse refused.Contains(target.Name) Then Continue For
                        Dim result As String = ""
                        If target.Database.InsertOutputRow(ds, target, result) Then
                            IO.File.Delete(file)
                        ElseIf target.CacheTable IsNot Nothing AndAlso target.CacheTable.Database IsNot Nothing AndAlso target.CacheTable.Database.InsertOutputRow(ds, target.CacheTable, result) Then
                            oLog.AddLogItem($"Output record for '{target.Name}' written to its local cache table '{target.CacheTable.Name}'.", LogItem.DataservEvents.OutputCacheProcessingFailed, result, "", LogLevel.Info)
                            IO.File.Delete(file)
                        Else
                            refused.Add(target.Name)
                            oLog.AddLogItem($"Output records for '{target.Name}' could not be written; they stay in the output cache.", LogItem.DataservEvents.DatabaseWriteFailed, result, "", LogLevel.Info)
                        End If
                    Next
                Catch ex As Exception
                    bErrorDetected = True
                    oLog.AddLogItem("The output cache could not be swept.", LogItem.DataservEvents.OutputCacheProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try
            End SyncLock
        End Sub

        ''' <summary>Moves FailedWrite_*.xml files from the data path back into the cache folder of
        ''' the table each one names.</summary>
        Public Sub AttemptFailureRetry(oLog As Log, colTables As TableCollection)
            SyncLock _SweepLock
                For Each file As String In IO.Directory.GetFiles(DataPath(), "FailedWrite_*.xml")
                    Try
                        Dim ds As New DataSet
                        ds.ReadXml(file)
                        Dim name As String = DestinationName(ds)
                        If colTables(name) IsNot Nothing Then name = colTables(name).Name
                        Dim folder As String = IO.Path.Combine(DataPath(), "OutputCache", name)
                        IO.Directory.CreateDirectory(folder)
                        IO.File.Move(file, IO.Path.Combine(folder, IO.Path.GetFileName(file).Substring("FailedWrite_".Length)))
                        oLog.AddLogItem($"Output file '{IO.Path.GetFileName(file)}' returned to the output cache of '{name}'.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Catch ex As Exception
                        oLog.AddLogItem($"Output file '{file}' could not be returned to the output cache.", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    End Try
                Next
            End SyncLock
        End Sub

        Private Shared Function DestinationName(ds As DataSet) As String
            If Not ds.Tables.Contains("DESTINATION") OrElse ds.Tables("DESTINATION").Rows.Count = 0 Then Throw New InvalidOperationException("The file has no DESTINATION.")
            Return Table.Text(ds.Tables("DESTINATION").Rows(0), "Name")
        End Function

        Private Shared Sub SetAside(file As String, cacheRoot As String)
            Try
                Dim relative As String = file.Substring(cacheRoot.Length).TrimStart(IO.Path.DirectorySeparatorChar)
                Dim target As String = IO.Path.Combine(cacheRoot & "_Failed", relative)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                If IO.File.Exists(target) Then IO.File.Delete(target)
                IO.File.Move(file, target)
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
