Imports BeltadorCommandLine
Imports BeltadorCommunications
Imports BeltadorCycle
Imports BeltadorData
Imports BeltadorData.Configuration
Imports BeltadorEnvironment
Imports BeltadorGlobal
Imports BeltadorKeyComponent
Imports BeltadorMessaging
Imports BeltadorPLC.Device
Imports BeltadorPlugin
Imports BeltadorTag
Imports System.Reflection
Imports WindowsInput
Imports BeltadorTranslation

Imports BeltadorParseEngine

Imports BeltadorWatchdog

Public Module modMainProgram

    Partial Friend NotInheritable Class da

Friend Async Sub RunPLCConnectionMonitor_Main()
    ' Cancellation is tested only after each pass, so one check always runs, and stopping can lag
    ' by the two-second delay.
    Do
        Try
            RunPLCConnectionMonitor_Execute()
            Await Task.Delay(2000)
        Catch ex As Exception

        End Try

    Loop While Not _CancelationTokenSource.IsCancellationRequested
End Sub


    End Class
End Module
