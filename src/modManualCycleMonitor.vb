' Two background loops share a concurrent dictionary of data snapshots keyed by circuit name. Each
' second, the capture loop looks at circuits flagged for manual capture whose step tag evaluates
' above zero and which have no matching running circuit in their running cycle, and it stores a
' fresh snapshot for each. Each second, the cleanup loop finds flagged circuits whose step tag
' evaluates to zero, removes their stored snapshot and saves every dataset in it. As a result, the
' last snapshot taken before a circuit returns to step zero is the one that gets written. Both
' loops stop when the shared cancellation source is cancelled.
Imports DataservCycle
Imports DataservLog
Imports DataservMessaging
Imports DataservOptionCodes
Imports DataservData

Module modManualCycleMonitor

    ''' <summary>
    ''' Holds only the latest snapshot per circuit, because each capture replaces the previous
    ''' entry; entries leave only through the cleanup's TryRemove.
    ''' </summary>
    Private _captures As New System.Collections.Concurrent.ConcurrentDictionary(Of String, List(Of DataSet))
    ''' <summary>
    ''' Both loops check this source on each iteration and pass its token to their delay.
    ''' </summary>
    Private _CancelSource As New System.Threading.CancellationTokenSource
    Private _CaptureManual As Threading.Tasks.Task = Nothing
    Private _CleanupManual As Threading.Tasks.Task = Nothing
    Private _hasInitilized As Boolean = False
    Private _InitilizeLock As New Object


    Sub Initialize()
        ' The lock and flag together ensure that repeated calls start the two loops only once.
        SyncLock _InitilizeLock
            If _hasInitilized = False Then
                _hasInitilized = True

                _CaptureManual = Task.Run(AddressOf CaptureManual_Execute)
                _CleanupManual = Task.Run(AddressOf CleanupManual_Execute)
            End If
        End SyncLock
    End Sub

    Private Sub ProcessCaptureManualCircuits()
        Dim _ManualCircuits As New List(Of Circuit)

        Try
            For Each _Cycle As Cycle In AllBeltadorCycles
                For Each _Circuit As Circuit In _Cycle.Circuits
                    If _Circuit.CaptureManualCircuits AndAlso RegularExpression.Parse($"GREATERTHAN({_Circuit.StepNumberTag},LITERAL::0)") Then
                        Dim _circuitTotal As Integer = 0
                        ' A matching step tag among the running cycle's running circuits means the
                        ' circuit is under normal cycle control, so it is not captured manually;
                        ' if the cycle is not running, the count stays zero.
                        If AllRunningCycles(_Cycle.Name) IsNot Nothing Then
                            _circuitTotal = AllRunningCycles(_Cycle.Name).RunningCircuits.Cast(Of Circuit).Count(Function(x) x.StepNumberTag = _Circuit.StepNumberTag)
                        End If

                        If _circuitTotal = 0 Then
                            _ManualCircuits.Add(_Circuit)
                            AllBeltadorLog.AddLogItem($"Manual Capture - capturing circuit {_Circuit.Name}", BeltadorLog.LogItem.DataservEvents.Checkpoint, 5000, LogLevel.Info)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any error during the scan empties the list, so nothing is captured on this pass.
            _ManualCircuits = New List(Of Circuit)
            AllBeltadorLog.AddLogItem("Manual Capture Failed", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        For Each _Circuit As Circuit In _ManualCircuits
            Try
                ' A first snapshot is withheld while the step is above 95 and below 100; for
                ' example, step 97 with no entry is skipped, but if an entry already exists it is
                ' refreshed.
                If _captures.ContainsKey(_Circuit.Name) = False AndAlso RegularExpression.Parse($"GREATERTHAN({_Circuit.StepNumberTag},LITERAL::95)") AndAlso RegularExpression.Parse($"LESSTHAN({_Circuit.StepNumberTag},LITERAL::100)") Then
                    AllBeltadorLog.AddLogItem("Manual Capture - Skipping data collection during step 95-99", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Continue For
                End If

                Dim _dataset = ProcessOutgoingData_GenerateDataset(_Circuit)

                _captures.AddOrUpdate(_Circuit.Name, _dataset, Function(key, value) _dataset)

                AllBeltadorLog.AddLogItem($"Manual Capture - capturing data snapshot for circuit {_Circuit.Name}", BeltadorLog.LogItem.DataservEvents.Checkpoint, 5000, LogLevel.Info)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Manual Capture Failed", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next

    End Sub

    Private Sub ProcessCleanupManualCircuits()
        Dim _ManualCircuits As New List(Of Circuit)

        Try

            ' Selects flagged circuits whose step tag evaluates equal to zero, which marks the
            ' moment their stored snapshot is written out.
            _ManualCircuits = AllBeltadorCycles.Cast(Of Cycle) _
            .SelectMany(Of Circuit)(Function(cycle) cycle.Circuits.Cast(Of Circuit)) _
            .Where(Function(circuit) circuit.CaptureManualCircuits AndAlso
                   RegularExpression.Parse($"EQUALS({circuit.StepNumberTag},LITERAL::0)")) _
            .ToList()

            For Each _circuit In _ManualCircuits

                AllBeltadorLog.AddLogItem($"Manual Capture - TRYING to gather database records for circuit {_circuit.Name}", LogItem.DataservEvents.Checkpoint, 5000, LogLevel.Info)

                Dim _return As List(Of DataSet) = Nothing

                ' Removing the entry before saving means each snapshot is written at most once;
                ' circuits with no entry are skipped.
                If _captures.TryRemove(_circuit.Name, _return) Then
                    'found
                    If _return IsNot Nothing Then
                        AllBeltadorLog.AddLogItem($"Manual Capture - writing database records for circuit {_circuit.Name}", LogItem.DataservEvents.Checkpoint, 5000, LogLevel.Info)

                        For Each _data In _return
                            ProcessOutgoingData_SaveRecord(_circuit, _data)
                        Next
                    End If

                End If

            Next

        Catch ex As Exception
            ' An error here ends the pass for the remaining circuits, and an entry that was
            ' already removed is not restored.
            AllBeltadorLog.AddLogItem("Manual Capture Write Failed", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats a capture pass followed by a one-second delay; cancelling the token also cuts the
    ''' wait short.
    ''' </summary>
    Private Async Sub CaptureManual_Execute()
        Do Until _CancelSource.IsCancellationRequested
            ProcessCaptureManualCircuits()

            Await Task.Delay(1000, _CancelSource.Token)
        Loop
    End Sub
    ''' <summary>
    ''' Runs on its own one-second cadence, independent of the capture loop.
    ''' </summary>
    Private Async Sub CleanupManual_Execute()
        Do Until _CancelSource.IsCancellationRequested
            ProcessCleanupManualCircuits()

            Await Task.Delay(1000, _CancelSource.Token)
        Loop
    End Sub

End Module
