Imports DataservData

' The module's state that its pieces use and no piece declares. Names of the older era forward
' to the one state kept under the current name.
Partial Public Module modMainProgram

    Public DataservForm As frmDataServConsole
    Public myNotifier As NotifyIcon
    Public Splash As DataservComponents.Splash.SplashScreen

    Public StateTimer As Timers.Timer
    Public CycleTimer As Timers.Timer
    Public DataTimer As Timers.Timer
    Public DataservSampleTimer As Timers.Timer
    Public DataservTagTimer As Timers.Timer
    Public DataservNotificationTimer As Timers.Timer
    Public DataservAutostartTimer As Timers.Timer
    Public BeltadorManualOperationTimer As Timers.Timer

    ''' <summary>
    ''' The Word instance that file templates print through; Nothing until a template opens one.
    ''' </summary>
    Friend gBuildWordApp As Object

    ''' <summary>
    ''' The stages of ParseDataservTags, written to its monitor status tag as it enters each one.
    ''' </summary>
    Public Enum MonitorValueParseDataserv
        ParseDataservStarted = 100
        TimerStopped
        AddSpecialTags
        AddInficonTags
        ParseDataservTags
        ProcessEachTag
        ProcessEachTag_Lookup
        ProcessEachTag_LookupEnd
        ProcessEachTag_Special
        ProcessEachTag_SpecialEnd
        ProcessEachTag_BitPos
        ProcessEachTag_BitPosEnd
        ProcessEachTag_IntReal
        ProcessEachTag_IntRealEnd
        ProcessEachTag_Raw
        ProcessEachTag_RawEnd
        ProcessEachTag_Str
        ProcessEachTag_StrEnd
        TimerStarting
        TimerStarted
    End Enum

    Public ReadOnly Property BeltadorForm As frmDataServConsole
        Get
            Return DataservForm
        End Get
    End Property

    ''' <summary>
    ''' The engine's IO window is its console.
    ''' </summary>
    Public ReadOnly Property AllBeltadorIOObjects As frmDataServConsole
        Get
            Return DataservForm
        End Get
    End Property

    Public ReadOnly Property AllBeltadorLookups As DataservData.LookupListCollection
        Get
            Return AllDataservLookups
        End Get
    End Property

    Public ReadOnly Property AllBeltadorConfigurationIssues As DataservComponents.Engine.CriticalConfiguration.CriticalConfigurationCollection
        Get
            Return AllDataservConfigurationIssues
        End Get
    End Property

    Public ReadOnly Property AllKnownPlugins As List(Of AbstractPlugin)
        Get
            Return PluginManager.Plugins
        End Get
    End Property

    Public ReadOnly Property BeltadorTagTimer As Timers.Timer
        Get
            Return DataservTagTimer
        End Get
    End Property

    Public ReadOnly Property BeltadorNotificationTimer As Timers.Timer
        Get
            Return DataservNotificationTimer
        End Get
    End Property

    Public Property BeltadorAutostartTimer As Timers.Timer
        Get
            Return DataservAutostartTimer
        End Get
        Set(value As Timers.Timer)
            DataservAutostartTimer = value
        End Set
    End Property

    Private Sub Monitor_ParseBeltadorTags_Status(Value As Integer)
        Monitor_ParseDataservTags_Status(Value)
    End Sub

End Module
