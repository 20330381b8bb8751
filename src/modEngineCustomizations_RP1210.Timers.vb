Imports System.Threading
Imports DataservCustomizations

Partial Public Module modEngineCustomizations_RP1210

#Region "RP1210 Timers and Monitors"

    ''' <summary>
    ''' The send pass (CAN_RP1210_MonitorLoop) and the read pass (CAN_RP1210_Read_MonitorLoop) of an
    ''' RP1210 link, every 250 ms. BeginRP1210Monitoring creates and starts them, each pass stops its
    ''' own timer while it runs, and CloseRequested stops, detaches and disposes them.
    ''' </summary>
    Private CAN_RP1210_Send_Timer As System.Timers.Timer
    Private CAN_RP1210_Read_Timer As System.Timers.Timer

    Private _HardwareMainRunning As Integer = 0
    Private _InfoMonitorLock As New Object
    Private _InfoMonitorLoop As Task = Nothing

    ''' <summary>
    ''' Started by every monitoring start (InitializeInfoMonitor): runs UpdateInfoGroupLoop, which
    ''' refreshes the info taggroup every 250 ms until a close is requested. A start that finds the
    ''' loop still running leaves it, so one loop serves all restarts.
    ''' </summary>
    Private Sub CAN_RP1210Info_Monitor()
        SyncLock _InfoMonitorLock
            If _InfoMonitorLoop Is Nothing OrElse _InfoMonitorLoop.IsCompleted Then
                _InfoMonitorLoop = UpdateInfoGroupLoop()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs for the life of the engine beside the RP1210 monitor (the console starts it when
    ''' RP1210_DPA_5 is enabled). Every second:
    ''' - while monitoring has not started (RP1210-TagControlledConnect held it back), it calls
    '''   BeginRP1210Monitoring again, whose own checks decide;
    ''' - after a baud change closed the link (ChangeBaud), it starts monitoring again with the new
    '''   baud once CAN_RP1210_ReconnectTimeDelay ms have passed; other closes (a plugin's
    '''   CloseRequested, shutdown) stay closed;
    ''' - on a PCAN gateway it runs one TcpClientSender per configured gateway, which sends the
    '''   transmit messages of that gateway's channel.
    ''' On a PCAN gateway it also provides, within 250 ms, the RP1210_Class through which the
    ''' gateway's frames are decoded and shown (no adapter library is loaded for it); until then
    ''' received frames are dropped. Only one runs at a time.
    ''' </summary>
    Public Sub HardwareMain_RP1210()
        If Interlocked.Exchange(_HardwareMainRunning, 1) = 1 Then Exit Sub

        Dim gatewaySenders As New Dictionary(Of Integer, Task)
        Dim tick As Integer = 0
        Do
            Thread.Sleep(250)
            tick += 1
            Try
                If _ConnectionType = "PCAN-GATEWAY-SOCKET" AndAlso CAN_RP1210 Is Nothing Then CAN_RP1210 = New RP1210_DPA_5.RP1210_Class

                ' The console calls BeginRP1210Monitoring itself right after starting this, so the
                ' first check comes a second later.
                If tick Mod 4 <> 0 Then Continue Do

                If _LastBeginMonitorTime = DateTime.MinValue Then
                    BeginRP1210Monitoring()
                ElseIf CAN_RP1210_IsClosed Then
                    If _LastBaudChangeCloseRequestTime > _LastBeginMonitorTime AndAlso
                            (DateTime.Now - _LastBaudChangeCloseRequestTime).TotalMilliseconds >= CAN_RP1210_ReconnectTimeDelay Then
                        AllBeltadorLog.AddLogItem("RP1210 - Restarting Monitoring after Baud Change.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
                        BeginRP1210Monitoring()
                    End If
                ElseIf _ConnectionType = "PCAN-GATEWAY-SOCKET" Then
                    StartPCANGatewaySenders(gatewaySenders)
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("RP1210 - Hardware Main Failed.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Starts a TcpClientSender for each gateway of "PCAN-GATEWAY-SOCKET(host:port,...)" that has a
    ''' channel and no sender yet; a sender that ended is started again.
    ''' </summary>
    Private Sub StartPCANGatewaySenders(senders As Dictionary(Of Integer, Task))
        Dim gateways() As String = CAN_RP1210_DLL_Path.Replace("PCAN-GATEWAY-SOCKET(", "").Replace(")", "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each gateway In gateways
            Dim vals = gateway.Split({":"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim port As Integer
            If vals.Length < 2 OrElse Not Integer.TryParse(vals(1), port) OrElse Not _ChannelMap.ContainsKey(port) Then Continue For
            If senders.ContainsKey(port) AndAlso Not senders(port).IsCompleted Then Continue For

            Dim hostAddress As String = vals(0)
            senders(port) = Task.Run(Function() TcpClientSender(port, hostAddress))
        Next
    End Sub

#End Region

End Module
