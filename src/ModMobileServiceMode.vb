Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Net
Imports System.Threading
Imports AlveZa.Components
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags

''' <summary>
''' Runs a mobile service-mode handshake driven by query-string requests. A client asks for a
''' session, which becomes pending with a QR payload made of the PLC address and a new GUID.
''' Confirming that GUID drives the PLC into service mode and makes the session active, and
''' heartbeats then keep it alive. One session at a time lives in a module field guarded by
''' SessionLock, and every request first drops a pending session older than five minutes or an
''' active one whose heartbeats stopped or whose PLC left service mode. Session state is mirrored
''' into three runtime tags, and run-mode settings are read from HMI_SETTINGS.XML and cached until
''' the file changes.
''' </summary>
Public Module ModMobileServiceMode
    ''' <summary>
    ''' These are full tag paths, and their last segments must equal the names EnsureRuntimeTags
    ''' creates, because the setters look tags up by these paths.
    ''' </summary>
    Public Const TagRequestActive As String = "TAGGROUP::SpecialStreams::TAG::Mobile Service Mode Request Active"
    Public Const TagSessionActive As String = "TAGGROUP::SpecialStreams::TAG::Mobile Service Mode Session Active"
    Public Const TagQrPayload As String = "TAGGROUP::SpecialStreams::TAG::Mobile Service Mode Qr Payload"

    ''' <summary>
    ''' Used as the address part of the QR payload when no PLC with a network address is found.
    ''' </summary>
    Public Const NoPlcAddress As String = "NO-PLC"

    ''' <summary>
    ''' 300000 ms is five minutes, the life of a pending request before CleanupExpiredSessionLocked
    ''' discards it.
    ''' </summary>
    Private Const PendingTtlMs As Integer = 300000
    ''' <summary>
    ''' An active session whose last heartbeat is more than 10000 ms old counts as disconnected.
    ''' </summary>
    Private Const HeartbeatDisconnectMs As Integer = 10000
    ''' <summary>
    ''' TryEnterPlcServiceMode reads the run-mode tag every 500 ms until the 10000 ms timeout, so
    ''' about 20 reads at most per confirm.
    ''' </summary>
    Private Const PlcPollIntervalMs As Integer = 500
    Private Const PlcTransitionTimeoutMs As Integer = 10000

    ''' <summary>
    ''' None is only the default of a new session object; handlers create sessions as Pending and
    ''' confirm moves them to Active. A session ends by setting the field to Nothing, not by going
    ''' back to None.
    ''' </summary>
    Private Enum SessionState
        None
        Pending
        Active
    End Enum

    ''' <summary>
    ''' ExpiresAt is set when the session is requested and only bounds the pending phase; an active
    ''' session is kept alive by LastHeartbeat instead.
    ''' </summary>
    Private Class MobileServiceModeSession
        Public Property Guid As String = ""
        Public Property State As SessionState = SessionState.None
        Public Property RequestedAt As DateTime = DateTime.MinValue
        Public Property ConfirmedAt As DateTime = DateTime.MinValue
        Public Property LastHeartbeat As DateTime = DateTime.MinValue
        Public Property ClientIp As String = ""
        Public Property Allowed As Boolean = True
        Public Property QrPayload As String = ""
        Public Property ExpiresAt As DateTime = DateTime.MinValue
    End Class

    ''' <summary>
    ''' Parsed run-mode settings, with the UTC load time and source path that LoadHmiRunModeSettings
    ''' uses to decide whether the cached copy is still current.
    ''' </summary>
    Private Class HmiRunModeSettingsCache
        Public InServiceModeTag As String = ""
        Public RunModeTag As String = ""
        Public ServiceModeValues As New List(Of String)
        Public LoadedAt As DateTime = DateTime.MinValue
        Public SourcePath As String = ""
    End Class

    ''' <summary>
    ''' SessionLock guards Session and RevokedClientIps; methods whose names end in Locked expect
    ''' the caller to hold it already.
    ''' </summary>
    Private ReadOnly SessionLock As New Object()
    Private Session As MobileServiceModeSession = Nothing
    Private SettingsCache As HmiRunModeSettingsCache = Nothing
    ''' <summary>
    ''' Case-insensitive set of client IPs refused by request, confirm and heartbeat; HandleRevoke
    ''' adds entries and nothing in this module removes them.
    ''' </summary>
    Private ReadOnly RevokedClientIps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Makes sure the tags exist and drops expired sessions before dispatching, so every handler
    ''' sees current state. Any exception is logged and returned as a bad-command reply instead of
    ''' propagating to the caller.
    ''' </summary>
    Public Sub RespondMobileServiceMode(myRequest As Request)
        Try
            EnsureRuntimeTags()
            CleanupExpiredSession()

            If Not myRequest.QueryString.ContainsKey("Type") Then
                RespondBadCommand(myRequest, "Missing required query parameter 'Type'.")
                Exit Sub
            End If

            ' Trimming and lowercasing make the dispatch forgiving; for example, Type=" Confirm "
            ' reaches HandleConfirm.
            Dim typeValue As String = myRequest.QueryString("Type").ToString.Trim.ToLowerInvariant

            Select Case typeValue
                Case "request"
                    HandleRequest(myRequest)
                Case "confirm"
                    HandleConfirm(myRequest)
                Case "heartbeat"
                    HandleHeartbeat(myRequest)
                Case "exit"
                    HandleExit(myRequest)
                Case "deny"
                    HandleDeny(myRequest)
                Case "cancel"
                    HandleCancel(myRequest)
                Case "revoke"
                    HandleRevoke(myRequest)
                Case "status"
                    HandleStatus(myRequest)
                Case Else
                    RespondBadCommand(myRequest, "Unsupported MobileServiceMode Type '" & typeValue & "'.")
            End Select
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("MobileServiceMode handler failed.", LogItem.DataservEvents.RequestUnrecognized, ex.Message, ex.StackTrace, LogLevel.Info)
            RespondBadCommand(myRequest, "MobileServiceMode failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether a mobile service mode session is active and its GUID, or an empty string when inactive.
    ''' </summary>
    Public Function GetMobileServiceModeStatusSummary() As (IsActive As Boolean, Guid As String)
        ' Cleanup runs first so an expired or abandoned session is not reported as active; a
        ' session with Allowed set to False also reads as inactive.
        SyncLock SessionLock
            CleanupExpiredSessionLocked()
            If Session IsNot Nothing AndAlso Session.State = SessionState.Active AndAlso Session.Allowed Then
                Return (True, Session.Guid)
            End If
            Return (False, "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns whether a mobile service mode request is pending, with its QR payload and GUID.
    ''' </summary>
    Public Function GetMobileServiceModePendingSummary() As (IsPending As Boolean, QrPayload As String, Guid As String)
        ' Cleanup first, so a request past its five-minute expiry no longer shows up as pending.
        SyncLock SessionLock
            CleanupExpiredSessionLocked()
            If Session IsNot Nothing AndAlso Session.State = SessionState.Pending Then
                Return (True, Session.QrPayload, Session.Guid)
            End If
            Return (False, "", "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Checks run in order: disabled, then revoked IP, then busy. A new pending session is created
    ''' only when no session remains after cleanup.
    ''' </summary>
    Private Sub HandleRequest(myRequest As Request)
        If IsMobileServiceModeDisabled() Then
            RespondPayload(myRequest, "Allowed:False&Reason:Disabled&State:Disabled")
            Exit Sub
        End If

        If IsClientRevoked(GetClientIp(myRequest)) Then
            RespondRevoked(myRequest)
            Exit Sub
        End If

        SyncLock SessionLock
            CleanupExpiredSessionLocked()

            If Session IsNot Nothing Then
                If Session.State = SessionState.Active Then
                    RespondPayload(myRequest, "Allowed:False&Reason:Busy&State:Busy&Error:Another mobile service mode session is already in progress.")
                    Exit Sub
                End If
                ' When the same IP asks again, it gets the existing GUID, payload and original
                ' expiry back, so repeated requests do not restart the five-minute window. A
                ' different IP gets Busy.
                If Session.State = SessionState.Pending Then
                    Dim currentIp = GetClientIp(myRequest)
                    If String.Equals(Session.ClientIp, currentIp, StringComparison.OrdinalIgnoreCase) Then
                        RespondPayload(myRequest, "State:Pending&Guid:" & Session.Guid & "&QrPayload:" & Session.QrPayload & "&ExpiresAt:" & Session.ExpiresAt.ToString("o", CultureInfo.InvariantCulture))
                    Else
                        RespondPayload(myRequest, "Allowed:False&Reason:Busy&State:Busy&Error:Another mobile service mode session is already in progress.")
                    End If
                    Exit Sub
                End If
            End If

            ' With no usable PLC, the payload becomes "NO-PLC:" followed by the GUID in hyphenated
            ' D format.
            Dim plcAddress = GetPrimaryPlcIpAddress()
            Dim newGuid = Guid.NewGuid.ToString("D")
            ' Stored in UTC and compared against DateTime.UtcNow during cleanup.
            Dim expiresAt = DateTime.UtcNow.AddMilliseconds(PendingTtlMs)

            Session = New MobileServiceModeSession With {
                .Guid = newGuid,
                .State = SessionState.Pending,
                .RequestedAt = DateTime.UtcNow,
                .ClientIp = GetClientIp(myRequest),
                .Allowed = True,
                .QrPayload = plcAddress & ":" & newGuid,
                .ExpiresAt = expiresAt
            }

            ' Raises the request-active tag, lowers session-active and publishes the QR payload
            ' for display.
            ApplyPendingSessionTagsLocked(Session.QrPayload)

            AllBeltadorLog.AddLogItem($"MobileServiceMode request created. Guid={newGuid}; ClientIp={Session.ClientIp}; Qr={Session.QrPayload}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            RespondPayload(myRequest, "State:Pending&Guid:" & newGuid & "&QrPayload:" & Session.QrPayload & "&ExpiresAt:" & expiresAt.ToString("o", CultureInfo.InvariantCulture))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Confirm works in two locked phases around an unlocked PLC wait that can last up to ten
    ''' seconds. The second phase checks again that the same GUID is still pending, because a deny,
    ''' cancel, expiry or new request may have changed the session during the wait.
    ''' </summary>
    Private Sub HandleConfirm(myRequest As Request)
        If IsMobileServiceModeDisabled() Then
            RespondPayload(myRequest, "Allowed:False&Reason:Disabled&State:Disabled")
            Exit Sub
        End If

        If IsClientRevoked(GetClientIp(myRequest)) Then
            RespondRevoked(myRequest)
            Exit Sub
        End If

        Dim guid As String = GetQueryGuid(myRequest)
        If String.IsNullOrWhiteSpace(guid) Then
            RespondPayload(myRequest, "Allowed:False&State:Error&Error:Missing Guid parameter.")
            Exit Sub
        End If

        SyncLock SessionLock
            CleanupExpiredSessionLocked()
            If Session Is Nothing OrElse Session.State <> SessionState.Pending OrElse Not String.Equals(Session.Guid, guid, StringComparison.OrdinalIgnoreCase) Then
                RespondPayload(myRequest, "Allowed:False&State:Error&Error:No matching pending mobile service mode request.")
                Exit Sub
            End If
        End SyncLock

        ' redundantCommandSent is True when the PLC was already in service mode or when the
        ' write-and-wait succeeded; OrElse skips the write entirely in the first case.
        Dim alreadyInService As Boolean = IsPlcInServiceMode()
        Dim redundantCommandSent As Boolean = alreadyInService OrElse TryEnterPlcServiceMode()

        SyncLock SessionLock
            If Session Is Nothing OrElse Session.State <> SessionState.Pending OrElse Not String.Equals(Session.Guid, guid, StringComparison.OrdinalIgnoreCase) Then
                AllBeltadorLog.AddLogItem($"MobileServiceMode confirm aborted — pending session gone after PLC wait. Guid={guid}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                RespondPayload(myRequest, "Allowed:False&State:Error&Error:No matching pending mobile service mode request.")
                Exit Sub
            End If

            ' A failed wait gets one last read of the run-mode tag. If the PLC is still not in
            ' service mode, the session is discarded and all three tags are reset.
            If Not redundantCommandSent AndAlso Not IsPlcInServiceMode() Then
                ClearSessionLocked()
                ClearPendingSessionTagsLocked()
                SetSpecialStreamTagInt(TagSessionActive, 0)
                AllBeltadorLog.AddLogItem($"MobileServiceMode confirm failed — PLC did not enter service mode. Guid={guid}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                RespondPayload(myRequest, "Allowed:False&PlcTransitionOk:False&State:Error&Error:PLC did not transition to service mode.")
                Exit Sub
            End If

            ' Starting LastHeartbeat at confirm time gives the client ten seconds to send its
            ' first heartbeat; left at MinValue, IsHeartbeatExpiredLocked would treat the session
            ' as expired at once.
            Session.State = SessionState.Active
            Session.ConfirmedAt = DateTime.UtcNow
            Session.LastHeartbeat = DateTime.UtcNow
            Session.Allowed = True
            ClearPendingSessionTagsLocked()
            SetSpecialStreamTagInt(TagSessionActive, 1)
            AllBeltadorLog.AddLogItem($"MobileServiceMode confirmed. Guid={Session.Guid}; ClientIp={Session.ClientIp}; AlreadyInService={alreadyInService}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            RespondPayload(myRequest, "Allowed:True&State:Active&PlcTransitionOk:True&Guid:" & Session.Guid)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Renews only an active session whose GUID matches; the revoked-IP check comes before any
    ''' session lookup.
    ''' </summary>
    Private Sub HandleHeartbeat(myRequest As Request)
        If IsClientRevoked(GetClientIp(myRequest)) Then
            RespondRevoked(myRequest)
            Exit Sub
        End If

        Dim guid As String = GetQueryGuid(myRequest)
        If String.IsNullOrWhiteSpace(guid) Then
            RespondPayload(myRequest, "Allowed:False&State:Error&Error:Missing Guid parameter.")
            Exit Sub
        End If

        SyncLock SessionLock
            CleanupExpiredSessionLocked()
            If Session Is Nothing OrElse Session.State <> SessionState.Active OrElse Not String.Equals(Session.Guid, guid, StringComparison.OrdinalIgnoreCase) Then
                RespondPayload(myRequest, "Allowed:False&State:Error&Error:No active mobile service mode session.")
                Exit Sub
            End If

            If Not Session.Allowed Then
                RespondPayload(myRequest, "Allowed:False&State:Revoked&Guid:" & Session.Guid)
                Exit Sub
            End If

            If IsHeartbeatExpiredLocked(Session) Then
                Session.Allowed = False
                ClearSessionLocked()
                SetSpecialStreamTagInt(TagSessionActive, 0)
                AllBeltadorLog.AddLogItem("MobileServiceMode heartbeat expired on heartbeat call. Guid=" & guid, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                RespondPayload(myRequest, "Allowed:False&State:Disconnected&Guid:" & guid)
                Exit Sub
            End If

            ' Each successful heartbeat restarts the ten-second window; for example, beats at 0 s
            ' and 9 s keep the session alive, and the next one is due before 19 s.
            Session.LastHeartbeat = DateTime.UtcNow
            RespondPayload(myRequest, "Allowed:True&State:Active&Guid:" & Session.Guid)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends a pending or active session with a matching GUID. With no session, it only resets the
    ''' session-active tag, and a mismatched GUID changes nothing. The reply is Exited in every
    ''' case.
    ''' </summary>
    Private Sub HandleExit(myRequest As Request)
        Dim guid = GetQueryGuid(myRequest)
        SyncLock SessionLock
            If Session IsNot Nothing AndAlso SessionGuidMatchesLocked(guid) Then
                AllBeltadorLog.AddLogItem($"MobileServiceMode exit. Guid={Session.Guid}; ClientIp={Session.ClientIp}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ClearSessionLocked()
                SetSpecialStreamTagInt(TagSessionActive, 0)
            ElseIf Session Is Nothing Then
                SetSpecialStreamTagInt(TagSessionActive, 0)
            End If
        End SyncLock
        RespondPayload(myRequest, "State:Exited")
    End Sub

    ''' <summary>
    ''' Removes only a pending session with a matching GUID, but it clears the pending tags whatever
    ''' the GUID, and the reply is always Denied.
    ''' </summary>
    Private Sub HandleDeny(myRequest As Request)
        Dim guid = GetQueryGuid(myRequest)
        SyncLock SessionLock
            If Session IsNot Nothing AndAlso Session.State = SessionState.Pending AndAlso SessionGuidMatchesLocked(guid) Then
                AllBeltadorLog.AddLogItem($"MobileServiceMode deny. Guid={Session.Guid}; ClientIp={Session.ClientIp}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ClearSessionLocked()
            End If
            ClearPendingSessionTagsLocked()
        End SyncLock
        RespondPayload(myRequest, "State:Denied")
    End Sub

    ''' <summary>
    ''' The caller's IP and the GUID must both match the requester before the pending session is
    ''' dropped; otherwise nothing changes, yet the reply is still Cancelled.
    ''' </summary>
    Private Sub HandleCancel(myRequest As Request)
        Dim guid = GetQueryGuid(myRequest)
        Dim clientIp = GetClientIp(myRequest)
        SyncLock SessionLock
            If Session IsNot Nothing AndAlso Session.State = SessionState.Pending AndAlso String.Equals(Session.ClientIp, clientIp, StringComparison.OrdinalIgnoreCase) AndAlso SessionGuidMatchesLocked(guid) Then
                AllBeltadorLog.AddLogItem($"MobileServiceMode cancel. Guid={Session.Guid}; ClientIp={clientIp}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ClearSessionLocked()
                ClearPendingSessionTagsLocked()
            End If
        End SyncLock
        RespondPayload(myRequest, "State:Cancelled")
    End Sub

    ''' <summary>
    ''' Acts only on an active session with a matching GUID. The requester's IP is remembered so
    ''' that its later request, confirm and heartbeat calls get Revoked replies.
    ''' </summary>
    Private Sub HandleRevoke(myRequest As Request)
        Dim guid = GetQueryGuid(myRequest)
        Dim clientIp As String = ""
        SyncLock SessionLock
            If Session IsNot Nothing AndAlso Session.State = SessionState.Active AndAlso SessionGuidMatchesLocked(guid) Then
                clientIp = Session.ClientIp
                AllBeltadorLog.AddLogItem($"MobileServiceMode revoke. Guid={Session.Guid}; ClientIp={clientIp}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Session.Allowed = False
                ClearSessionLocked()
                SetSpecialStreamTagInt(TagSessionActive, 0)
                ' An empty IP, which GetClientIp returns when the endpoint cannot be read, is not
                ' stored; IsClientRevoked also ignores empty IPs.
                If Not String.IsNullOrWhiteSpace(clientIp) Then
                    RevokedClientIps.Add(clientIp)
                End If
            ElseIf Session Is Nothing Then
                SetSpecialStreamTagInt(TagSessionActive, 0)
            End If
        End SyncLock
        RespondPayload(myRequest, "State:Revoked")
    End Sub

    ''' <summary>
    ''' The requester sees, for example,
    ''' "State:Pending&amp;Guid:…&amp;QrPayload:…&amp;Allowed:True&amp;ExpiresAt:…", while other
    ''' clients get the same reply without Guid and QrPayload.
    ''' </summary>
    Private Sub HandleStatus(myRequest As Request)
        SyncLock SessionLock
            CleanupExpiredSessionLocked()
            If Session Is Nothing Then
                RespondPayload(myRequest, "State:Idle")
                Exit Sub
            End If

            Dim builder As New StringBuilder
            builder.Append("State:").Append(Session.State.ToString)
            ' Only the client that asked for the session is told its GUID and QR payload.
            If String.Equals(Session.ClientIp, GetClientIp(myRequest), StringComparison.OrdinalIgnoreCase) Then
                builder.Append("&Guid:").Append(Session.Guid)
                If Not String.IsNullOrWhiteSpace(Session.QrPayload) Then builder.Append("&QrPayload:").Append(Session.QrPayload)
            End If
            builder.Append("&Allowed:").Append(If(Session.Allowed, "True", "False"))
            ' An active session still reports the expiry set at request time, although that value
            ' no longer limits it after confirm.
            If Session.ExpiresAt > DateTime.MinValue Then builder.Append("&ExpiresAt:").Append(Session.ExpiresAt.ToString("o", CultureInfo.InvariantCulture))
            RespondPayload(myRequest, builder.ToString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replies are a fixed prefix followed by Key:Value pairs joined with ampersands, and values
    ''' are inserted as they are.
    ''' </summary>
    Private Sub RespondPayload(myRequest As Request, payload As String)
        RespondPlainXML(myRequest, "MobileServiceModeResponse?" & payload)
    End Sub

    ''' <summary>
    ''' Takes the lock because HandleRevoke adds to the set under the same lock.
    ''' </summary>
    Private Function IsClientRevoked(clientIp As String) As Boolean
        If String.IsNullOrWhiteSpace(clientIp) Then Return False
        SyncLock SessionLock
            Return RevokedClientIps.Contains(clientIp)
        End SyncLock
    End Function

    Private Sub RespondRevoked(myRequest As Request)
        RespondPayload(myRequest, "Allowed:False&State:Revoked")
    End Sub

    ''' <summary>
    ''' Disabled when the environment item's text is "true" in any case, or "-1", the integer form
    ''' of True in VB. A missing item or a null value leaves the feature enabled.
    ''' </summary>
    Private Function IsMobileServiceModeDisabled() As Boolean
        Dim envItem = AllBeltadorEnvironmentItems("MobileServiceModeDisable")
        If envItem Is Nothing OrElse envItem.Value Is Nothing Then Return False
        Dim val = envItem.Value.ToString
        Return String.Equals(val, "true", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(val, "-1", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the first PLC in enumeration order whose address is not blank and does not start
    ''' with COM, in any case, so serial-port PLCs are skipped.
    ''' </summary>
    Private Function GetPrimaryPlcIpAddress() As String
        For Each myPLC As BeltadorPLC.PLC In AllBeltadorPLCs
            If myPLC Is Nothing OrElse String.IsNullOrWhiteSpace(myPLC.IPAddress) Then Continue For
            If myPLC.IPAddress.ToUpperInvariant.StartsWith("COM") Then Continue For
            Return myPLC.IPAddress
        Next
        Return NoPlcAddress
    End Function

    ''' <summary>
    ''' Reads the remote address from the request's socket. Any failure, including a cast failure
    ''' when the endpoint is not an IPEndPoint, yields "".
    ''' </summary>
    Private Function GetClientIp(myRequest As Request) As String
        Try
            If myRequest?.Client?.Socket?.RemoteEndPoint IsNot Nothing Then
                Dim endpoint = CType(myRequest.Client.Socket.RemoteEndPoint, IPEndPoint)
                Return endpoint.Address.ToString
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Trimmed but kept in its original case, because every GUID comparison in this module ignores
    ''' case.
    ''' </summary>
    Private Function GetQueryGuid(myRequest As Request) As String
        If myRequest.QueryString.ContainsKey("Guid") Then Return myRequest.QueryString("Guid").ToString.Trim
        Return ""
    End Function

    ''' <summary>
    ''' Locking wrapper around CleanupExpiredSessionLocked for the request entry point.
    ''' </summary>
    Private Sub CleanupExpiredSession()
        SyncLock SessionLock
            CleanupExpiredSessionLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Three checks, at most one of which acts: a pending session past ExpiresAt, an active session
    ''' whose PLC is no longer in service mode, or an active session whose heartbeat is over ten
    ''' seconds old. While a session is active, each call reads the run-mode tag.
    ''' </summary>
    Private Sub CleanupExpiredSessionLocked()
        If Session Is Nothing Then Exit Sub

        If Session.State = SessionState.Pending AndAlso DateTime.UtcNow > Session.ExpiresAt Then
            AllBeltadorLog.AddLogItem($"MobileServiceMode pending expired. Guid={Session.Guid}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            ClearSessionLocked()
            ClearPendingSessionTagsLocked()
            Exit Sub
        End If

        ' This also ends the session when no RunModeTag is configured, because IsPlcInServiceMode
        ' returns False in that case.
        If Session.State = SessionState.Active AndAlso Not IsPlcInServiceMode() Then
            AllBeltadorLog.AddLogItem($"MobileServiceMode cleared — PLC left service mode. Guid={Session.Guid}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            ClearSessionLocked()
            SetSpecialStreamTagInt(TagSessionActive, 0)
            Exit Sub
        End If

        If Session.State = SessionState.Active AndAlso IsHeartbeatExpiredLocked(Session) Then
            AllBeltadorLog.AddLogItem($"MobileServiceMode cleared — heartbeat timeout. Guid={Session.Guid}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            Session.Allowed = False
            ClearSessionLocked()
            SetSpecialStreamTagInt(TagSessionActive, 0)
        End If
    End Sub

    ''' <summary>
    ''' A blank GUID never matches, so exit, deny, cancel and revoke without a Guid parameter leave
    ''' the session alone.
    ''' </summary>
    Private Function SessionGuidMatchesLocked(guid As String) As Boolean
        If Session Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(guid) Then Return False
        Return String.Equals(Session.Guid, guid, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' MinValue counts as expired, and the test is strictly greater-than: a heartbeat exactly 10000
    ''' ms old is still alive, while one 10001 ms old is expired.
    ''' </summary>
    Private Function IsHeartbeatExpiredLocked(sess As MobileServiceModeSession) As Boolean
        If sess Is Nothing OrElse sess.State <> SessionState.Active Then Return False
        If sess.LastHeartbeat = DateTime.MinValue Then Return True
        Return (DateTime.UtcNow - sess.LastHeartbeat).TotalMilliseconds > HeartbeatDisconnectMs
    End Function

    ''' <summary>
    ''' Only drops the field; callers reset the tags themselves afterwards.
    ''' </summary>
    Private Sub ClearSessionLocked()
        Session = Nothing
    End Sub

    ''' <summary>
    ''' Creates the SpecialStreams group and its three tags if they are missing. It runs at the
    ''' start of every request and before every tag write, so the writers always find their tags.
    ''' </summary>
    Private Sub EnsureRuntimeTags()
        If AllBeltadorTaglist.TagGroups("SpecialStreams") Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup("SpecialStreams", "N/A", -1, ""))
        End If
        EnsureSpecialStreamIntTag("Mobile Service Mode Request Active")
        EnsureSpecialStreamIntTag("Mobile Service Mode Session Active")
        EnsureSpecialStreamStrTag("Mobile Service Mode Qr Payload")
    End Sub

    Private Sub EnsureSpecialStreamStrTag(tagName As String)
        Dim myFullTagPath As String = "TAGGROUP::SpecialStreams::TAG::" & tagName
        If AllBeltadorTaglist.Tag(myFullTagPath) Is Nothing Then
            ' Checks the full path first, so a string tag is added only once.
            AllBeltadorTaglist.TagGroups("SpecialStreams").Tags.Add(
                New Tag(tagName, "SpecialStreams", "N/A", Tag.Tag_Type.STR, -1, "", Nothing))
        End If
    End Sub

    Private Sub EnsureSpecialStreamIntTag(tagName As String)
        Dim myFullTagPath As String = "TAGGROUP::SpecialStreams::TAG::" & tagName
        If AllBeltadorTaglist.Tag(myFullTagPath) Is Nothing Then
            ' Same as the string helper, but adds an integer tag.
            AllBeltadorTaglist.TagGroups("SpecialStreams").Tags.Add(
                New Tag(tagName, "SpecialStreams", "N/A", Tag.Tag_Type.Int, -1, "", Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Looks the tag up by path and silently does nothing if it is missing. It writes only when the
    ''' value changes; a current value that does not parse counts as 0, so writing 0 over "abc" is
    ''' skipped.
    ''' </summary>
    Private Sub SetSpecialStreamTagInt(fullTagPath As String, value As Integer)
        EnsureRuntimeTags()
        Dim myTag As Tag = TryCast(RegularExpression.Parse(fullTagPath, Nothing), Tag)
        If myTag Is Nothing Then Exit Sub

        Dim currentValue As Integer = 0
        If myTag.Value IsNot Nothing Then
            Integer.TryParse(myTag.Value.ToString, currentValue)
        End If

        If currentValue = value Then Exit Sub
        myTag.Value = value
    End Sub

    Private Sub SetSpecialStreamTagStr(fullTagPath As String, value As String)
        EnsureRuntimeTags()
        Dim myTag As Tag = TryCast(RegularExpression.Parse(fullTagPath, Nothing), Tag)
        If myTag Is Nothing Then Exit Sub

        Dim newValue As String = If(value, "")
        ' Convert.ToString gives "" for Nothing, so a null tag and an empty new value count as
        ' equal and no write happens.
        If String.Equals(Convert.ToString(myTag.Value), newValue, StringComparison.Ordinal) Then Exit Sub
        myTag.Value = newValue
    End Sub

    ''' <summary>
    ''' Marks the request as pending, clears any session-active flag and publishes the payload the
    ''' mobile client scans.
    ''' </summary>
    Private Sub ApplyPendingSessionTagsLocked(qrPayload As String)
        SetSpecialStreamTagInt(TagRequestActive, 1)
        SetSpecialStreamTagInt(TagSessionActive, 0)
        SetSpecialStreamTagStr(TagQrPayload, qrPayload)
    End Sub

    Private Sub ClearPendingSessionTagsLocked()
        SetSpecialStreamTagInt(TagRequestActive, 0)
        SetSpecialStreamTagStr(TagQrPayload, "")
    End Sub

    ''' <summary>
    ''' Reuses the cache when the path is the same and the file has not been written since the load.
    ''' A missing file gives empty settings, and these are rebuilt on every call because the reuse
    ''' check requires the file to exist.
    ''' </summary>
    Private Function LoadHmiRunModeSettings() As HmiRunModeSettingsCache
        Dim xmlPath As String = Path.Combine(Global.AlveZa.Global.Configuration.ConfigurationDataPath, "HMI_SETTINGS.XML")

        If SettingsCache IsNot Nothing AndAlso String.Equals(SettingsCache.SourcePath, xmlPath, StringComparison.OrdinalIgnoreCase) Then
            Try
                If File.Exists(xmlPath) Then
                    Dim lastWrite As DateTime = File.GetLastWriteTimeUtc(xmlPath)
                    ' Both times are UTC. LoadedAt is stamped before the file is read, so a write
                    ' during the read carries a later time and triggers a reload on the next call.
                    If lastWrite <= SettingsCache.LoadedAt Then
                        Return SettingsCache
                    End If
                End If
            Catch
            End Try
        End If

        Dim result As New HmiRunModeSettingsCache With {
            .SourcePath = xmlPath,
            .LoadedAt = DateTime.UtcNow
        }

        If Not File.Exists(xmlPath) Then
            SettingsCache = result
            Return result
        End If

        Try
            Dim ds As New DataSet
            ds.ReadXml(xmlPath)
            Dim myTable As DataTable = ds.Tables("HMISettings")
            ' Only the first HMISettings row is used. A blank ServiceModeValue defaults to "3";
            ' otherwise the comma list is trimmed, with blanks and exact duplicates dropped, so
            ' "3, 4,,3" becomes 3 and 4. A missing column throws, and the fields filled so far are
            ' kept and cached.
            If myTable IsNot Nothing AndAlso myTable.Rows.Count > 0 Then
                Dim row As DataRow = myTable.Rows(0)
                result.InServiceModeTag = Convert.ToString(row("InServiceModeTag")).Trim
                result.RunModeTag = Convert.ToString(row("RunModeTag")).Trim
                Dim serviceModeRaw As String = Convert.ToString(row("ServiceModeValue")).Trim
                If String.IsNullOrWhiteSpace(serviceModeRaw) Then
                    result.ServiceModeValues.Add("3")
                Else
                    For Each part As String In serviceModeRaw.Split(","c)
                        Dim v = part.Trim
                        If v <> "" AndAlso Not result.ServiceModeValues.Contains(v) Then
                            result.ServiceModeValues.Add(v)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("MobileServiceMode: failed reading HMI_SETTINGS.XML.", LogItem.DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        SettingsCache = result
        Return result
    End Function

    ''' <summary>
    ''' Returns False when the run-mode tag is unconfigured or does not resolve. An empty value
    ''' list, as happens when the file is missing, falls back to "3" in the cached object.
    ''' </summary>
    Private Function IsPlcInServiceMode() As Boolean
        Dim settings = LoadHmiRunModeSettings()
        If String.IsNullOrWhiteSpace(settings.RunModeTag) Then Return False
        If settings.ServiceModeValues.Count = 0 Then settings.ServiceModeValues.Add("3")

        Dim myTag As Tag = TryCast(RegularExpression.Parse(settings.RunModeTag, Nothing), Tag)
        If myTag Is Nothing Then Return False

        Return MatchesServiceModeValue(myTag.Value, settings.ServiceModeValues)
    End Function

    ''' <summary>
    ''' Writes "1" to the in-service tag, then polls the run-mode tag until it shows a service
    ''' value. It returns False on a nonzero write code or after ten seconds, and it blocks the
    ''' calling thread, which is why HandleConfirm calls it outside the lock.
    ''' </summary>
    Private Function TryEnterPlcServiceMode() As Boolean
        Dim settings = LoadHmiRunModeSettings()
        If String.IsNullOrWhiteSpace(settings.InServiceModeTag) OrElse String.IsNullOrWhiteSpace(settings.RunModeTag) Then Return False
        If settings.ServiceModeValues.Count = 0 Then settings.ServiceModeValues.Add("3")

        Dim writeRC As Integer = modMainProgram.WriteSpecificTag(settings.InServiceModeTag, "1")
        If writeRC <> 0 Then Return False

        ' Environment.TickCount is in milliseconds, so the deadline is ten seconds after the
        ' write.
        Dim deadlineMs As Integer = Environment.TickCount + PlcTransitionTimeoutMs
        While Environment.TickCount < deadlineMs
            Dim myTag As Tag = TryCast(RegularExpression.Parse(settings.RunModeTag, Nothing), Tag)
            If myTag IsNot Nothing AndAlso MatchesServiceModeValue(myTag.Value, settings.ServiceModeValues) Then
                Return True
            End If
            Thread.Sleep(PlcPollIntervalMs)
        End While

        Return False
    End Function

    ''' <summary>
    ''' Compares the value as trimmed text, ignoring case; for example, an Integer 3 or the string "
    ''' 3 " matches the default "3". A null value never matches.
    ''' </summary>
    Private Function MatchesServiceModeValue(value As Object, serviceModeValues As List(Of String)) As Boolean
        If value Is Nothing Then Return False
        Dim current As String = Convert.ToString(value).Trim
        Return serviceModeValues.Any(Function(serviceModeValue) String.Equals(serviceModeValue, current, StringComparison.OrdinalIgnoreCase))
    End Function

End Module
