' Repeatedly runs the connection monitor's execute step every two seconds, tracing any failure,
' until the shared cancellation source is signalled.
Imports DataservCommandLine
Imports DataservCommunications
Imports DataservCycle
Imports DataservData
Imports BeltadorData.Configuration
Imports DataservEnvironment
Imports BeltadorGlobal
Imports DataservKeyComponent
Imports DataservMessaging
Imports DataservPLC.Device
Imports DataservPlugin
Imports BeltadorTag
Imports System.Reflection
Imports WindowsInput
Imports DataservTranslation

Imports DataservParseEngine

Imports DataservWatchdog

Public Module modMainProgram

    Partial Friend NotInheritable Class MainProgramCallbacks

Friend Async Sub RunPLCConnectionMonitor_Main()
    Do
        Try
            ' Cancellation is checked only after each pass, so this runs at least once.
            RunPLCConnectionMonitor_Execute()
        Catch ex As Exception
            ' Errors are traced and swallowed so one failed pass doesn't end the loop.
            System.Diagnostics.Trace.WriteLine(ex.ToString())
        End Try
        ' The delay ignores the token, so stopping can take up to two seconds.
        Await Task.Delay(2000)

    Loop While Not _CancelationTokenSource.IsCancellationRequested
End Sub


    End Class
End Module
