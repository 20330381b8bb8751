Imports System.IO
Imports System.Threading

Namespace Global.DataservLog

    ''' <summary>
    ''' The engine's log (one per process, from GetInstance). Items are kept in memory for the log
    ''' window (the most recent 1000) and written to a file per day,
    ''' Log/yyyy-MM-dd.log under the configuration data path, every few seconds and on
    ''' ForceWriteLogFile. A failure to write the file raises LogHandler.
    ''' </summary>
    Public Class Log

        Private Const MaxItemsInMemory As Integer = 1000
        Private Const WriteIntervalMs As Integer = 2000

        ''' <summary>Raised with the exception when the log file could not be written.</summary>
        Public Event LogHandler(sender As Object, ex As Exception)

        Private Shared ReadOnly _instanceLock As New Object
        Private Shared _instance As Log

        Private ReadOnly _items As New List(Of LogItem)
        Private ReadOnly _unwritten As New List(Of LogItem)
        Private ReadOnly _lastWritten As New Dictionary(Of String, Date)
        Private ReadOnly _writeLock As New Object
        Private ReadOnly _writeTimer As System.Threading.Timer
        Private _lastWriteFailed As Boolean = False

        Public Shared Function GetInstance() As Log
            SyncLock _instanceLock
                If _instance Is Nothing Then _instance = New Log
                Return _instance
            End SyncLock
        End Function

        Private Sub New()
            _writeTimer = New System.Threading.Timer(Sub(state) WriteLogFile(), Nothing, WriteIntervalMs, WriteIntervalMs)
        End Sub

        ''' <summary>Number of items added since the start (the window uses it to see new ones).</summary>
        Public ReadOnly Property TotalAdded As Long

        ''' <summary>The items kept in memory, oldest first.</summary>
        Public ReadOnly Property Items As List(Of LogItem)
            Get
                SyncLock _items
                    Return New List(Of LogItem)(_items)
                End SyncLock
            End Get
        End Property

        Public Sub AddLogItem(message As String, eventType As LogItem.DataservEvents, Optional level As LogLevel = LogLevel.Info)
            Add(New LogItem(message, eventType, "", "", level), 0)
        End Sub

        Public Sub AddLogItem(message As String, eventType As LogItem.DataservEvents, details As String, stackTrace As String, Optional level As LogLevel = LogLevel.Info)
            Add(New LogItem(message, eventType, details, stackTrace, level), 0)
        End Sub

        ''' <summary>
        ''' Adds the item unless the same message with the same event was added less than
        ''' repeatIntervalMs milliseconds ago (for messages logged on every pass of a loop).
        ''' </summary>
        Public Sub AddLogItem(message As String, eventType As LogItem.DataservEvents, repeatIntervalMs As Integer, level As LogLevel)
            Add(New LogItem(message, eventType, "", "", level), repeatIntervalMs)
        End Sub

        Public Sub AddLogItem(message As String, eventType As LogItem.DataservEvents, details As String, stackTrace As String, repeatIntervalMs As Integer, level As LogLevel)
            Add(New LogItem(message, eventType, details, stackTrace, level), repeatIntervalMs)
        End Sub

        Private Sub Add(item As LogItem, repeatIntervalMs As Integer)
            If repeatIntervalMs > 0 Then
                Dim key As String = item.EventType.ToString & vbTab & item.Message
                SyncLock _lastWritten
                    Dim last As Date
                    If _lastWritten.TryGetValue(key, last) AndAlso (item.TimeStamp - last).TotalMilliseconds < repeatIntervalMs Then Exit Sub
                    If _lastWritten.Count > 10000 Then _lastWritten.Clear()
                    _lastWritten(key) = item.TimeStamp
                End SyncLock
            End If
            SyncLock _items
                _items.Add(item)
                If _items.Count > MaxItemsInMemory Then _items.RemoveRange(0, _items.Count - MaxItemsInMemory)
                _TotalAdded += 1
            End SyncLock
            SyncLock _unwritten
                _unwritten.Add(item)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Notes the progress of a pass that clears a stalled start (for example the loop that
        ''' resets all cycles): while clearing is True the message is logged as a checkpoint.
        ''' </summary>
        Public Sub StartupStallClear(clearing As Boolean, message As String)
            If clearing Then AddLogItem(message, LogItem.DataservEvents.Checkpoint, LogLevel.Debug)
        End Sub

        ''' <summary>
        ''' Writes the items not yet in the log file now.
        ''' </summary>
        Public Sub ForceWriteLogFile()
            WriteLogFile()
        End Sub

        ''' <summary>
        ''' The folder of the log files: Log under the configuration data path, or under the
        ''' program's folder while no configuration path is known.
        ''' </summary>
        Private Shared Function LogFolder() As String
            Dim root As String = ""
            Try
                root = Global.AlveZa.[Global].Configuration.ConfigurationDataPath
            Catch ex As Exception
            End Try
            If String.IsNullOrWhiteSpace(root) Then root = AppDomain.CurrentDomain.BaseDirectory
            Return Path.Combine(root, "Log")
        End Function

        Private Sub WriteLogFile()
            SyncLock _writeLock
                Dim batch As List(Of LogItem)
                SyncLock _unwritten
                    If _unwritten.Count = 0 Then Exit Sub
                    batch = New List(Of LogItem)(_unwritten)
                    _unwritten.Clear()
                End SyncLock
                Try
                    Dim folder As String = LogFolder()
                    Directory.CreateDirectory(folder)
                    For Each day In batch.GroupBy(Function(i) i.TimeStamp.Date)
                        File.AppendAllLines(Path.Combine(folder, day.Key.ToString("yyyy-MM-dd") & ".log"), day.Select(Function(i) i.ToString))
                    Next
                    _lastWriteFailed = False
                Catch ex As Exception
                    ' The batch is kept for the next attempt, ahead of anything added meanwhile.
                    SyncLock _unwritten
                        _unwritten.InsertRange(0, batch)
                        If _unwritten.Count > MaxItemsInMemory * 10 Then _unwritten.RemoveRange(0, _unwritten.Count - MaxItemsInMemory * 10)
                    End SyncLock
                    ' Raised once per run of failures, not on every retry.
                    If Not _lastWriteFailed Then
                        _lastWriteFailed = True
                        RaiseEvent LogHandler(Me, ex)
                    End If
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
