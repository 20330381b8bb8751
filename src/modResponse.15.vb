Imports AlveZa.Components.Communications
Imports AlveZa.Components.Logging
Imports AlveZa.Components.Neighborhood
Imports DataservCommunications
Imports AlveZa.Global

Partial Module modResponse

#Region "Plugin Response"

    ''This is called by the plugin and must be made a Request and dispatched
    Public Async Sub RespondReplicateCommandToSisterSystems(ByVal myRequest As Request)
        ' mySuccess and myMessage carry the outcome to the final branch that chooses between a
        ' plain XML reply and a bad-command reply; they start as success and are changed only on
        ' the failure paths.
        Dim mySuccess As Boolean = True, myMessage As String = "Success"
        Dim myResultList As New List(Of String)
        Dim myUpdateTasks As New List(Of Task)
        Try
            If myRequest.QueryString.Contains("CommandToSend") = True Then
                ' The CommandToSend value is Base64 text that DeserializeFromBase64 turns back
                ' into an object, and CStr makes it the command string sent unchanged to every
                ' sister system.
                Dim myCommand As String = CStr(DeserializeFromBase64(myRequest.QueryString("CommandToSend")))

                ' One task is made per system in AllDataservSisterSystems, each building its own
                ' Request addressed to that system, so three sister systems mean three dispatches
                ' of the same command.
                For Each ds As DataservSystem In AllDataservSisterSystems
                    'Async tasks
                    Dim myTask As New Task(
                        Sub()
                            Dim myNewRequest As New Request(ds, myCommand)
                            myNewRequest.DataservSystem.DispatchRequest(myNewRequest)
                        End Sub)
                    ' A task made with New Task does not run until Start is called, and awaiting
                    ' it unstarted would never finish.
                    myTask.Start()
                    myUpdateTasks.Add(myTask)
                Next

                ' The reply waits until every dispatch task has ended; with no sister systems the
                ' list is empty and WhenAll completes at once.
                Await Task.WhenAll(myUpdateTasks)

                If mySuccess = True Then
                    RespondPlainXML(myRequest, myMessage)
                Else
                    RespondBadCommand(myRequest, myMessage)
                End If
            Else
                mySuccess = False
                myMessage = "Failed to Process Command - Command Malformed."
                ' Without CommandToSend nothing is dispatched and the caller gets a bad-command
                ' reply.
                RespondBadCommand(myRequest, myMessage)
            End If
        Catch ex As Exception
            mySuccess = False
            ' Exceptions from deserializing, or from a faulted dispatch task rethrown by Await,
            ' are logged with message and stack trace, while the caller only gets a message
            ' pointing to the log.
            AllDataservLog.AddLogItem("Request - ReplicateCommandToSisterSystems - Failed to Process Command.", LogItem.DataservEvents.RequestHandleFailed, ex.Message, ex.StackTrace)
            myMessage = "Error Processing Command - Check Log for Additional Details."
            RespondBadCommand(myRequest, myMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a full copy of one named table to every sister system as a SyncData request.
    ''' </summary>
    Private Async Sub RespondReplicateTableDataToSisterSystems(ByVal myRequest As Request)
        Dim mySuccess As Boolean = True, myMessage As String = "Success"
        Dim myResultList As New List(Of String)
        Dim myUpdateTasks As New List(Of Task)
        Try
            If myRequest.QueryString.Contains("TableToSync") = True Then
                Dim myTableName As String = CStr(myRequest.QueryString("TableToSync"))
                Dim myTable As DataservData.Table = AllDataservTables(myTableName)
                ' When the lookup yields Nothing, no request is dispatched and the reply names the
                ' missing table.
                If myTable IsNot Nothing Then
                    'Gather table data
                    Dim myTableData As New System.Data.DataSet
                    myTableData.Tables.Add(myTable.Database.GetData(myTable))
                    ' The table's rows, wrapped in a DataSet, are serialized to a memory stream,
                    ' compressed and Base64-encoded so the binary payload can travel as a
                    ' query-string value.
                    Dim mySerializedTableData As String = Convert.ToBase64String(Compress(SerializeToMemoryStream(myTableData), False))
                    ' One command string, holding the serialized table definition and its data, is
                    ' built once and shared by all tasks.
                    Dim myCommand As String = String.Format("GET /SyncData?DataservTable={0}&Dataset={1}", SerializeToBase64(myTable), mySerializedTableData)

                    For Each ds As DataservSystem In AllDataservSisterSystems
                        'Async tasks
                        Dim myTask As New Task(
                        Sub()
                            Dim myNewRequest As New Request(ds, myCommand)
                            myNewRequest.DataservSystem.DispatchRequest(myNewRequest)
                        End Sub)
                        myTask.Start()
                        myUpdateTasks.Add(myTask)
                    Next

                    Await Task.WhenAll(myUpdateTasks)

                Else
                    mySuccess = False
                    myMessage = String.Format("Table '{0}' does not exist.", myTableName)
                End If

                If mySuccess = True Then
                    RespondPlainXML(myRequest, myMessage)
                Else
                    RespondBadCommand(myRequest, myMessage)
                End If
            Else
                ' Without TableToSync nothing is gathered or sent.
                myMessage = "Failed to Process Command - Command Malformed."
                RespondBadCommand(myRequest, myMessage)
            End If
        Catch ex As Exception
            mySuccess = False
            AllDataservLog.AddLogItem("Request - ReplicateCommandToSisterSystems - Failed to Process Command.", LogItem.DataservEvents.RequestHandleFailed, ex.Message, ex.StackTrace)
            myMessage = "Error Processing Command - Check Log for Additional Details."
            RespondBadCommand(myRequest, myMessage)
        End Try
    End Sub

#End Region

End Module
