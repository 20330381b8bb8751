Imports System.ServiceProcess
Imports DataservCustomizations

Partial Module modEngineCustomizations

#Region " ISO 15765 Timer "

    ''' <summary>
    ''' The ISO 15765 monitor pass (CANABS_MonitorLoop) every 100 ms. BeginISO15765Monitoring creates
    ''' and starts it, and each pass stops it while it runs and starts it again at its end.
    ''' </summary>
    Private CANABS_Timer As System.Timers.Timer

#End Region

#Region " QUANOTO Service Monitor "

    Private QUANOTO_ServiceTimer As System.Timers.Timer

    ''' <summary>
    ''' Keeps the Windows service behind the QUANOTO DLL interface running. The CustomData of
    ''' "QUANOTO - DLL Interface" names the service, optionally followed by the check interval in
    ''' seconds ("QuanotoService|30"; 60 when absent). The service is checked at once and then on
    ''' every interval; one that is neither running nor starting is started. A service that cannot
    ''' be read or started is logged, and the next check tries again.
    ''' </summary>
    Public Sub QUANOTO_MonitorService()
        Dim fields() As String = CustomizationHandler.GetInstance.GetCustomization("QUANOTO - DLL Interface").CustomData.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
        If fields.Length = 0 OrElse String.IsNullOrWhiteSpace(fields(0)) Then
            AllBeltadorLog.AddLogItem("Customization QUANOTO - DLL Interface is Not fully defined: no service name.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Exit Sub
        End If

        Dim serviceName As String = fields(0).Trim
        Dim intervalSeconds As Integer = 60
        If fields.Length > 1 AndAlso Not Integer.TryParse(fields(1).Trim, intervalSeconds) Then intervalSeconds = 60
        If intervalSeconds < 1 Then intervalSeconds = 1

        If QUANOTO_ServiceTimer IsNot Nothing Then
            QUANOTO_ServiceTimer.Stop()
            QUANOTO_ServiceTimer.Dispose()
        End If
        QUANOTO_ServiceTimer = New System.Timers.Timer(intervalSeconds * 1000)
        AddHandler QUANOTO_ServiceTimer.Elapsed, Sub() QUANOTO_CheckService(serviceName)

        AllBeltadorLog.AddLogItem($"Customization - QUANOTO - Monitoring service '{serviceName}' every {intervalSeconds} s.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
        QUANOTO_CheckService(serviceName)
        QUANOTO_ServiceTimer.Start()
    End Sub

    Private Sub QUANOTO_CheckService(serviceName As String)
        Try
            Using service As New ServiceController(serviceName)
                Dim status As ServiceControllerStatus = service.Status
                If status <> ServiceControllerStatus.Running AndAlso status <> ServiceControllerStatus.StartPending Then
                    AllBeltadorLog.AddLogItem($"Customization - QUANOTO - Service '{serviceName}' is {status}, starting it.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
                    service.Start()
                End If
            End Using
        Catch ex As Exception
            AllBeltadorLog.AddLogItem($"Customization - QUANOTO - Could not check or start service '{serviceName}'.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

#End Region

End Module
