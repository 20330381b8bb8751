' Takes incoming client requests, expands "%%" inserts in their main command and query string,
' validates them against the shared AllBeltadorRequests collection, and runs each accepted request
' on its own background task until it is satisfied. AddRequest preprocesses outside any lock,
' calls ValidateRequest under RequestLock (which rejects repeats and adds the request), and only
' then calls NotifyRequestAdded. RequestAdded starts HandleRequestLoop on a task and prunes idle
' clients at most once per CleanupIntervalSeconds. HandleRequestLoop removes the request from the
' collection, under RequestLock, once it is satisfied.
Imports System.Threading
Imports AlveZa.Components.Communications

Module RequestController
    ''' <summary>
    ''' Minimum spacing between client cleanups: with 5, calls at 0 s and 3 s run one cleanup, and a
    ''' call at 6 s runs another.
    ''' </summary>
    Private Const CleanupIntervalSeconds As Double = 5
    Private ReadOnly CleanupThrottleLock As New Object()
    ''' <summary>
    ''' Starting at MinValue makes the first elapsed-time check huge, so the first cleanup always
    ''' runs.
    ''' </summary>
    Private _lastCleanupUtc As DateTime = DateTime.MinValue

    '=============================
    ' Controls requests from clients and deals with them according to their validity
    '=============================
    ''' <summary>
    ''' Controls requests from clients and deals with them according to their validity
    ''' </summary>
    ''' <param name="sender">Object requesting the add function</param>
    ''' <param name="myRequest">The request object to be added</param>
    Public Sub AddRequest(sender As Object, myRequest As AlveZa.Components.Communications.Request)
        If IsVerboseLogging Then
            AllBeltadorLog.AddLogItem(
                "Received request (" & myRequest.GUID.ToString() & ") from " & If(sender Is DummyClient, "Dummy Client", myRequest.Client.Socket.RemoteEndPoint.ToString()) & vbCrLf & myRequest.OriginalRequest,
                LogItem.DataservEvents.RequestRecieved, 1000, LogLevel.Info)
        End If

        ' Inserts are parsed only when the marker is present; if parsing fails, the unparsed
        ' command is kept and processing continues.
        If myRequest.MainCommand.Contains("%%") Then
            Try
                myRequest.MainCommand = RegularExpression.ParseInserts(myRequest.MainCommand)
                If IsVerboseLogging Then
                    AllBeltadorLog.AddLogItem("Parsed Inserts on Main Command, new value is: '" & myRequest.MainCommand & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                End If

            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Failed to parse inserts on main command, this request will most likely fail.", LogItem.DataservEvents.RequestParseFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End If

        Try
            For i As Integer = 0 To myRequest.QueryString.Keys.Count - 1
                Dim sKey As String = myRequest.QueryString.Keys(i)

                ' The pre-insertion value is stored under an upper-cased key before any rewrite,
                ' so the original text survives ParseInserts. All keys share one Try, so a failure
                ' leaves earlier keys processed and later ones untouched.
                myRequest.OriginalQueryString(sKey.ToUpper) = myRequest.QueryString(sKey).ToString

                If myRequest.QueryString(sKey).ToString.Contains("%%") Then
                    myRequest.QueryString(sKey) = RegularExpression.ParseInserts(myRequest.QueryString(sKey).ToString)
                End If
            Next
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed to process Query String items for request: '" & myRequest.OriginalRequest & "'", LogItem.DataservEvents.RequestParseFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        If IsVerboseLogging Then
            AllBeltadorLog.AddLogItem("Validating request " & myRequest.GUID.ToString, LogItem.DataservEvents.RequestValidationAttempted, 5000, LogLevel.Info)
        End If

        Dim bIsValidRequest As Boolean = False

        ' Validation both reads and adds to the shared collection, so holding RequestLock keeps
        ' two identical requests from the same client from both passing the duplicate check.
        SyncLock RequestLock
            If Not myRequest Is Nothing AndAlso Not myRequest.Client Is Nothing Then
                bIsValidRequest = ValidateRequest(myRequest)
            End If
        End SyncLock

        ' Notification happens only after the lock is released.
        If bIsValidRequest Then
            AllBeltadorRequests.NotifyRequestAdded(myRequest)
        End If
    End Sub

    ''' <summary>
    ''' AddRequest calls this while holding RequestLock. It returns False for a repeat request;
    ''' otherwise it marks superseded polling reads as satisfied, adds the request and returns True.
    ''' </summary>
    Public Function ValidateRequest(myRequest As AlveZa.Components.Communications.Request) As Boolean

        Try
            Dim sRequest As String = myRequest.OriginalRequest

            ' First pass: an unsatisfied request from the same client with identical
            ' OriginalRequest text means this one is a repeat, so it is rejected before being
            ' added.
            For iExistingRequest As Integer = 0 To AllBeltadorRequests.Count - 1
                Dim myExisting As AlveZa.Components.Communications.Request = AllBeltadorRequests(iExistingRequest)
                If myExisting Is Nothing Then Continue For
                If myExisting.Satisfied Then Continue For
                If Not (myExisting.Client.Equals(myRequest.Client)) Then Continue For
                If myExisting.OriginalRequest = sRequest Then
                    Return False
                End If
            Next

            'Loop through all of our existing requests and compare them with our input request
            For i As Integer = 0 To AllBeltadorRequests.Count - 1
                If AllBeltadorRequests.Count <= 0 Then Exit For

                Dim myRequest2 As AlveZa.Components.Communications.Request = AllBeltadorRequests(i)

                ' Second pass: the client is compared by reference, and the main commands must
                ' match exactly.
                If myRequest2.Client Is myRequest.Client AndAlso _
                    myRequest2.MainCommand = myRequest.MainCommand Then

                    Select Case myRequest2.MainCommand.ToUpper

                        Case Is = "READ"

                            If CType(myRequest2.QueryString("TAGSCOPE"), String).ToUpper = CType(myRequest.QueryString("TAGSCOPE"), String).ToUpper Then

                                Dim sCompareTag As String = ""

                                ' TAGLIST, and any scope not listed, leaves sCompareTag empty, so
                                ' any two such reads match. TAGGROUP compares GROUPNAME and TAG
                                ' compares TAGNAME, both case-insensitively.
                                Select Case CType(myRequest2.QueryString("TAGSCOPE"), String).ToUpper
                                    Case "TAGLIST"
                                    Case "TAGGROUP" : sCompareTag = "GROUPNAME"
                                    Case "TAG" : sCompareTag = "TAGNAME"
                                End Select

                                If sCompareTag = "" OrElse CType(myRequest2.QueryString(sCompareTag), String).ToUpper = CType(myRequest.QueryString(sCompareTag), String).ToUpper Then
                                    ' Only when both requests poll is the old one marked
                                    ' satisfied, which ends its HandleRequestLoop so the new poll
                                    ' replaces it. For example, an existing TAG "A" poll at 1000
                                    ' ms followed by a new TAG "a" poll at 500 ms satisfies the
                                    ' old one.
                                    If myRequest2.PollInterval > 0 AndAlso myRequest.PollInterval > 0 Then myRequest2.Satisfied = True
                                End If

                            End If

                    End Select
                End If

            Next

            AllBeltadorRequests.Add(myRequest, False)

            Return True
        Catch ex As Exception
            AllBeltadorLog.AddLogItem(String.Format("Failed to accept validate request. Request: '{0}'", myRequest.OriginalRequest), LogItem.DataservEvents.RequestValidationFailed, ex.Message, ex.StackTrace, LogLevel.Info)

            ' Removal is attempted in case the exception happened after Add.
            Try
                AllBeltadorRequests.Remove(myRequest)
            Catch exx As Exception
                AllBeltadorLog.AddLogItem(String.Format("Could not remove failed request: '{0}'", myRequest.OriginalRequest), LogItem.DataservEvents.RequestValidationFailed, exx.Message, exx.StackTrace, LogLevel.Info)
            End Try

            Return False
        End Try
    End Function

    Public Sub RequestAdded(sender As Object, req As Request)
        ' Each request gets its own task, so a polling or slow request does not block the caller.
        Task.Run(Sub() HandleRequestLoop(req))
        MaybeCleanupClients()
    End Sub

    Private Sub MaybeCleanupClients()
        ' Only the timestamp check and update are locked; the cleanup runs outside the lock, and
        ' callers within the interval return at once.
        SyncLock CleanupThrottleLock
            If (DateTime.UtcNow - _lastCleanupUtc).TotalSeconds < CleanupIntervalSeconds Then Exit Sub
            _lastCleanupUtc = DateTime.UtcNow
        End SyncLock

        CleanupClients()
    End Sub

    Private Sub CleanupClients()

        ' Clients are collected first and removed afterwards, so the list is not changed while it
        ' is being indexed.
        Dim lClientsToRemove As New List(Of Components.Communications.Client)
        For i As Integer = 0 To AllBeltadorClients.Count - 1
            Try
                ' Count is re-checked because the collection can shrink during the loop, while the
                ' loop bound was fixed at the start.
                If i > AllBeltadorClients.Count - 1 Then Exit For
                Dim myClient As Components.Communications.Client = AllBeltadorClients(i)
                If myClient Is Nothing Then
                    lClientsToRemove.Add(myClient) : Continue For
                End If

                Dim time As DateTime = myClient.lastRequestTime

                ' Clients that have never made a request are skipped here and are never removed by
                ' this check.
                If time = Date.MinValue Then Continue For

                ' A client is removed when idle for more than 15 seconds with no outstanding
                ' requests. A last request 20 s ago with 0 requests means removal; with 1 request
                ' the client is kept.
                If Now.Subtract(myClient.lastRequestTime).TotalSeconds > 15 AndAlso myClient.requests.Count = 0 Then
                    lClientsToRemove.Add(myClient) : Continue For
                End If
            Catch ex As Exception

            End Try
        Next

        For i As Integer = 0 To lClientsToRemove.Count - 1
            Try
                AllBeltadorClients.Remove(lClientsToRemove(i))
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Failed to remove client.", LogItem.DataservEvents.RequestValidationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next
    End Sub

    Private Sub HandleRequestLoop(req As AlveZa.Components.Communications.Request)

        ' A non-polling request is handled once and then only waits in 20 ms sleeps until
        ' something sets Satisfied. A polling request is handled again every PollInterval
        ' milliseconds.
        While Not req.Satisfied
            Try
                If Not req.Handled Then
                    HandleRequest(req)
                    If req.PollInterval <= 0 Then req.Handled = True
                End If
            Catch ex As Exception
                Dim sRequest As String = req.OriginalRequest
                RespondBadCommand(req, "Handling Request Threw Exception, See Log for Details")
                AllBeltadorLog.AddLogItem("Failure handling request: " & req.GUID.ToString & vbCrLf & vbCrLf & sRequest, LogItem.DataservEvents.RequestHandleFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                ' After a failure, the client gets a bad-command reply and the request is forced
                ' satisfied so the loop ends.
                req.ForceSatisfied(True)
            End Try

            If Not req.Satisfied Then
                Thread.Sleep(If(req.PollInterval > 0, req.PollInterval, 20))
            End If
        End While

        ' Removal uses the same lock as validation, so it cannot interleave with the duplicate
        ' checks.
        SyncLock RequestLock
            AllBeltadorRequests.Remove(req)
        End SyncLock

    End Sub

End Module
