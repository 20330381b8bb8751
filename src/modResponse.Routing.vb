Imports System.IO
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags

' Hands each client request to the handler its command names, and sends the answers back.
Partial Module modResponse

    ''' <summary>
    ''' Called by RequestController's loop for each request. The command is the request's path:
    ''' a handler's name without "Respond" (READ, STARTCYCLE, SECURITYGETUSERLIST...), a few
    ''' names clients use for the same handlers, the name of a manual operation, or the path of a
    ''' file, which RespondHTTPFile serves. Anything else gets RespondBadCommand.
    ''' </summary>
    Public Sub HandleRequest(ByVal myRequest As Request)
        ' The command is matched after upper-casing, so "read" and "Read" both reach RespondRead.
        ' Some handlers answer to two names, such as REPLICATETABLEDATA and
        ' REPLICATETABLEDATATOSISTERSYSTEMS, or LAUNCHHMI and REQUESTLAUNCHHMI. Each handler gets
        ' only the request; the one exception is WRITETAGGROUP, which also passes its GROUPNAME
        ' query value.
        Select Case myRequest.MainCommand.ToUpper
            Case "SYNCDATA" : RespondSyncData(myRequest)
            Case "SETDATA" : RespondSetData(myRequest)
            Case "DELETEDATA" : RespondDeleteData(myRequest)
            Case "ALLTABLES" : RespondAllTables(myRequest)
            Case "CHILDROWSANDDETAILS" : RespondChildRowsAndDetails(myRequest)
            Case "REPLICATETABLEDATA", "REPLICATETABLEDATATOSISTERSYSTEMS" : RespondReplicateTableDataToSisterSystems(myRequest)
            Case "REPLICATECOMMAND", "REPLICATECOMMANDTOSISTERSYSTEMS" : RespondReplicateCommandToSisterSystems(myRequest)
            Case "RUNTHISMODEL" : RespondRunThisModel(myRequest)
            Case "RUNTHISMODELCOMPONENTS" : RespondRunThisModelComponents(myRequest)
            Case "ALLRECIPECOMPONENTS" : RespondAllRecipeComponents(myRequest)
            Case "ALLRECIPES" : RespondAllRecipes(myRequest)
            Case "SETGLOBALPRESET" : RespondSetGlobalPreset(myRequest)
            Case "UPDATEMULTIPLEMODELS" : RespondUpdateMultipleModels(myRequest)
            Case "IDLOOKUPS" : RespondIDLookups(myRequest)
            Case "XAML" : RespondXAML(myRequest)
            Case "ALLENVIRONMENTCOMPONENTS" : RespondAllEnvironmentComponents(myRequest)
            Case "UPDATEENVIRONMENTITEM" : RespondUpdateEnvironmentItem(myRequest)
            Case "ALLOUTPUTCOMPONENTS" : RespondAllOutputComponents(myRequest)
            Case "SCHEMA" : RespondSchema(myRequest)
            Case "UPDATEMAILCONFIGURATION" : RespondUpdateMailConfiguration(myRequest)
            Case "CRITICALCONFIGURATIONISSUES" : RespondCriticalConfigurationIssues(myRequest)
            Case "READ" : RespondRead(myRequest)
            Case "WRITE" : RespondWrite(myRequest)
            Case "WRITETAGGROUP" : RespondWriteTagGroup(myRequest, CStr(myRequest.QueryString("GROUPNAME")))
            Case "WRITESPECIFICTAGS" : RespondWriteSpecificTags(myRequest)
            Case "WRITEBIT" : RespondWriteBit(myRequest)
            Case "WRITEFLOWMETERCOIL" : RespondWriteFlowmeterCoil(myRequest)
            Case "SPECIALTAG" : RespondSpecialTag(myRequest)
            Case "GETBARCODE" : RespondGetBarcode(myRequest)
            Case "PUTFILE" : RespondPutFile(myRequest)
            Case "FILE" : RespondFile(myRequest)
            Case "REMOVEFILE" : RespondRemoveFile(myRequest)
            Case "DIRECTORY" : RespondDirectory(myRequest)
            Case "DIRECTORYINFO" : RespondDirectoryInfo(myRequest)
            Case "GETDRIVES" : RespondGetDrives(myRequest)
            Case "GETBACKUP" : RespondGetBackup(myRequest)
            Case "RESTART" : RespondRestart(myRequest)
            Case "ADDTOLOG" : RespondAddToLog(myRequest)
            Case "TOGGLEVISIBILITY" : RespondToggleVisibility(myRequest)
            Case "REQUESTRESPONDSCREENREQUEST" : RespondRequestRespondScreenRequest(myRequest)
            Case "REQUESTLAUNCHHMI", "LAUNCHHMI" : RespondRequestLaunchHMI(myRequest)
            Case "IGNOREDSVERSIONUPDATE" : RespondIgnoreDSVersionUpdate(myRequest)
            Case "DODSVERSIONUPDATE" : RespondDoDSVersionUpdate(myRequest)
            Case "CANCELDSUPDATETIMER" : RespondCancelDSUpdateTimer(myRequest)
            Case "STARTCYCLE" : RespondStartCycle(myRequest)
            Case "RESETALLCYCLES" : RespondResetAllCycles(myRequest)
            Case "PERFORMCUSTOMIZATION" : RespondPerformCustomization(myRequest)
            Case "REQUESTTABLEANNOTATIONRUN" : RespondRequestTableAnnotationRun(myRequest)
            Case "SENDDIRECT", "DIRECTSEND" : RespondDirectSend(myRequest)
            Case "MOBILESERVICEMODE" : RespondMobileServiceMode(myRequest)
            ' WORKORDER is answered by ModWorkOrder, not by a handler of this module.
            Case "WORKORDER" : ModWorkOrder.RespondWorkOrder(myRequest)
            Case "STARTSESSION", "SECURITYSTARTSESSION" : RespondSecurityStartSession(myRequest)
            Case "SECURITYUSERREQUEST" : RespondSecurityUserRequest(myRequest)
            Case "SECURITYGETUSERLIST" : RespondSecurityGetUserList(myRequest)
            Case "SECURITYGETGROUPLIST" : RespondSecurityGetGroupList(myRequest)
            Case "SECURITYGETGROUPSFORUSER" : RespondSecurityGetGroupsForUser(myRequest)
            Case "SECURITYGETPERMISSIONSFORUSER" : RespondSecurityGetPermissionsForUser(myRequest)
            Case "SECURITYGETPERMISSIONSFORGROUP" : RespondSecurityGetPermissionsForGroup(myRequest)
            Case "SECURITYCREATEUSER" : RespondSecurityCreateUser(myRequest)
            Case "SECURITYREMOVEUSER" : RespondSecurityRemoveUser(myRequest)
            Case "SECURITYCREATENEWGROUP" : RespondSecurityCreateNewGroup(myRequest)
            Case "SECURITYREMOVEGROUP" : RespondSecurityRemoveGroup(myRequest)
            Case "SECURITYADDUSERTOGROUP" : RespondSecurityAddUserToGroup(myRequest)
            Case "SECURITYREMOVEUSERFROMGROUP" : RespondSecurityRemoveUserFromGroup(myRequest)
            Case "SECURITYUPDATEGROUPPERMISSIONS" : RespondSecurityUpdateGroupPermissions(myRequest)
            Case "SECURITYUPDATEUSERPERMISSIONS" : RespondSecurityUpdateUserPermissions(myRequest)
            Case "SECURITYUPDATEUSERADMIN" : RespondSecurityUpdateUserAdmin(myRequest)
            Case "SECURITYUPDATEUSERDESCRIPTOR" : RespondSecurityUpdateUserDescriptor(myRequest)
            Case "SECURITYUPDATEUSERNAME" : RespondSecurityUpdateUserName(myRequest)
            Case "SECURITYUPDATEUSERPASSWORD" : RespondSecurityUpdateUserPassword(myRequest)
            Case "SECURITYUSINGCACHEDVERSION" : RespondSecurityUsingCachedVersion(myRequest)
            Case "SECURITYPERMISSIONNOTFOUND" : RespondSecurityPermissionNotFound(myRequest)
            ' Names that match no fixed command are checked in order: first manual operations,
            ' then files on disk. An operation whose name is also an existing file path is
            ' therefore run, not served. Both checks use MainCommand as sent, not upper-cased.
            Case Else
                Dim myOperation As Operation = FindManualOperation(myRequest.MainCommand)
                If myOperation IsNot Nothing Then
                    ' The handler gets the object that Functions.Clone returns, not the instance
                    ' that FindManualOperation found.
                    RespondManualOperation(myRequest, CType(Functions.Clone(myOperation), Operation))
                ElseIf File.Exists(myRequest.MainCommand) Then
                    ' File.Exists resolves a relative MainCommand against the process's current
                    ' directory.
                    RespondHTTPFile(myRequest)
                Else
                    ' The log records the whole OriginalRequest. The client's error text names
                    ' only MainCommand.
                    AllDataservLog.AddLogItem("Unrecognized request '" & myRequest.OriginalRequest & "'", LogItem.DataservEvents.RequestUnrecognized, LogLevel.Info)
                    RespondBadCommand(myRequest, "Unrecognized command '" & myRequest.MainCommand & "'")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends the answer to the request's client: browsers get it as an HTTP response and the
    ''' connection is closed; HMIs and other engines get the text as it is. The engine's own
    ''' DummyClient has no connection, so its answers go nowhere. A request that does not poll is
    ''' satisfied by its answer.
    ''' </summary>
    Public Sub Respond(ByVal myRequest As Request, ByVal sResponse As String)
        ' A request whose client or socket is Nothing, as with DummyClient, sends nothing. It is
        ' still logged as responded and still goes through the satisfaction step at the end.
        Dim myClient As Client = myRequest.Client
        Try
            If myClient IsNot Nothing AndAlso myClient.Socket IsNot Nothing Then
                ' A browser gets an HTTP header and its connection is closed after every answer.
                ' HMIs and engines keep their connection, so one client can receive many answers.
                If myClient.Type = Client.ClientType.Browser Then
                    myClient.Send(AddHTTPHeader(sResponse))
                    myClient.Close()
                Else
                    myClient.Send(sResponse)
                End If
            End If
            AllDataservLog.AddLogItem("Responded to request " & myRequest.GUID.ToString, LogItem.DataservEvents.ResponseCompleted, 1000, LogLevel.Trace)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to respond to request '" & myRequest.OriginalRequest & "'", LogItem.DataservEvents.ResponseFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            ' If sending fails, ForceSatisfied(True) is called whatever the poll interval. The
            ' PollInterval check below still runs after the catch.
            myRequest.ForceSatisfied(True)
        End Try
        ' Only non-polling requests are marked satisfied here. For example, PollInterval 0 or -1
        ' sets Satisfied True, while PollInterval 500 leaves Satisfied as it was, so a successful
        ' answer does not end a poll.
        If myRequest.PollInterval <= 0 Then myRequest.Satisfied = True
    End Sub

    ''' <summary>
    ''' An empty response DataSet in the engine's response schema.
    ''' </summary>
    Private Function CreateResponseDataSet() As DataSet
        ' A new DataSet is built on every call, so each caller fills its own copy of the schema's
        ' tables without touching another response.
        Dim ds As New DataSet()
        ' The tables and columns come from the embedded response schema resource. Only the schema
        ' is read, so the DataSet has no rows.
        ds.ReadXmlSchema(New StringReader(My.Resources.Schema_DataservResponse_v3_2))
        Return ds
    End Function

    ''' <summary>
    ''' The last values each polling TAGLIST read with USEDIFF=2 has sent, by request.
    ''' </summary>
    Private ReadOnly _sentTagStates As New Concurrent.ConcurrentDictionary(Of Guid, Dictionary(Of String, TagValueJsonDiff.SentTagState))

    ''' <summary>
    ''' The whole tag list. With USEDIFF=2 only the tags that changed since this request's last
    ''' answer are sent, as JSON; a poll with no change gets no answer.
    ''' </summary>
    Private Sub RespondReadTaglist(ByVal myRequest As Request)
        ' Only the exact query value "2" selects diff mode. Any other value, or a missing USEDIFF,
        ' sends the full list in format "1".
        If CStr(myRequest.QueryString("USEDIFF")) = "2" Then
            Dim previous As Dictionary(Of String, TagValueJsonDiff.SentTagState) = Nothing
            ' On a request's first poll there is no entry for its GUID, so previous stays Nothing
            ' and BuildDiffJson has no earlier state to compare against.
            _sentTagStates.TryGetValue(myRequest.GUID, previous)
            Dim json As String = TagValueJsonDiff.BuildDiffJson(AllDataservTaglist, previous)
            ' Whatever previous holds after BuildDiffJson is stored under this request's GUID. The
            ' next poll of the same request then diffs against what this poll sent. Each request
            ' GUID keeps separate state.
            _sentTagStates(myRequest.GUID) = previous
            ' A Nothing result, meaning no tag changed, sends no answer at all. Respond is not
            ' called, so Satisfied is not changed on this pass.
            If json IsNot Nothing Then RespondSerializedObject(myRequest, json, TagValueJsonDiff.ObjectClassName, "2", False)
        Else
            ' The full list is serialized to Base64 and tagged with the TagList type name and
            ' format "1", so the client knows how to deserialize it.
            RespondSerializedObject(myRequest, Functions.SerializeToBase64(AllDataservTaglist), GetType(TagList).ToString, "1", False)
        End If
    End Sub

    Private Sub RespondReadTagGroup(ByVal myRequest As Request)
        ' The group is looked up by its GROUPNAME query value. A Nothing result is answered with
        ' RespondBadCommand naming that value.
        Dim myGroup As TagGroup = AllDataservTaglist.TagGroups(CStr(myRequest.QueryString("GROUPNAME")))
        If myGroup Is Nothing Then
            RespondBadCommand(myRequest, "Unknown tag group '" & CStr(myRequest.QueryString("GROUPNAME")) & "'")
        Else
            ' The single group is sent in the same Base64 and format "1" form as the full list,
            ' tagged with the TagGroup type name.
            RespondSerializedObject(myRequest, Functions.SerializeToBase64(myGroup), GetType(TagGroup).ToString, "1", False)
        End If
    End Sub

    ''' <summary>
    ''' TAGNAME is the tag's full name (TAGGROUP::group::TAG::name), or its name within GROUPNAME.
    ''' </summary>
    Private Sub RespondTag(ByVal myRequest As Request)
        Dim sTagName As String = CStr(myRequest.QueryString("TAGNAME"))
        ' The test is whether the GROUPNAME key is present, not its value. With GROUPNAME present,
        ' TAGNAME is always taken as a name within that group, even when it is written as a full
        ' name.
        Dim myTag As Tag = If(myRequest.QueryString.ContainsKey("GROUPNAME"),
                              AllDataservTaglist.Tag(CStr(myRequest.QueryString("GROUPNAME")), sTagName),
                              AllDataservTaglist.Tag(sTagName))
        ' An unknown tag name, or a name given with the wrong group, gets RespondBadCommand and no
        ' serialized object.
        If myTag Is Nothing Then
            RespondBadCommand(myRequest, "Unknown tag '" & sTagName & "'")
        Else
            RespondSerializedObject(myRequest, Functions.SerializeToBase64(myTag), GetType(Tag).ToString, "1", False)
        End If
    End Sub

End Module
