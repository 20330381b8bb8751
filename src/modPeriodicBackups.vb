' Runs configured backups once a day, each on its own schedule. Setting Enabled to True starts
' CheckLoop, which reloads the backup rows into _ActiveTasks, hands each BackupTask to the thread
' pool and arms a one-shot timer for the next midnight. Each BackupTask decides from its own
' execution log file whether a backup is due. After a successful backup it rewrites that file, so
' the next check measures from that run. All of this state is module-wide and shared by the timer
' callbacks.
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Data.OleDb
Imports DataservData
Imports BeltadorGlobal
Imports DataservComponents
Imports System.IO
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports AlveZa.Global

Public Module modPeriodicBackups
    Private _sDataPath As String = "", _dsConfig As DataSet
    Private _bEnabled As Boolean = False
    ''' <summary>
    ''' This token is what every BackupTask passes when it creates its Task.
    ''' </summary>
    Private _CancelationTokenSource As New CancellationTokenSource
    ''' <summary>
    ''' Keyed by BACKUP_GUID, which is also the name of each task's log file.
    ''' </summary>
    Private _ActiveTasks As New Dictionary(Of String, BackupTask)
    Private _CheckTimer As System.Threading.Timer
    Private _SingleExecutionLock As New Object

    ''' <summary>
    ''' This runs once, on first use of the module. _bEnabled starts False, so this call only clears
    ''' any timer; the schedule really starts when Enabled goes from False to True.
    ''' </summary>
    Sub New()
        CheckLoop()
    End Sub

    Public Property DataPath As String
        Get
            Return _sDataPath
        End Get
        Set(value As String)
            _sDataPath = value
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return _bEnabled
        End Get
        Set(value As Boolean)
            ' Only a False-to-True change restarts the loop. Setting False leaves the timer armed;
            ' its next firing sees _bEnabled False and disposes it.
            Dim bRestart As Boolean = False
            If Not _bEnabled AndAlso value Then bRestart = True
            _bEnabled = value
            If bRestart Then CheckLoop()
        End Set
    End Property

    Private Sub CheckLoop()
        If _bEnabled Then
            Try
                ' If the configuration cannot be read, the error is logged and the tasks loaded on
                ' the last good read still run.
                ProcessConfiguration()
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Error while reading periodic backup configuration.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            For Each Task In _ActiveTasks
                Try
                    ' Copied into a local so each lambda captures its own dictionary entry.
                    Dim lTask = Task
                    System.Threading.Tasks.Task.Run(Sub()
                                                        ' This lock serializes the calls to Execute. Execute
                                                        ' only creates and starts the task's own Task, so
                                                        ' the backups themselves run outside this lock.
                                                        SyncLock _SingleExecutionLock
                                                            lTask.Value.Execute()
                                                        End SyncLock
                                                    End Sub)
                Catch ex As Exception
                End Try
            Next
            ' The delay runs to the next midnight. At 22:30, dtCheck is tomorrow 22:30, its Date
            ' is tomorrow 00:00, so the delay is 1.5 hours, or 5,400,000 ms.
            Dim dtNow As DateTime = DateTime.Now
            Dim dtCheck As DateTime = dtNow.AddDays(1)
            Dim tsCheck As TimeSpan = dtCheck.Date - dtNow
            If _CheckTimer Is Nothing Then
                ' A period of -1 makes the timer fire once. Each CheckLoop run therefore
                ' reschedules itself.
                _CheckTimer = New System.Threading.Timer(Sub() CheckLoop(), Nothing, Convert.ToInt32(Math.Floor(tsCheck.TotalMilliseconds)), -1)
            Else
                ' The previous timer is disposed before it is replaced, so only one midnight
                ' callback stays armed.
                _CheckTimer.Dispose()
                _CheckTimer = New System.Threading.Timer(Sub() CheckLoop(), Nothing, Convert.ToInt32(Math.Floor(tsCheck.TotalMilliseconds)), -1)
            End If
        Else
            If _CheckTimer IsNot Nothing Then
                _CheckTimer.Dispose()
                _CheckTimer = Nothing
            End If
        End If
    End Sub

    Private Sub ProcessConfiguration()
        ' _ActiveTasks is cleared only after this read succeeds. A failed read keeps the earlier
        ' task list.
        _dsConfig = ReadDataSet(Files.PERIODICSYSTEMBACKUPS, GetSchema(Files.PERIODICSYSTEMBACKUPS), _sDataPath)
        _ActiveTasks.Clear()
        For Each Row As DataRow In _dsConfig.Tables("Backup").Rows
            Dim newTask As New BackupTask(CStr(Row("BACKUP_GUID")), CStr(Row("BACKUP_NAME")), CStr(Row("BACKUP_STORAGE_PATH")), CInt(Row("PERIOD_DAYS")), CInt(Row("NUMBER_TO_KEEP")))
            ' A repeated BACKUP_GUID makes Add throw. CheckLoop catches it, and only the rows
            ' before the duplicate are kept as tasks.
            _ActiveTasks.Add(newTask.GUID, newTask)
        Next
    End Sub
    Partial Private Class BackupTask
        Private _sGUID As String = ""
        Private _sName As String = ""
        Private _sPath As String = ""
        Private _iPeriodDays As Integer = 0
        Private _iNumberToKeep As Integer = 0
        Private _TaskCancelSource As New CancellationTokenSource
        Private _executionTask As Task
        Private _executionLock As New Object

        ''' <summary>
        ''' Schema for the per-task log file. Table 0 is BackupExecutionLog, and the file is
        ''' expected to hold exactly one row.
        ''' </summary>
        Private Const _logSchema As String = "<xs:schema attributeFormDefault = ""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">
  <xs:element name=""BackupExecution"">
    <xs:complexType>
      <xs:sequence>
        <xs:element name=""BackupExecutionLog"">
          <xs:complexType>
            <xs:sequence>
              <xs:element type = ""xs:string"" name=""GUID""/>
              <xs:element type = ""xs:string"" name=""SystemName""/>
              <xs:element type = ""xs:dateTime"" name=""ExecutionDateTime""/>
              <xs:element type = ""xs:string"" name=""ExecutionStatus""/>
            </xs:sequence>
          </xs:complexType>
        </xs:element>
      </xs:sequence>
    </xs:complexType>
  </xs:element>
</xs:schema>
"
        Public Property GUID As String
            Get
                Return _sGUID
            End Get
            Set(value As String)
                _sGUID = value
            End Set
        End Property

        Public Sub New(sGUID As String, sName As String, sPath As String, iPeriodDays As Integer, iNumberToKeep As Integer)
            Me.GUID = sGUID
            _sName = sName
            _sPath = sPath
            _iPeriodDays = iPeriodDays
            _iNumberToKeep = iNumberToKeep
            ' An empty storage path falls back to the working data directory.
            If String.IsNullOrEmpty(_sPath) Then _sPath = GetWorkingDataDirectory()
        End Sub

        Public Sub Execute()
            If _executionTask IsNot Nothing Then
                If _executionTask.Status > TaskStatus.Running Then
                    _TaskCancelSource.Cancel()
                End If
            End If
            _executionTask = New Task(Sub()
                                          ' TryEnter does not wait. If a run of this task still
                                          ' holds the lock, the new run exits without doing
                                          ' anything.
                                          Dim tLocked As Boolean = Monitor.TryEnter(_executionLock)
                                          If tLocked Then
                                              Try
                                                  'Check to see if a backup is required:
                                                  Dim bBackupRequired = BackupRequired()
                                                  If bBackupRequired Then
                                                      Dim bBackupComplete As Boolean = PerformBackup()
                                                      ' The log is rewritten only on success, with status
                                                      ' "1". After a failure the old log stays, so
                                                      ' BackupRequired keeps reporting the backup as due.
                                                      If bBackupComplete Then
                                                          UpdateLog("1")
                                                      End If
                                                  End If
                                              Catch ex As Exception
                                              Finally
                                                  Monitor.Exit(_executionLock)
                                              End Try
                                          End If
                                      End Sub, _CancelationTokenSource.Token)
            _executionTask.Start()
        End Sub
        ''' <summary>
        ''' Returns True whenever the log cannot show a recent successful run. That covers a missing
        ''' file, a row count other than one, a different GUID or machine name, a status other than
        ''' "1", too many elapsed days, or any exception. A period of 0 days is always due.
        ''' </summary>
        Private Function BackupRequired() As Boolean
            Dim bAnswer As Boolean = False
            Try
                Dim spath As String = Path.Combine(GetWorkingDataDirectory(), "BackupExecutions", $"{GUID}.xml")
                If Not Directory.Exists(Path.GetDirectoryName(spath)) OrElse Not File.Exists(spath) Then
                    'No previous backups have been performed for this configuration:
                    Return True
                End If
                Dim ds As New DataSet
                ds.ReadXmlSchema(New StringReader(_logSchema))
                ds.ReadXml(spath)
                ' ReadXml applied the schema, so table 0 is the BackupExecutionLog table.
                If ds.Tables(0).Rows.Count <> 1 Then
                    'The backup execution log does not hold exactly one entry.
                    Return True
                End If
                ' Comparing the machine name means a data directory copied to another computer
                ' triggers a fresh backup there.
                If Not ds.Tables(0).Rows(0).Item("GUID").Equals(GUID) OrElse Not ds.Tables(0).Rows(0).Item("SystemName").Equals(System.Environment.MachineName) Then
                    'The backup execution log is not for this system or backup configuration.
                    Return True
                End If
                'See if the date has passed for this backup:
                Dim dtLast As Date = ds.Tables(0).Rows(0).Item("ExecutionDateTime")
                ' Whole calendar days since the last run. With a 7-day period, a run made on the
                ' calendar day seven days ago is due.
                Dim iSpan As Double = (DateTime.Now.Date - dtLast.Date).TotalDays
                If Not ds.Tables(0).Rows(0).Item("ExecutionStatus").Equals("1") OrElse iSpan >= _iPeriodDays Then
                    'The backup was either not last successful, or it has exceeded the defined backup period for this task
                    Return True
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Error while checking if backup required.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                Return True
            End Try
            ' This is reached only when the last run succeeded on this machine for this GUID, and
            ' fewer than _iPeriodDays calendar days have passed.
            Return bAnswer
        End Function
        ''' <summary>
        ''' Replaces the log file with a single row for this GUID and machine, holding the current
        ''' local time and the given status. Returns False when writing fails.
        ''' </summary>
        Private Function UpdateLog(status As String) As Boolean
            Dim bSuccess As Boolean = False
            Try
                Dim spath As String = Path.Combine(GetWorkingDataDirectory(), "BackupExecutions", $"{GUID}.xml")
                If Not Directory.Exists(Path.GetDirectoryName(spath)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(spath))
                    Dim dinfo As New DirectoryInfo(Path.GetDirectoryName(spath))
                    ' The log folder is created hidden; this happens only when the folder is first
                    ' created.
                    dinfo.Attributes = FileAttributes.Hidden
                End If
                'Create the log file
                Dim ds As New DataSet
                ds.ReadXmlSchema(New StringReader(_logSchema))
                Dim sRow As DataRow = ds.Tables(0).NewRow
                sRow.SetField("GUID", GUID)
                sRow.SetField("SystemName", System.Environment.MachineName)
                ' Local time is stored. BackupRequired uses only its date part, so the time of day
                ' does not shift the schedule.
                sRow.SetField("ExecutionDateTime", DateTime.Now)
                sRow.SetField("ExecutionStatus", status)
                ds.Tables(0).Rows.Add(sRow)
                ' The file is written to a temp file first, then copied over the log with
                ' overwrite on. This way the log is never left half-written if WriteXml fails.
                Dim stemp As String = Path.GetTempFileName()
                ds.WriteXml(stemp)
                File.Copy(stemp, spath, True)
                bSuccess = True
                File.Delete(stemp)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Error while updating backup execution log.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            Return bSuccess
        End Function
    End Class
End Module
