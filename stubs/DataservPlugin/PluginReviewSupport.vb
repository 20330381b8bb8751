' Stand-in for the maker's DataservPlugin library (not available): the preparation the plugin review window needs, its folder and the logging of changes to the scripts in it.
Imports System.IO

Namespace Global.DataservPlugin

    ''' <summary>The folder the reviewed plugin scripts are kept in.</summary>
    Public NotInheritable Class PluginTrackingStore
        Private Sub New()
        End Sub

        ''' <summary>Creates the folder when it does not exist yet.</summary>
        Public Shared Sub EnsureInitialized(folder As String)
            If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException("No plugin folder was given.")
            Directory.CreateDirectory(folder)
        End Sub
    End Class

    ''' <summary>Logs every change to the scripts of a watched folder (each folder is watched once).</summary>
    Public NotInheritable Class PluginChangeMonitor
        Private Shared ReadOnly _watchers As New Dictionary(Of String, FileSystemWatcher)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Public Shared Sub Start(folder As String)
            Dim full As String = Path.GetFullPath(folder)
            SyncLock _watchers
                If _watchers.ContainsKey(full) OrElse Not Directory.Exists(full) Then Return
                Dim watcher As New FileSystemWatcher(full) With {.IncludeSubdirectories = True}
                AddHandler watcher.Changed, AddressOf Logged
                AddHandler watcher.Created, AddressOf Logged
                AddHandler watcher.Deleted, AddressOf Logged
                AddHandler watcher.Renamed, AddressOf Logged
                watcher.EnableRaisingEvents = True
                _watchers(full) = watcher
            End SyncLock
        End Sub

        Private Shared Sub Logged(sender As Object, e As FileSystemEventArgs)
            DataservLog.Log.GetInstance.AddLogItem("Plugin script " & e.ChangeType.ToString.ToLowerInvariant & ": " & e.FullPath, DataservLog.LogItem.DataservEvents.FileOperationCompleted, DataservLog.LogLevel.Info)
        End Sub
    End Class

End Namespace
