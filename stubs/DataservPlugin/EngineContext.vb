' Stand-in for the maker's DataservPlugin library (not available): what the engine hands to its plug-ins.
Namespace Global.DataservPlugin

    ''' <summary>The engine's shared state as plug-ins see it (the same objects, not copies).</summary>
    Public Class EngineContext
        Public Property Capture As Object
        Public Property CustomizationHandler As Object
        Public Property DataservAutoStarts As Object
        Public Property DataservClients As Object
        Public Property DataservCycles As Object
        Public Property DataservDatabases As Object
        Public Property DataservEnvironmentItems As Object
        Public Property DataservFTP As Object
        Public Property DataservFlowmeters As Object
        Public Property DataservKeyComponentModels As Object
        Public Property DataservLeakPrompts As Object
        Public Property DataservListener As Object
        Public Property DataservLookups As Object
        Public Property DataservManualOperations As Object
        Public Property DataservModDevices As Object
        Public Property DataservNotifications As Object
        Public Property DataservPLCs As Object
        Public Property DataservPromptRequests As Object
        Public Property DataservRecipes As Object
        Public Property DataservRequests As Object
        Public Property DataservScanItems As Object
        Public Property DataservSisterSystems As Object
        Public Property DataservStreamSamplings As Object
        Public Property DataservSystemDatabase As Object
        Public Property GbipDevices As Object
        Public Property Log As Object
        Public Property IsVerboseLogging As Boolean
        Public Property DataservTableRelations As Object
        Public Property DataservTables As Object
        Public Property DataservTaglist As Object
        Public Property MailHandler As Object
        Public Property NotificationHandler As Object
        Public Property PerformanceMonitor As Object
        Public Property RunningCycles As Object
        Public Property SecurityManager As Object
        Public Property SecuritySessions As Object
        Public Property RegularExpression As Object
        Public Property DummyClient As Object
        Public Property SnifferTestRepo As Object
        Public Property Methods As EngineMethods
    End Class

    ''' <summary>Engine functions plug-ins may call.</summary>
    Public Class EngineMethods
        ''' <summary>model -> PM file path</summary>
        Public Property GetPMFilePathByModel As Func(Of String, String)
        ''' <summary>PM file path -> file bytes</summary>
        Public Property GetPMFileBytes As Func(Of String, Byte())
        ''' <summary>(model, serial, unprogrammed number, programmed number, file name) -> download bytes</summary>
        Public Property CompileOPMDownload As Func(Of String, String, String, String, String, Byte())
        Public Property BeginRP1210Monitoring As Action
        Public Property CloseRequested As Action
        Public Property StartStraightCANMonitoring As Action
        Public Property StopStraightCANMonitoring As Action
        Public Property BeginModulation As Action
        Public Property StopModulation As Action
        ''' <summary>(request, cycle, message, prompt type) -> the operator's answer</summary>
        Public Property ShowUserPrompt As Func(Of AlveZa.Components.Communications.Request, DataservCycle.Cycle, String, DataservCycle.Prompt.PromptTypes, Task(Of DataservCycle.PromptRequest))
        ''' <summary>(operation, client or Nothing for all clients)</summary>
        Public Property IssueOperationRequest As Action(Of DataservCycle.Operation, AlveZa.Components.Communications.Client)
        ''' <summary>sound file path</summary>
        Public Property PlaySoundFromFile As Action(Of String)
        ''' <summary>work order name</summary>
        Public Property RequestWorkOrderOpen As Action(Of String)
    End Class

End Namespace
