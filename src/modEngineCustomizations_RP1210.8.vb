' Two timer handlers drive an RP1210 CAN link, one for the send side and one for the read side.
' Each runs at most once per 100 ms and stops its own timer for the length of a pass. It then
' opens the J1939 connection on a worker task limited by _OpenTimeOut. After that it either does
' its work, or cleans up, pauses and reports a failure. InWrite and _InRead are set while a pass
' runs and cleared in Finally, where the timer is also restarted.
Option Explicit On

Imports ProjectProgress.Controls
Imports DataservComponents
Imports AlveZa.Components.Tags
Imports AlveZa.CustomizationCSV
Imports AlveZa.CustomizationXML
Imports DataservParseEngine
Imports DataservScheduledTasks
Imports SerialPort
Imports System
Imports System.IO.Ports
Imports DataservCustomizations.RP1210_DPA_5.RP1210_Class
Imports System.Threading.Tasks
Imports WindowsInput
Imports DataservCustomizations.RP1210_DPA_5
Imports System.Threading

Partial Public Module modEngineCustomizations_RP1210


    ''' <summary>
    ''' Lets this .NET Framework handler catch corrupted-state exceptions such as
    ''' AccessViolationException from the native adapter library in its general Catch.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Sub CAN_RP1210_MonitorLoop(sender As System.Timers.Timer, e As EventArgs)
        Dim writeTask1 As Task
        Dim timeoutTask1 As Task
        ' Throttle: if the last pass began 60 ms ago, this tick does nothing and the send timer is
        ' left running.
        If (Date.Now - _LastExecuteTime_Monitor).TotalMilliseconds >= 100 Then
            _LastExecuteTime_Monitor = Date.Now

            'Try disableing the rp1210 write timer for a bit
            Try
                ' Stopping the send timer here keeps the next tick from starting a second pass
                ' while this one is blocked; Finally restarts it.
                If CAN_RP1210_Send_Timer IsNot Nothing Then CAN_RP1210_Send_Timer?.Stop()
            Catch ex As Exception
            End Try
            InWrite = True
            If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Loop Started.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

            Try

                ' The token only stops the open task if it is already canceled before the task
                ' starts; a running OpenJ1939Connection is not interrupted by it.
                writeTask1 = Task.Run(Sub() OpenJ1939Connection(), _OpenCancelSource.Token)

                ' Shares the token, so a canceled source ends the delay at once, which sends the
                ' pass down the timeout branch unless the open has already finished.
                timeoutTask1 = Task.Delay(_OpenTimeOut, _OpenCancelSource.Token)


                ' WhenAny does not cancel the open task; if the timeout wins, OpenJ1939Connection
                ' keeps running in the background.
                ' Waited on, not awaited, so the attribute above covers the whole pass.
                Task.WhenAny(writeTask1, timeoutTask1).Wait()


                ' IsCompleted is also true when the open task faulted or was canceled, so those
                ' outcomes take this branch too.
                If writeTask1.IsCompleted Then

                    If CAN_RP1210_CloseRequested = False Then
                        If CAN_RP1210_WasEnabled Then
                            ProcessTxMessages(0)
                            If AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Request") IsNot Nothing Then
                                ' The request tag works as a one-shot trigger: it is reset to
                                ' False before the firmware request is issued, so later passes do
                                ' not issue it again.
                                If AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Request").Value = True Then
                                    Dim t As Tag
                                    t = AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Request")
                                    t.Value = False
                                    Galveza_Issue_FirmwareRequest()
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Timeout path: the 20 s sleep blocks this thread with the send timer still
                    ' stopped, so no new send pass starts until the failure is reported and
                    ' Finally runs.
                    Try
                        CleanupRP1210()
                        Thread.Sleep(20000)
                    Catch ex As Exception
                    End Try
                    CAN_RP1210_ReportComFailure("RP1210 - Open Connection Timed Out.")
                End If
            Catch ex As ObjectDisposedException
                Console.WriteLine("It hits here.")
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("RP1210 Failed During Loop.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)

            Finally
                ' Clearing InWrite before the restart lets other code see that no send pass is
                ' active.
                InWrite = False
                Try
                    If CAN_RP1210_Send_Timer IsNot Nothing Then CAN_RP1210_Send_Timer?.Start()
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("Unable to start back up send timer.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
                End Try
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Holds the parts of a 29-bit J1939 identifier. In J1939, the data page, PF and PS together
    ''' form the PGN.
    ''' </summary>
    Private Structure J1939ID
        Public ExtID As Byte        'extend Id
        Public Priority As Byte     'Priority
        Public Reserverd As Byte    'reserved bit
        Public DataPage As Byte     'data page (0 or 1)
        Public PDUFormat As UInt16  'PDU Format - PF
        Public PDUSpecific As UInt16  'PDU Specific - PS
        Public SourceID As UInt16   'Source Address
        Public PGN As UInt32        'Parameter Group Number
    End Structure

    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Sub CAN_RP1210_Read_MonitorLoop(sender As System.Timers.Timer, e As EventArgs)
        Dim timeoutTask1 As Task
        Dim writeTask1 As Task
        Dim lastread As Short

        ' Uses its own timestamp, so the read throttle is independent of the send loop's throttle.
        If (Date.Now - _LastExecuteTime_ReadMonitor).TotalMilliseconds >= 100 Then
            _LastExecuteTime_ReadMonitor = Date.Now
            If CAN_RP1210_Read_Timer IsNot Nothing Then CAN_RP1210_Read_Timer?.Stop()
            _InRead = True
            If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Read Loop Started.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)


            Try
                writeTask1 = Task.Run(Sub() OpenJ1939Connection(), _OpenCancelSource.Token)
                timeoutTask1 = Task.Delay(_OpenTimeOut, _OpenCancelSource.Token)

                ' Waited on, not awaited, so the attribute above covers the whole pass.
                Task.WhenAny(writeTask1, timeoutTask1).Wait()


                lastread = 0
                If writeTask1.IsCompleted Then
                    ' Drains pending responses. For example, GetResponse returning 8, 8 and then 0
                    ' gives three calls before the loop ends. The loop also ends on a close
                    ' request, a disabled link, or a wipe condition, each checked before every
                    ' read.
                    Do
                        If CAN_RP1210_CloseRequested OrElse Not CAN_RP1210_WasEnabled Then Exit Do

                        If ProcessWipeCondition() Then Exit Do

                        lastread = CAN_RP1210_GetResponse(CAN_J1939_CLIENTID)
                    Loop While lastread > 0
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"Exited reading loop, lastRead: {lastread}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                Else
                    Try
                        CleanupRP1210()
                        Thread.Sleep(20000)
                    Catch ex As Exception
                    End Try
                    CAN_RP1210_ReportComFailure("RP1210 - Open Connection Timed Out.")
                End If


            Catch ex As AccessViolationException
                ' Reachable because of the attribute above. The adapter is cleaned up and the
                ' thread pauses 6 s, with the read timer still stopped, before the next attempt.
                CAN_RP1210_ReportComFailure("RP1210 - Read_MonitorLoop - Managed Library Memory Corruption - Delay And try again.")
                CleanupRP1210()
                Thread.Sleep(6000)
            Catch ex As ObjectDisposedException
                Console.WriteLine("It hits here.")
                CAN_RP1210_ReportComFailure("RP1210 - Read_MonitorLoop - Disposed Catch.")
            Catch ex As Exception

                AllBeltadorLog.AddLogItem("RP1210 Failed During Loop.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
            Finally
                ' Finally clears _InRead and restarts the read timer after every outcome,
                ' including the timeout sleep and the caught exceptions.
                _InRead = False


                Try
                    If CAN_RP1210_Read_Timer IsNot Nothing Then CAN_RP1210_Read_Timer?.Start()
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("Unable to start back up read timer.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
                End Try
            End Try
        End If
    End Sub

End Module
