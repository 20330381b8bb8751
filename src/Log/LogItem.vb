Namespace Global.DataservLog

    ''' <summary>
    ''' One entry of the engine's log.
    ''' </summary>
    Public Class LogItem

        ''' <summary>
        ''' The member names are written as they stand into every file line and the window's Event
        ''' column. The log's repeat suppression keys on the name together with the message, so
        ''' renaming a member changes the log text and the keys it is matched by.
        ''' </summary>
        Public Enum DataservEvents
            AllClientsNotified
            AutoStartProcessingFailed
            Checkpoint
            CircuitProcessError
            CircuitRemovedFromActiveCycle
            CircuitSkipped
            ConnectionRequestAccepted
            ConnectionRequestFailed
            CustomizationCheckpoint
            CustomizationError
            CustomizationNotice
            CycleProcessError
            CycleRemovedFromActiveCycles
            CycleStartAttempted
            CycleStartCompleted
            CycleStartFailed
            CyclesAndCircuitsProcessed
            DSUpdateCulled
            DSUpdateDownloadUpdatedBinaresError
            DSUpdateIgnoreAllUpdates
            DSUpdateIgnoreAllUpdatesError
            DSUpdateIgnoreCurrentUpdate
            DSUpdateIgnoreCurrentUpdateError
            DSUpdateInfoMessage
            DSUpdateRemoteConnectionError
            DatabaseConnectionFailed
            DatabaseReadFailed
            DatabaseRequiredTableMissing
            DatabaseTableCreateCompleted
            DatabaseWriteFailed
            EnvironmentVariableLoadFailed
            FileOperationAttempted
            FileOperationCompleted
            FileOperationFailed
            GenericLoggedError
            InficonGeneralError
            InficonPortOpenFailed
            InficonReadFromPortFailed
            InficonTimeoutReached
            InficonWriteToPortFailed
            KeyComponentFileLiveUpdated
            KeyComponentLoadFailed
            LicensingFailure
            ListenerStartAttempted
            ListenerStartCompleted
            LoadConfigAttempted
            LoadConfigFailed
            LoadFileTemplatesFailed
            LoadPrintLayoutsFailed
            LoadPrintMappingsAttempted
            LoadPrintMappingsFailed
            LoadPrintMappingsSucceeded
            LoadScheduledTasksFailed
            MailFailure
            ManualOperationFailed
            ManualOperationInitiated
            ManualOperationSpawnFailed
            ManualOperationTriggerInvalid
            ManualOperationTypeNotImplemented
            ModbusReadFailed
            ModbusSerialPortOpenFailed
            ModbusWriteFailed
            NotificationProcessingFailed
            OnTheFlyConfigAdjustmentAttempted
            OutputCacheProcessingFailed
            OutputDataWriteAttempted
            OutputDataWriteCompleted
            OutputDataWriteFailed
            OutputFieldParseAttempted
            OutputFieldParseFailed
            OutputFileNameTooLarge
            OutputMappingMalformed
            PLCNotReadForTooLong
            PLCOpenFailed
            PLCWriteFailed
            PLCWriteSuccessful
            ParseValueException
            PrintConfigurationError
            PrintItemSaveFailed
            RecipeConfigurationInvalid
            RecipeFieldValueAssigned
            RecipeWriteFailed
            RequestHandleFailed
            RequestParseFailed
            RequestRecieved
            RequestUnrecognized
            RequestValidationAttempted
            RequestValidationFailed
            ResponseAttempted
            ResponseCompleted
            ResponseFailed
            ScanItemValidationAttempted
            ScanItemValidationFailed
            ScanSubItemValueParsed
            SecuirtySesstionStartFailed
            SecurityResponse
            Startup
            TagValueAssignmentAttempted
            TagValueAssignmentCompleted
            TagValueAssignmentFailed
            WatchdogRuleEvaluationFailed
            WatchdogRuleLoadAttempted
        End Enum

        ''' <summary>
        ''' Set once when the item is made; the log groups items by its date to choose the daily
        ''' file, and subtracts it from the last time of the same key to suppress repeats.
        ''' </summary>
        Public ReadOnly Property TimeStamp As Date
        Public ReadOnly Property Message As String
        Public ReadOnly Property EventType As DataservEvents
        Public ReadOnly Property Details As String
        Public ReadOnly Property StackTrace As String
        Public ReadOnly Property Level As LogLevel

        Public Sub New(message As String, eventType As DataservEvents, details As String, stackTrace As String, level As LogLevel)
            ' Now is local time, so the daily files and the times shown both follow the machine's
            ' clock and time zone.
            Me.TimeStamp = Now
            ' Nothing becomes an empty string so ToString can call Replace on every part, and can
            ' skip empty details or stack traces by comparing with an empty string.
            Me.Message = If(message, "")
            Me.EventType = eventType
            Me.Details = If(details, "")
            Me.StackTrace = If(stackTrace, "")
            Me.Level = level
        End Sub

        ''' <summary>
        ''' The entry as one line of the log file; line breaks inside it are written as " | ".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' The four fixed fields come first; for example, message "Start" with a stack trace
            ' only gives five tab-separated fields, since the empty details are left out rather
            ' than written as an empty field.
            Dim parts As New List(Of String) From {TimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"), Level.ToString, EventType.ToString, Message}
            If Details <> "" Then parts.Add(Details)
            If StackTrace <> "" Then parts.Add(StackTrace)
            ' CRLF is replaced before LF and CR alone, so a pair becomes a single " | ": "a" CRLF
            ' "b" gives "a | b", while replacing LF first would leave the CR to give "a |  | b".
            Return String.Join(vbTab, parts.Select(Function(p) p.Replace(vbCrLf, " | ").Replace(vbLf, " | ").Replace(vbCr, " | ")))
        End Function

    End Class

    ''' <summary>
    ''' Values count from 0 in the declared order, Trace 0 to Fatal 7; the log's AddLogItem
    ''' overloads default to Info, and only the member name reaches the file and the window.
    ''' </summary>
    Public Enum LogLevel
        Trace
        Debug
        Info
        Normal
        Warn
        Warning
        [Error]
        Fatal
    End Enum

End Namespace
