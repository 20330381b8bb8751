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

    Private CAN_RP1210 As BeltadorCustomizations.RP1210_DPA_5.RP1210_Class

    Private CAN_J1939_CLIENTID As Short

    Private CAN_J1939_CLIENTID_LastGood As Short

    Private CAN_J1939_TOOL_IDS As Generic.List(Of Byte)

    Private CAN_RP1210_WasEnabled As Boolean

    Private CAN_RP1210_LastConnectTime As DateTime

    Private CAN_RP1210_LastDisconnectTime As DateTime

    Private CAN_RP1210_ReconnectTimeDelay

    Public CAN_RP1210_InfoTaggroup As String

    Private CAN_INFO_VersionTagFullName

    Private CAN_INFO_DetailVersionTagFullName

    Private CAN_INFO_HardwareTagFullName

    Private CAN_RP1210_DebugLoging As Boolean

    Private _CloseRequestedLock

    Private CAN_RP1210_CloseRequested As Boolean

    Private CAN_RP1210_IsClosed As Boolean

    Private _OpenCancelSource As CancellationTokenSource

    Private _LastRP1210DeviceCode As String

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

    Private _ChannelMap As Dictionary(Of Integer, Integer)

    Private _CleanupLock As Object

    Private _USBProtocol As String

#End Region

#End Region


#Region "RP1210 Specific Methods"

    ''' <summary>
    ''' This attribute lets the catch blocks below receive AccessViolationException raised
    ''' inside the native RP1210 DLL. Without it, .NET 4 and later skip those catches and end
    ''' the process.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Sub CleanupRP1210()
        If CAN_RP1210 Is Nothing Then Exit Sub

        ' Cleanup is throttled. It runs only if no disconnect has happened yet (the DateTime
        ' default equals Nothing) or the last one is older than CAN_RP1210_ReconnectTimeDelay
        ' ms. With a delay of 5000 and a disconnect 3 s ago, the call does nothing.
        If CAN_RP1210_LastDisconnectTime = Nothing OrElse (DateTime.Now - CAN_RP1210_LastDisconnectTime).TotalMilliseconds > CAN_RP1210_ReconnectTimeDelay Then

            Dim gotLock As Boolean = False
            Try
                ' TryEnter does not block. A second caller that arrives while cleanup is
                ' running returns at once without doing any cleanup.
                Monitor.TryEnter(_CleanupLock, gotLock)
                If gotLock Then
                    Try
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Cleanup Called.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Catch ex As Exception

                    End Try


                    Try
                        If CAN_RP1210_WasEnabled Then
                            If CAN_RP1210_DebugLoging Then
                                Try
                                    AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {System.Reflection.MethodBase.GetCurrentMethod().Name}", LogItem.DataservEvents.CustomizationCheckpoint, $"Detail DEBUG - Before ClientDisconnect", String.Join(vbCrLf, (New StackTrace()).GetFrames().Select(Function(frame) frame.GetMethod().Name)), LogLevel.Info)
                                Catch ex As Exception

                                End Try

                            End If
                            Thread.Sleep(1000)

                            Dim status As Short = CAN_RP1210.pRP1210_ClientDisconnect.Invoke(CAN_J1939_CLIENTID)
                            If status <> 0 Then
                                If CAN_RP1210_DebugLoging Then
                                    CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Failed to disconnect ClientID:'{CAN_J1939_CLIENTID}' with code {status}")
                                    status = CAN_RP1210.pRP1210_ClientDisconnect.Invoke(CAN_J1939_CLIENTID_LastGood)
                                    If status <> 0 Then
                                        If CAN_RP1210_DebugLoging Then
                                            CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Failed to disconnect LastGood ClientID:'{CAN_J1939_CLIENTID_LastGood}' with code {status}")
                                        End If
                                    End If
                                End If
                            End If
                            ' State is reset only on a successful disconnect. On failure
                            ' CAN_RP1210_WasEnabled stays True, so the loop started by
                            ' CloseRequested keeps calling this method.
                            If status = 0 Then
                                CAN_RP1210_WasEnabled = False
                                ' Short.MinValue lies outside the valid client range 0..127,
                                ' so it marks that no client is held.
                                CAN_J1939_CLIENTID = Short.MinValue
                                CAN_RP1210_LastDisconnectTime = DateTime.Now
                            End If

                        End If

                        ' The info tags are cleared even if the disconnect failed.
                        Try
                            AllBeltadorTaglist.Tag(CAN_INFO_VersionTagFullName).Value = String.Empty
                            AllBeltadorTaglist.Tag(CAN_INFO_DetailVersionTagFullName).Value = String.Empty
                            AllBeltadorTaglist.Tag(CAN_INFO_HardwareTagFullName).Value = String.Empty
                        Catch ex As Exception

                        End Try

                    Catch ex As AccessViolationException
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Managed Library Memory Corruption - Delay And try again. - {ex.Message}")
                    Catch ex As Exception
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Generic - Delay And try again. - {ex.Message}")
                    End Try
                    Try
                        Dim CheckCustomization As CustomizationHandler = CustomizationHandler.GetInstance()
                        If CheckCustomization.IsEnabled("RP1210-DisableLibraryCleanup") Then
                            Try
                                If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Library Cleanup is Disabled in Customization.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                            Catch ex As Exception

                            End Try
                            ' Exit Sub inside the Try still runs the Finally block, so the
                            ' cleanup lock is released.
                            Exit Sub
                        End If

                        ' The library is freed only once no client is connected. That requires
                        ' a successful disconnect above, or a connection that was never
                        ' enabled.
                        If CAN_RP1210_WasEnabled = False AndAlso CAN_RP1210 IsNot Nothing Then
                            CAN_RP1210.FreeLibraryAndFunctions()
                            CAN_RP1210 = Nothing
                            Thread.Sleep(1000)
                        End If
                    Catch ex As AccessViolationException
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.FreeLibraryAndFunctions - Managed Library Memory Corruption - Delay And try again. - {ex.Message}")
                    Catch ex As Exception
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.FreeLibraryAndFunctions - Unknown Exception - Delay And try again. - {ex.Message}")
                    End Try
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("RP1210 - Failure Handling Cleanup Locking.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Finally
                ' Monitor.Exit on a lock that was not acquired throws
                ' SynchronizationLockException, hence the gotLock guard.
                If gotLock Then
                    Monitor.Exit(_CleanupLock)
                End If
            End Try
        End If
    End Sub

    <HandleProcessCorruptedStateExceptions>
    Public Sub CloseRequested()
        Try
            ' The current source is cancelled, then replaced under the lock. A later open then
            ' receives a token that is not already cancelled.
            _OpenCancelSource.Cancel()
            ' This is the same lock OpenJ1939Connection holds for its whole run. A close
            ' therefore waits for any open in progress, including its 6 s failure delays,
            ' before it resets state.
            SyncLock _CloseRequestedLock
                _OpenCancelSource = New CancellationTokenSource()
                CAN_RP1210_CloseRequested = True
                Open = False
                BeltadorCustomizations.GaldeRix.BoschBridge.Open = False
                Try
                    If Not CAN_RP1210_Send_Timer Is Nothing Then
                        CAN_RP1210_Send_Timer.Stop()
                        ' The Elapsed handler is detached before disposal so the monitor loop
                        ' is not entered again through this timer.
                        RemoveHandler CAN_RP1210_Send_Timer.Elapsed, AddressOf CAN_RP1210_MonitorLoop
                        CAN_RP1210_Send_Timer.Dispose()
                        CAN_RP1210_Send_Timer = Nothing
                    End If
                Catch ex As Exception

                End Try
                Try
                    If Not CAN_RP1210_Read_Timer Is Nothing Then
                        CAN_RP1210_Read_Timer.Stop()
                        RemoveHandler CAN_RP1210_Read_Timer.Elapsed, AddressOf CAN_RP1210_Read_MonitorLoop
                        CAN_RP1210_Read_Timer.Dispose()
                        CAN_RP1210_Read_Timer = Nothing
                    End If
                Catch ex As Exception

                End Try
                Try
                    _ChannelMap.Clear()
                Catch ex As Exception

                End Try
                CAN_RP1210_IsClosed = True
            End SyncLock

            ' Runs in the background because each cleanup pass sleeps about 2 s. It retries
            ' every second while a client is still connected and the module is marked closed.
            ' If the disconnect never succeeds, it never ends.
            Task.Run(
                Sub()
                    While CAN_RP1210_WasEnabled AndAlso CAN_RP1210_IsClosed
                        Thread.Sleep(1000)
                        CleanupRP1210()
                    End While
                End Sub
            )

            ' Cleared after the timers stop and CAN_RP1210_IsClosed is set. Until then, a
            ' queued OpenJ1939Connection sees the close flag and does nothing.
            CAN_RP1210_CloseRequested = False
            Dim cnt As Integer = 0
            ' Waits for any read or write in progress, polling every 10 ms. It gives up after
            ' _OpenTimeOut ms, so 3000 allows about 300 polls, and then returns regardless.
            Do
                If _InRead OrElse InWrite Then
                    Thread.Sleep(10)
                    cnt += 10
                    If cnt > _OpenTimeOut Then Exit Do
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception

        End Try

    End Sub

    Private Sub UpdateInfoGroup()
        For i As Integer = 0 To _ChannelMap.Count - 1
            Try
                ' i is a position in the map and the value at that key is the channel number.
                ' The first entry's tags are therefore chosen by the dictionary's enumeration
                ' order.
                Dim channel As Integer = _ChannelMap(_ChannelMap.Keys(i))
                Dim ChanString As String = $"Chan{channel}."
                ' The first or only channel uses plain tag names. Others are prefixed, so
                ' channel 2 gives "Chan2.TimeSinceLastRx".
                If _ChannelMap.Count = 1 OrElse i = 0 Then ChanString = ""
                Dim nameTarget As String = $"{ChanString}TimeSinceLastRx"
                Dim fullNameTarget As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget}"
                ' A channel missing from _LastResponseTime, _LastTxMessage, _LastRxMessage or
                ' _setBaud throws here or below. The per-channel catch skips the rest of that
                ' channel so the others still update.
                Dim ms As Long = (DateTime.Now - _LastResponseTime(channel)).TotalMilliseconds
                If AllBeltadorTaglist.Tag(fullNameTarget) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.Real, 0, "N/A")
                    NewTag.Value = ms
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget).Value = ms
                End If

                Select Case _ConnectionType
                    Case "RP1210"
                        ' An RP1210 channel is wiped on timeout only when the connection is
                        ' not open or _WipeOnTimeout is set. A gateway socket channel is
                        ' always wiped once ms exceeds _OpenTimeOut.
                        If (Open = False OrElse _WipeOnTimeout) AndAlso ms > _OpenTimeOut Then
                            ForceWipe(channel)
                        End If
                    Case "PCAN-GATEWAY-SOCKET"
                        If ms > _OpenTimeOut Then
                            ForceWipe(channel)
                        End If
                End Select

                Dim nameTarget3 As String = $"{ChanString}LastTxMessage"
                Dim fullNameTarget3 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget3}"
                If AllBeltadorTaglist.Tag(fullNameTarget3) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget3, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                    NewTag.Value = _LastTxMessage(channel)
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget3).Value = _LastTxMessage(channel)
                End If

                Dim nameTarget4 As String = $"{ChanString}LastRxMessage"
                Dim fullNameTarget4 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget4}"
                If AllBeltadorTaglist.Tag(fullNameTarget4) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget4, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                    NewTag.Value = _LastRxMessage(channel)
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget4).Value = _LastRxMessage(channel)
                End If

                Dim nameTarget5 As String = $"{ChanString}CurrentBaud"
                Dim fullNameTarget5 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget5}"
                If AllBeltadorTaglist.Tag(fullNameTarget5) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget5, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                    NewTag.Value = _setBaud(channel)
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget5).Value = _setBaud(channel)
                End If

            Catch ex As Exception
                ' The log shows the map position i, not the channel number.
                If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Error Updating Info on Channel '{i}'", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next

        Try
            Dim nameTarget2 As String = $"LastConnectTime"
            Dim fullNameTarget2 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget2}"
            If AllBeltadorTaglist.Tag(fullNameTarget2) Is Nothing Then
                Dim NewTag = New Tags.Tag(nameTarget2, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                ' "O" is the round-trip ISO 8601 format. A time that was never set shows as
                ' 0001-01-01T00:00:00.0000000.
                NewTag.Value = CAN_RP1210_LastConnectTime.ToString("O")
                AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
            Else
                AllBeltadorTaglist.Tag(fullNameTarget2).Value = CAN_RP1210_LastConnectTime.ToString("O")
            End If

            Dim nameTarget3 As String = $"LastDisconnectTime"
            Dim fullNameTarget3 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget3}"
            If AllBeltadorTaglist.Tag(fullNameTarget3) Is Nothing Then
                Dim NewTag = New Tags.Tag(nameTarget3, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                NewTag.Value = CAN_RP1210_LastDisconnectTime.ToString("O")
                AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
            Else
                AllBeltadorTaglist.Tag(fullNameTarget3).Value = CAN_RP1210_LastDisconnectTime.ToString("O")
            End If

            Dim nameTarget4 As String = $"LastDeviceCode"
            Dim fullNameTarget4 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget4}"
            If AllBeltadorTaglist.Tag(fullNameTarget4) Is Nothing Then
                Dim NewTag = New Tags.Tag(nameTarget4, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                NewTag.Value = _LastRP1210DeviceCode
                AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
            Else
                AllBeltadorTaglist.Tag(fullNameTarget4).Value = _LastRP1210DeviceCode
            End If

        Catch ex As Exception
            If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Error Updating Info Overall", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    <HandleProcessCorruptedStateExceptions>
    Public Sub OpenJ1939Connection()
        SyncLock _CloseRequestedLock
            ' For example, baud "250" on channel 2 gives "<protocol>:Baud=250,Channel=2".
            ' Channel 1 omits the Channel part. A channel missing from _setBaud throws here to
            ' the caller, outside any Try.
            Dim ClientConnectString As New StringBuilder(String.Format("{0}:Baud={1}", _USBProtocol, _setBaud(_nChannelNum)))
            If _nChannelNum <> 1 Then ClientConnectString.Append(String.Format(",Channel={0}", _nChannelNum))

            ' Does nothing while a close is pending or a client is already enabled, so
            ' repeated calls while connected have no effect.
            If CAN_RP1210_CloseRequested = False AndAlso CAN_RP1210_WasEnabled = False Then
                InitializeRP1210()

                If CAN_RP1210 Is Nothing Then Exit Sub

                Try
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Connecting", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    ' Device ID 1 is fixed. Every call after the first two passes zero.
                    CAN_J1939_CLIENTID = CAN_RP1210.pRP1210_ClientConnect.Invoke(IntPtr.Zero, &H1, ClientConnectString, &H0, &H0, &H0)
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Connected with '{CAN_J1939_CLIENTID}' & '{ClientConnectString.ToString}'", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                Catch ex1 As AccessViolationException
                    CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.ClientConnect - Managed Library Memory Corruption - Delay And try again.")
                    ' CAN_RP1210_WasEnabled is still False at this point, so cleanup performs
                    ' no client disconnect. It only clears the info tags and may free the
                    ' library, subject to its throttle.
                    CleanupRP1210()
                    ' This sleep holds _CloseRequestedLock, so a concurrent CloseRequested is
                    ' delayed by the full 6 s.
                    Thread.Sleep(6000)
                    Exit Sub
                Catch ex As Exception
                    Dim Message = "RP1210 - Failed issuing firmware request."
                    AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
                    Exit Sub
                End Try

                ' Client IDs are 0..127. Any other return value is an error code, which is
                ' reported as such.
                If CAN_J1939_CLIENTID < 0 OrElse CAN_J1939_CLIENTID > 127 Then
                    CAN_RP1210_ReportComFailure($"ClientID Exceeded Range, from ClientConnectString '{ClientConnectString.ToString()}' - Error Code: {CAN_J1939_CLIENTID}")
                    CleanupRP1210()
                    Thread.Sleep(6000)
                    Exit Sub
                End If
                ' Kept for the fallback disconnect in CleanupRP1210 after CAN_J1939_CLIENTID
                ' has been overwritten.
                CAN_J1939_CLIENTID_LastGood = CAN_J1939_CLIENTID
                CAN_RP1210_LastConnectTime = DateTime.Now

                Dim AllClaimed As Boolean = True
                Dim FailedClaims As New List(Of Byte)
                ' Every tool ID is attempted even after a failure so the log lists all failed
                ' IDs. An empty tool list counts as all claimed.
                For Each Tool_ID As Byte In CAN_J1939_TOOL_IDS
                    Try
                        Dim ClaimResult As Boolean = CAN_RP1210.ClaimJ1939Address(CAN_J1939_CLIENTID, Tool_ID)
                        If ClaimResult = False Then
                            AllClaimed = False
                            FailedClaims.Add(Tool_ID)
                        End If
                    Catch ex1 As AccessViolationException
                        CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.ClaimJ1939Address - Managed Library Memory Corruption - Delay And try again.")
                        CleanupRP1210()
                        Thread.Sleep(6000)
                        AllClaimed = False
                        ' Exit Sub inside SyncLock releases the lock.
                        Exit Sub
                    End Try
                Next

                If AllClaimed = True Then
                    Try
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - All Claimed", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

                        ' rVal is only logged. The connection is marked enabled whatever the
                        ' filter command returns.
                        Dim rVal As Short = CAN_RP1210.pRP1210_SendCommand.Invoke(CAN_RP1210.RP1210_Set_All_Filters_States_to_Pass, CAN_J1939_CLIENTID, New StringBuilder(100), 0)

                        ' From here on CleanupRP1210 will disconnect CAN_J1939_CLIENTID before
                        ' it frees the library.
                        CAN_RP1210_WasEnabled = True
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - All Filter states to pass: {rVal}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Catch ex1 As AccessViolationException
                        CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.SendCommand - Managed Library Memory Corruption - Delay And try again.")
                        CleanupRP1210()
                        Thread.Sleep(6000)
                        Exit Sub
                    End Try

                    Try
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Get Version and Hardware Status", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                        Dim maj_dll As New StringBuilder(255)
                        Dim min_dll As New StringBuilder(255)

                        Dim maj_api As New StringBuilder(255)
                        Dim min_api As New StringBuilder(255)
                        Try

                        Catch ex As Exception

                        End Try

                        Dim DLL_Fullversion As New StringBuilder(255)
                        Dim API_Fullversion As New StringBuilder(255)

                        Dim FW_Fullversion As New StringBuilder(255)
                        Try

                        Catch ex As Exception

                        End Try

                        Dim HW_Fullversion As New StringBuilder(255)
                        Try

                        Catch ex As Exception

                        End Try
                        Try
                            AllBeltadorTaglist.Tag(CAN_INFO_VersionTagFullName).Value = $"Version: DLL '{maj_dll}.{min_dll}' ; API '{maj_api}.{min_api}''"
                            AllBeltadorTaglist.Tag(CAN_INFO_DetailVersionTagFullName).Value = $"Detail Version: API '{API_Fullversion}' ; DLL '{DLL_Fullversion}' ; FW: '{FW_Fullversion}'"
                            AllBeltadorTaglist.Tag(CAN_INFO_HardwareTagFullName).Value = $"Hardware: '{HW_Fullversion}'"
                        Catch ex As Exception

                        End Try

                        Try

                        Catch ex As Exception
                            Dim Message = "RP1210 - Failed issuing firmware request."
                            AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
                        End Try

                    Catch ex1 As AccessViolationException
                        CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.SendCommand - Managed Library Memory Corruption - Delay And try again.")
                        CleanupRP1210()
                        Thread.Sleep(6000)
                        Exit Sub
                    End Try
                Else
                    Dim Message = $"RP1210 - Could not Claim Tool IDs of RP1210 Network. IDs failed to claim: {String.Join(",", FailedClaims)}"
                    AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationCheckpoint, 5, LogLevel.Info)
                    CAN_RP1210_ReportComFailure(Message)
                    CleanupRP1210()
                    Thread.Sleep(6000)
                    Exit Sub
                End If
            End If
        End SyncLock
    End Sub

#End Region

#End Region

End Module
