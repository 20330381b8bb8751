Imports DataservCommunications
Imports AlveZa.Components.Communications
Imports AlveZa.[Global]
Imports DataservLog
Imports DataservSecurity

Partial Module modResponse
    ''' <summary>
    ''' Returns the full user list to a client whose request passes CheckSession. The list is
    ''' serialized to Base64 and sent together with its runtime type name, not as plain text. When
    ''' CheckSession returns False, the empty Else branch means this handler sends no reply of its
    ''' own.
    ''' </summary>
    Private Sub RespondSecurityGetUserList(ByVal myRequest As Request)
        ' This log entry is written only when verbose logging is on, and before the session check,
        ' so rejected requests are recorded too. It holds the command, the request GUID, the raw
        ' request text and the client socket's remote endpoint.
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            ' SecurityManager is reached through getInstance, so every handler in this module
            ' works against the same shared instance.
            Dim q As List(Of DataservSecurity.DataservUser) = SecurityManager.getInstance.GetUserList
            ' q.GetType.ToString yields the runtime type name. For this list it is
            ' "System.Collections.Generic.List`1[DataservSecurity.DataservUser]", the same string
            ' passed to RespondSerializedObject below.
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with Object type: " & q.GetType.ToString & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            ' The type name sent alongside the Base64 payload comes from the object actually
            ' serialized. If the declared type of q changes, the name the client receives changes
            ' with it.
            RespondSerializedObject(myRequest, SerializeToBase64(q), q.GetType.ToString, "1", False)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Follows the same session-check, log and serialize path as the user list, but the payload is
    ''' a List(Of String) of group names.
    ''' </summary>
    Private Sub RespondSecurityGetGroupList(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            ' Because the list holds only strings, the reply carries no per-group detail beyond
            ' the names.
            Dim q As List(Of String) = SecurityManager.getInstance.GetGroupList
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with Object type: " & q.GetType.ToString & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            ' Here the type name sent is "System.Collections.Generic.List`1[System.String]".
            RespondSerializedObject(myRequest, SerializeToBase64(q), q.GetType.ToString, "1", False)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Unlike every other handler in this module, this one neither checks the session nor writes a
    ''' log entry. It answers with the Boolean from GetIsUsingCached turned into text, so the reply
    ''' body is either "True" or "False".
    ''' </summary>
    Private Sub RespondSecurityUsingCachedVersion(ByVal myRequest As Request)
        Dim q As Boolean = SecurityManager.getInstance.GetIsUsingCached
        RespondPlainXML(myRequest, q.ToString)
    End Sub
    ''' <summary>
    ''' Looks up the permission levels of the single user named by the USERNAME query value. It
    ''' sends them back as a serialized PermissionLevels object rather than as text.
    ''' </summary>
    Private Sub RespondSecurityGetPermissionsForUser(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            ' The USERNAME value is passed on as read, with no trimming, case change or existence
            ' check in this handler.
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            ' GetUserPermissions returns an object whose Result is read in line, so the reply is
            ' built only after that value is available.
            Dim q As PermissionLevels = SecurityManager.getInstance.GetUserPermissions(username).Result
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with Object type: " & q.GetType.ToString & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondSerializedObject(myRequest, SerializeToBase64(q), q.GetType.ToString, "1", False)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Group counterpart of the user-permission lookup. GROUPNAME selects the group, and the
    ''' PermissionLevels result is serialized the same way.
    ''' </summary>
    Private Sub RespondSecurityGetPermissionsForGroup(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim groupname As String = CStr(myRequest.QueryString.Item("GROUPNAME"))
            ' As with the user lookup, Result is read in line before anything is logged or sent.
            Dim q As PermissionLevels = SecurityManager.getInstance.GetGroupPermissions(groupname).Result
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with Object type: " & q.GetType.ToString & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondSerializedObject(myRequest, SerializeToBase64(q), q.GetType.ToString, "1", False)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Creates a user from the USERNAME, PASSWORD and ISADMIN query values plus an optional
    ''' DESCRIPTOR. It answers with whatever string CreateNewUser returns.
    ''' </summary>
    Private Sub RespondSecurityCreateUser(ByVal myRequest As Request)
        ' Unlike most handlers here, this log line leaves out OriginalRequest, so the PASSWORD
        ' query value is not written to the log.
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            Dim password As String = ""
            ' A URI value of exactly "TRUE" means PASSWORD arrives percent-escaped and is
            ' unescaped before Decrypt; for example "ab%2Bc" becomes "ab+c". Any other URI value
            ' sends the raw query text straight to Decrypt. The order matters, because Decrypt
            ' must see the unescaped text.
            If myRequest.QueryString.Item("URI") = "TRUE" Then
                password = SecurityManager.Decrypt(Uri.UnescapeDataString(CStr(myRequest.QueryString.Item("PASSWORD"))))
            Else
                password = SecurityManager.Decrypt(myRequest.QueryString.Item("PASSWORD"))
            End If
            ' CBool on a string accepts "True" or "False" in any letter case, and numeric text
            ' where "0" gives False and "1" gives True. Other text raises InvalidCastException.
            Dim admin As Boolean = CBool(myRequest.QueryString.Item("ISADMIN"))
            Dim descriptor As String = ""
            ' DESCRIPTOR is optional for this command. When the key is absent, descriptor stays an
            ' empty string and the user is still created.
            If myRequest.QueryString.ContainsKey("DESCRIPTOR") Then
                descriptor = CStr(myRequest.QueryString.Item("DESCRIPTOR"))
            End If
            Dim q As String = SecurityManager.getInstance.CreateNewUser(username, password, admin, descriptor)
            ' The result string q is logged verbatim and then sent verbatim, so the client sees
            ' exactly what CreateNewUser returned.
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Removes the user named by USERNAME and relays RemoveUser's result string to the client as
    ''' plain XML.
    ''' </summary>
    Private Sub RespondSecurityRemoveUser(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            ' Whatever RemoveUser reports, success text or otherwise, is passed through unchanged;
            ' this handler does not inspect it.
            Dim q As String = SecurityManager.getInstance.RemoveUser(username)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Renames a user. The new name is read first and the old name second, but UpdateUsername takes
    ''' them as (old, new), so swapping the arguments would rename in the wrong direction.
    ''' </summary>
    Private Sub RespondSecurityUpdateUserName(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim newname As String = CStr(myRequest.QueryString.Item("NEWUSERNAME"))
            Dim oldname As String = CStr(myRequest.QueryString.Item("OLDUSERNAME"))

            ' For OLDUSERNAME "ann" and NEWUSERNAME "anna", the call is UpdateUsername("ann",
            ' "anna").
            Dim q As String = SecurityManager.getInstance.UpdateUsername(oldname, newname)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Replaces a user's descriptor. Unlike the create command, DESCRIPTOR is read here without a
    ''' ContainsKey check, so this command expects the key to be present.
    ''' </summary>
    Private Sub RespondSecurityUpdateUserDescriptor(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            Dim descriptor As String = CStr(myRequest.QueryString.Item("DESCRIPTOR"))
            ' The result of UpdateUserDescriptor is relayed unchanged as the reply body.
            Dim q As String = SecurityManager.getInstance.UpdateUserDescriptor(username, descriptor)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Sets or clears the admin flag for USERNAME.
    ''' </summary>
    Private Sub RespondSecurityUpdateUserAdmin(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            ' ISADMIN goes through CBool, as in the create command, so the same accepted values
            ' apply.
            Dim admin As Boolean = CBool(myRequest.QueryString.Item("ISADMIN"))

            Dim q As String = SecurityManager.getInstance.UpdateUserAdmin(username, admin)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Sets a new password for USERNAME. NEWPASSWORD follows the same URI and Decrypt handling as
    ''' PASSWORD in the create command.
    ''' </summary>
    Private Sub RespondSecurityUpdateUserPassword(ByVal myRequest As Request)

        ' As in the create command, OriginalRequest is left out of this log line, keeping
        ' NEWPASSWORD out of the log.
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            Dim newpassword As String = ""
            ' Unescaping happens only when URI equals "TRUE", and it must come before Decrypt. A
            ' value escaped by the client but sent without that flag reaches Decrypt still
            ' escaped.
            If myRequest.QueryString.Item("URI") = "TRUE" Then
                newpassword = SecurityManager.Decrypt(Uri.UnescapeDataString(CStr(myRequest.QueryString.Item("NEWPASSWORD"))))
            Else
                newpassword = SecurityManager.Decrypt(myRequest.QueryString.Item("NEWPASSWORD"))

            End If
            ' UpdateUserPassword receives the decrypted text, never the value as it arrived on the
            ' wire.
            Dim q As String = SecurityManager.getInstance.UpdateUserPassword(username, newpassword)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Adds the user named by USERNAME to the group named by GROUPNAME. Both names come straight
    ''' from the query string.
    ''' </summary>
    Private Sub RespondSecurityAddUserToGroup(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            Dim groupname As String = CStr(myRequest.QueryString.Item("GROUPNAME"))
            ' The membership change and its outcome message both come from AddUserToGroup. This
            ' handler only relays the message.
            Dim q As String = SecurityManager.getInstance.AddUserToGroup(username, groupname)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Reverse of AddUserToGroup, taking the same two query values and giving the same plain-XML
    ''' reply.
    ''' </summary>
    Private Sub RespondSecurityRemoveUserFromGroup(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            Dim groupname As String = CStr(myRequest.QueryString.Item("GROUPNAME"))

            ' Argument order is (username, groupname), matching the add command.
            Dim q As String = SecurityManager.getInstance.RemoveUserFromGroup(username, groupname)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Creates a group named by GROUPNAME and relays CreateNewGroup's result string.
    ''' </summary>
    Private Sub RespondSecurityCreateNewGroup(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim groupname As String = CStr(myRequest.QueryString.Item("GROUPNAME"))
            ' Any handling of a duplicate or empty group name is left to CreateNewGroup; this
            ' handler passes the value through untouched.
            Dim q As String = SecurityManager.getInstance.CreateNewGroup(groupname)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Deletes the group named by GROUPNAME and relays RemoveGroup's result string.
    ''' </summary>
    Private Sub RespondSecurityRemoveGroup(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim groupname As String = CStr(myRequest.QueryString.Item("GROUPNAME"))

            ' What happens to the group's members or permissions is decided inside RemoveGroup,
            ' not here.
            Dim q As String = SecurityManager.getInstance.RemoveGroup(groupname)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Grants or denies one named permission for a user, using the USERNAME, PERMISSION and ALLOWED
    ''' query values.
    ''' </summary>
    Private Sub RespondSecurityUpdateUserPermissions(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim username As String = CStr(myRequest.QueryString.Item("USERNAME"))
            Dim permission As String = CStr(myRequest.QueryString.Item("PERMISSION"))
            ' ALLOWED is converted with CBool, so "True" grants and "False" denies, and numeric
            ' text follows the zero-is-False rule.
            Dim allowed As Boolean = CBool(myRequest.QueryString.Item("ALLOWED"))

            ' For USERNAME "ann", PERMISSION "Reports" and ALLOWED "True", the call is
            ' ChangeUserPermission("ann", "Reports", True).
            Dim q As String = SecurityManager.getInstance.ChangeUserPermission(username, permission, allowed)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Passes the PERMISSION name to PermissionWasNotPresent and answers with fixed text built
    ''' around that name, not with a result from the security manager.
    ''' </summary>
    Private Sub RespondSecurityPermissionNotFound(ByVal myrequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myrequest.BeltadorCommand.ToString & ") (" & myrequest.GUID.ToString & ") ." & vbCrLf & myrequest.OriginalRequest & vbCrLf & " from: " & myrequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myrequest) Then
            Dim permission As String = CStr(myrequest.QueryString.Item("PERMISSION"))
            ' Call discards any return value, so the reply cannot reflect whether the permission
            ' was actually added.
            Call SecurityManager.getInstance.PermissionWasNotPresent(permission)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myrequest.BeltadorCommand.ToString & ") (" & myrequest.GUID.ToString & ") with Attempted to Add ' " & permission & " ' to list of permissions. ." & vbCrLf & vbCrLf & " from: " & myrequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            ' For PERMISSION "Reports" the client receives "Attempted to Add ' Reports ' to list
            ' of permissions.", with a space inside each quote. The verbose log line above carries
            ' the same wording.
            RespondPlainXML(myrequest, "Attempted to Add ' " & permission & " ' to list of permissions.")
        Else

        End If

    End Sub
    ''' <summary>
    ''' Group counterpart of the user-permission change. GROUPNAME replaces USERNAME, while
    ''' PERMISSION and ALLOWED are read the same way.
    ''' </summary>
    Private Sub RespondSecurityUpdateGroupPermissions(ByVal myRequest As Request)
        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & myRequest.OriginalRequest & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        If CheckSession(myRequest) Then
            Dim groupname As String = CStr(myRequest.QueryString.Item("GROUPNAME"))
            Dim permission As String = CStr(myRequest.QueryString.Item("PERMISSION"))
            Dim allowed As Boolean = CBool(myRequest.QueryString.Item("ALLOWED"))

            ' ChangeGroupPermission takes (groupname, permission, allowed), mirroring the user
            ' version's argument order.
            Dim q As String = SecurityManager.getInstance.ChangeGroupPermission(groupname, permission, allowed)
            If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Responding to Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") with " & q & " ." & vbCrLf & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.SecurityResponse, "", "", LogLevel.Info)

            RespondPlainXML(myRequest, q)
        Else

        End If

    End Sub
End Module
