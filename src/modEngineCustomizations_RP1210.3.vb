#If Not DEBUG Then
Imports DataservCustomizations
#End If
Imports System.Text
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports AlveZa.Components

Partial Public Module modEngineCustomizations_RP1210

#Region "RP1210 Specific Code"

#Region "Global Marcos"

#Region "RP1210 (J1939) SPECIFIC"

    ''' <summary>
    ''' As a module field, this single RP1210_Class reference is shared by every caller in the
    ''' process, and it is Nothing until assigned.
    ''' </summary>
    Private CAN_RP1210 As BeltadorCustomizations.RP1210_DPA_5.RP1210_Class

    Private CAN_J1939_CLIENTID As Short

    Private CAN_J1939_CLIENTID_LastGood As Short

    Private CAN_J1939_TOOL_IDS As Generic.List(Of Byte)

    Private CAN_RP1210_WasEnabled As Boolean

    Private CAN_RP1210_LastConnectTime As DateTime

    Private CAN_RP1210_LastDisconnectTime As DateTime

    ''' <summary>
    ''' With no As clause this field is typed Object, so comparisons or arithmetic on it are
    ''' resolved at run time.
    ''' </summary>
    Private CAN_RP1210_ReconnectTimeDelay

    Public CAN_RP1210_InfoTaggroup As String

    Private CAN_INFO_VersionTagFullName

    Private CAN_INFO_DetailVersionTagFullName

    Private CAN_INFO_HardwareTagFullName

    Private CAN_RP1210_DebugLoging As Boolean

    ''' <summary>
    ''' Also typed Object and given no initializer here, so it is Nothing until assigned, and a
    ''' SyncLock on Nothing throws.
    ''' </summary>
    Private _CloseRequestedLock

    Private CAN_RP1210_CloseRequested As Boolean

    Private CAN_RP1210_IsClosed As Boolean

    Private _OpenCancelSource As CancellationTokenSource

    Private _LastRP1210DeviceCode As String

    ''' <summary>
    ''' ConcurrentDictionary lets several threads add and read Integer-keyed entries without a
    ''' separate lock; this and the next two dictionaries are Nothing until created.
    ''' </summary>
    Private _LastResponseTime As ConcurrentDictionary(Of Integer, DateTime)

    Private _LastRxMessage As ConcurrentDictionary(Of Integer, String)

    Private _LastTxMessage As ConcurrentDictionary(Of Integer, String)

    Private _OpenTimeOut As Integer

    Private _WipeOnTimeout As Boolean

    Private _InRead As Boolean

    Private InWrite As Boolean

    Private _setBaud As ConcurrentDictionary(Of Integer, String)

    Private _nChannelNum As Integer

    Private _ConnectionType As String

    ''' <summary>
    ''' Unlike the concurrent dictionaries above, a plain Dictionary gives no guarantee under
    ''' concurrent writes, so threads updating it need their own synchronization.
    ''' </summary>
    Private _ChannelMap As Dictionary(Of Integer, Integer)

    Private _CleanupLock As Object

    Private _USBProtocol As String

#End Region

#End Region



#End Region

End Module
