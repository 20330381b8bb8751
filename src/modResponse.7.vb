Option Explicit On
Imports System.Net.Sockets
Imports AlveZa.[Global]
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Scanner
Imports AlveZa.Components.Tags
Partial Module modResponse

#Region "Respond HTTPFile"

    ''' <summary>
    ''' Sends the file whose path is in MainCommand as a complete HTTP 200 response on the request's
    ''' raw socket. It writes a header block, then the file body in chunks the size of the send
    ''' buffer, then a CRLF pair. Finally it shuts the socket down and marks the request Satisfied.
    ''' Content-Length comes from FileInfo before the file is opened, and the body loop stops once
    ''' that many bytes have been sent.
    ''' </summary>
    Private Sub RespondHTTPFile(myRequest As Components.Communications.Request)

        Dim myHead As String = ""
        Dim myFilePath As String = myRequest.MainCommand
        ' The NetworkStream wraps the request's socket directly and is never closed here; the
        ' connection is ended only by the Shutdown call at the end.
        Dim myDataStream As New NetworkStream(myRequest.Client.Socket)
        Dim myFileInfo As New System.IO.FileInfo(myFilePath)
        Dim bytesRemaining As Int64 = 0
        ' The socket's SendBufferSize is the chunk size for writing the header when the header is
        ' larger than one send buffer.
        Dim myPacketSize As Integer = myRequest.Client.Socket.SendBufferSize

        myHead = myHead & "HTTP/1.1 200 OK" & vbCrLf
        myHead = myHead & "Server: Contoso Dataserv.NET 3.0" & vbCrLf
        ' Now is joined with the default Date-to-String conversion, so the format of this header
        ' follows the current culture.
        myHead = myHead & "Date: " & Now & vbCrLf
        ' GetMimeType picks the content type from the full file path.
        myHead = myHead & "Content-Type: " & GetMimeType(myFilePath) & vbCrLf
        myHead = myHead & "Accept-Ranges: none" & vbCrLf
        ' Together with the Shutdown below, this tells the client that the whole file arrives in
        ' this one response and that the connection then closes.
        myHead = myHead & "Connection: close" & vbCrLf
        ' FileInfo.Length is in bytes, which is the same unit the body loop counts, so the header
        ' and the loop agree on the size.
        myHead = myHead & "Content-Length: " & myFileInfo.Length & vbCrLf
        ' The empty line ends the header block; everything after it is body.
        myHead = myHead & vbCrLf

        Dim myHeadBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(myHead)

        ' Headers are normally far smaller than the send buffer, so the single Write in the Else
        ' branch is the usual path. For example, a 300-byte header with an 8192-byte buffer is
        ' written in one call.
        If myHeadBytes.Length > myPacketSize Then
            While bytesRemaining < myHeadBytes.Length
                myDataStream.Write(myHeadBytes, CInt(bytesRemaining), myPacketSize)
                bytesRemaining = bytesRemaining + myPacketSize
            End While
        Else
            myDataStream.Write(myHeadBytes, 0, myHeadBytes.Length)
        End If
        ' A VB array bound is the highest index, so this buffer has SendBufferSize + 1 elements.
        ' For example, a SendBufferSize of 8192 gives 8193 bytes.
        Dim myBuffer() As Byte = New Byte(myRequest.Client.Socket.SendBufferSize) {}
        Dim myFileStream As New System.IO.FileStream(myFilePath, IO.FileMode.Open, IO.FileAccess.Read)
        Dim Reader As New System.IO.BinaryReader(myFileStream)
        ' From here on, bytesRemaining counts the body bytes already sent, not the bytes still to
        ' send.
        bytesRemaining = 0


        Try
        While bytesRemaining < myFileInfo.Length
            ' Read may return fewer bytes than the buffer holds, so only the Bytes it reports are
            ' written and counted.
            Dim Bytes As Integer = myFileStream.Read(myBuffer, 0, myBuffer.Length)
            myDataStream.Write(myBuffer, 0, Bytes)
            bytesRemaining = bytesRemaining + Bytes
            myDataStream.Flush()
            ' When one more full buffer would run past the end of the file, the buffer is cut down
            ' to exactly the bytes still unsent. Example: for a 10000-byte file and an 8193-byte
            ' buffer, the first pass sends 8193 bytes. Since 8193+8193-1 > 10000,
            ' ReDim(10000-8193-1) gives 1807 elements, and the next read finishes the file.
            If bytesRemaining + myBuffer.Length - 1 > myFileInfo.Length Then
                ReDim myBuffer(CInt(myFileInfo.Length - bytesRemaining - 1))
            End If
        End While

        ' The trailing CRLF pair is written after the body, and any failure here is swallowed so
        ' the file is still closed and the socket still shut down.
        Try
            Dim endBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(String.Format("{0}{1}", vbCrLf, vbCrLf))
            myDataStream.Write(endBytes, 0, endBytes.Length)
            myDataStream.Flush()
        Catch ex As Exception

        End Try

        myDataStream.Flush()

        Finally
        ' The Finally block closes the file even if a body write throws. In that case the
        ' exception carries on upward, and Shutdown and Satisfied below are not reached.
        myFileStream.Close()
        Reader.Close()
        End Try

        ' Shutting down both directions ends the connection, which the Connection: close header
        ' announced. Satisfied marks the request as answered.
        myRequest.Client.Socket.Shutdown(SocketShutdown.Both)
        myRequest.Satisfied = True

    End Sub

    ''' <summary>
    ''' Serves, as an .xsd response, the string value of a public field of Constants whose
    ''' upper-cased name equals the SCHEMA query value. Only the field name is upper-cased, so the
    ''' query value matches only in upper case. For example, a field named CycleSchema matches only
    ''' SCHEMA=CYCLESCHEMA. Unlike RespondHTTPFile, this method neither shuts the socket down nor
    ''' sets Satisfied.
    ''' </summary>
    Private Sub RespondSchema(myRequest As Components.Communications.Request)

        Dim myHead As String = ""
        Dim DataStream As New NetworkStream(myRequest.Client.Socket)
        Dim myTotal As Integer = 0
        Dim myRead As Integer
        Dim myPacketSize As Integer = myRequest.Client.Socket.SendBufferSize
        ' GetFields with no arguments returns the public fields of Constants. GetValue(Nothing)
        ' below reads them as shared values.
        Dim Fields() As System.Reflection.FieldInfo = GetType([Global].Constants).GetFields
        Dim mySchema As String = ""

        For iSchema As Integer = 0 To Fields.Length - 1
            If Fields(iSchema).Name.ToUpper = myRequest.QueryString("SCHEMA") Then
                ' The first matching field wins and the search stops there.
                mySchema = Fields(iSchema).GetValue(Nothing).ToString
                Exit For
            End If
        Next

        ' A missing field and a field whose value is empty both end up here; the error reply is
        ' sent before any header is written.
        If mySchema = "" Then
            RespondBadCommand(myRequest, "Constant '" & myRequest.QueryString("SCHEMA") & "' does not exist.")
            Return
        End If

        myHead = myHead & "HTTP/1.1 200 OK" & vbCrLf
        myHead = myHead & "Server: Contoso Dataserv.NET 3.0" & vbCrLf
        myHead = myHead & "Date: " & Now & vbCrLf
        myHead = myHead & "Content-Type: " & GetMimeType(".xsd") & vbCrLf
        myHead = myHead & "Accept-Ranges: none" & vbCrLf
        myHead = myHead & "Connection: close" & vbCrLf
        ' Content-Length counts UTF-8 bytes, not characters, so it matches the bytes streamed from
        ' mySchemaStream. For example, "é" is one character but two bytes.
        myHead = myHead & "Content-Length: " & System.Text.Encoding.UTF8.GetByteCount(mySchema) & vbCrLf
        myHead = myHead & vbCrLf

        Dim myHeadBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(myHead)

        If myHeadBytes.Length > myPacketSize Then
            While myTotal < myHeadBytes.Length
                DataStream.Write(myHeadBytes, myTotal, myPacketSize)
                myTotal = myTotal + myPacketSize
            End While
        Else
            DataStream.Write(myHeadBytes, 0, myHeadBytes.Length)
        End If

        Dim myBuffer() As Byte = New Byte(myRequest.Client.Socket.SendBufferSize) {}
        ' The schema text is encoded once into a MemoryStream and sent in send-buffer-sized
        ' chunks, using the same loop as the file body.
        Dim mySchemaStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(mySchema))
        Dim SchemaReader As New System.IO.BinaryReader(mySchemaStream)
        myTotal = 0

        While myTotal < mySchemaStream.Length
            myRead = mySchemaStream.Read(myBuffer, 0, myBuffer.Length)
            DataStream.Write(myBuffer, 0, myRead)
            myTotal = myTotal + myRead
            DataStream.Flush()
        End While

        DataStream.Flush()

        mySchemaStream.Close()
        SchemaReader.Close()

    End Sub

#End Region

    ''' <summary>
    ''' Runs one step of a manual operation sequence for a request. It fills the parameters and
    ''' checks the required fields, then lets plugins take over. Next it runs the step by type and,
    ''' on success, either spawns the following operations or, if this is the last step, decides
    ''' whether this request should send the sequence's completion message.
    ''' </summary>
    Private Sub RespondManualOperation(myRequest As Request, myOperation As Operation)

        FillManualOperationParameters(myRequest, myOperation)

        If myOperation.RequiredFieldsSatisfied Then

            Dim myStatus As Boolean = True
            Dim myMessage As String = ""

            ' Any stops at the first plugin whose TryCustom_ManualOperation returns False, so
            ' later plugins are not called. In that case the method leaves without a reply and
            ' without setting Satisfied.
            If DataservPlugin.PluginManager.Plugins.Any(Function(obj) Not obj.TryCustom_ManualOperation(myRequest, myOperation)) Then
                Exit Sub
            End If

            Try

                ' Each handled type logs a start checkpoint, runs its RunManualOperation_ routine
                ' for the Boolean status, and logs that status with myMessage.
                Select Case myOperation.Type
                    Case Operation.OperationType.DatabaseRead
                        AllDataservLog.AddLogItem(String.Format("Beginning Manual Operation '{0}' DatabaseRead.", (myOperation.Name)),
                                                  LogItem.DataservEvents.Checkpoint,
                                                  LogLevel.Info)
                        myStatus = RunManualOperation_DatabaseRead(myMessage, myOperation)
                        AllDataservLog.AddLogItem(String.Format("Finished Manual Operation '{0}' DatabaseRead with value '{1}' and message: '{2}'.",
                                                  myOperation.Name, myStatus, myMessage), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Case Operation.OperationType.DatabaseWrite
                        AllDataservLog.AddLogItem(String.Format("Beginging Manual Operation '{0}' DatabaseWrite.", myOperation.Name),
                                                  LogItem.DataservEvents.Checkpoint,
                                                  LogLevel.Info)
                        myStatus = RunManualOperation_DatabaseWrite(myMessage, myOperation)
                        AllDataservLog.AddLogItem(String.Format("Finished Manual Operation '{0}' DatabaseWrite with value '{1}' and message: '{2}'.",
                                                  myOperation.Name, myStatus, myMessage), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Case Operation.OperationType.PLCRead
                        AllDataservLog.AddLogItem(String.Format("Beginging Manual Operation '{0}' PLCRead.", myOperation.Name),
                                                  LogItem.DataservEvents.Checkpoint,
                                                  LogLevel.Info)
                        myStatus = RunManualOperation_PLCRead(myMessage, myOperation)
                        AllDataservLog.AddLogItem(String.Format("Finished Manual Operation '{0}' PLCRead with value '{1}' and message: '{2}'.",
                                                  myOperation.Name, myStatus, myMessage), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Case Operation.OperationType.PLCWrite
                        AllDataservLog.AddLogItem(String.Format("Beginging Manual Operation '{0}' PLCWrite.", myOperation.Name),
                                                  LogItem.DataservEvents.Checkpoint,
                                                  LogLevel.Info)
                        myStatus = RunManualOperation_PLCWrite(myMessage, myOperation)
                        AllDataservLog.AddLogItem(String.Format("Finished Manual Operation '{0}' PLCWrite with value '{1}' and message: '{2}'.",
                                                  myOperation.Name, myStatus, myMessage), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    ' Prompt_OK has an empty body, so nothing runs and myStatus stays True; the
                    ' step is treated as a success. A type not listed behaves the same way.
                    Case Operation.OperationType.Prompt_OK
                    Case Operation.OperationType.Delay
                        AllDataservLog.AddLogItem(String.Format("Beginging Manual Operation '{0}' Delay.", myOperation.Name),
                                                  LogItem.DataservEvents.Checkpoint,
                                                  LogLevel.Info)
                        myStatus = RunManualOperation_Delay(myMessage, myOperation)
                        AllDataservLog.AddLogItem(String.Format("Finished Manual Operation '{0}' Delay with value '{1}' and message: '{2}'.",
                                                  myOperation.Name, myStatus, myMessage), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                End Select

            Catch ex As Exception
                ' An exception from any step routine sends the failure reply, logs it, and leaves
                ' without setting Satisfied.
                RespondBadCommand(myRequest, "Sequence of Operations '" & myOperation.Sequence & "' failed at step '" & myOperation.Name & "'")
                AllDataservLog.AddLogItem("Failed to process operation: '" & myOperation.Name & "'",
                                          LogItem.DataservEvents.ManualOperationSpawnFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                Exit Sub
            End Try

            If myStatus Then
                If myOperation.SpawnOperations.Count > 0 Then
                    Try
                        AllDataservLog.AddLogItem(String.Format("Spawning Subsequent Manual Operations from '{0}'.", myOperation.Name),
                                                  LogItem.DataservEvents.Checkpoint,
                                                  LogLevel.Info)
                        ' The spawned operations carry the sequence on; this request gets no reply
                        ' here and is only marked Satisfied below.
                        SpawnOperations(myOperation, myRequest)
                    Catch ex As Exception
                        RespondBadCommand(myRequest, "Sequence of Operations '" & myOperation.Sequence & "' failed at step '" & myOperation.Name & "'")
                        AllDataservLog.AddLogItem("Failed to spawn operation: '" & myOperation.Name & "'",
                                                  LogItem.DataservEvents.ManualOperationSpawnFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                        Exit Sub
                    End Try
                Else
                    'This is last operation for this command. 
                    Dim RemainingRequests As Boolean = False
                    ' Scans for another request from the same client that came from a sequence and
                    ' is not yet Handled. Finding one means the sequence still has work, so this
                    ' request must not send the completion message.
                    For i = AllDataservRequests.Count - 1 To 0 Step -1
                        Dim CheckRequest As Request = AllDataservRequests(i)
                        If CheckRequest IsNot myRequest Then
                            If CheckRequest.Client Is myRequest.Client Then
                                If CheckRequest.FromSequence Then
                                    If Not CheckRequest.Handled Then
                                        RemainingRequests = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If Not RemainingRequests Then
                        RespondPlainXML(myRequest, "Sequence of Operations '" & myOperation.Sequence & "' Completed Successfully")
                    Else
                        ' While sibling requests are pending, this request is only marked Handled
                        ' and no completion message is sent for it.
                        myRequest.Handled = True
                    End If
                End If
            Else
                ' A False status from the step routine is reported along with the message the
                ' routine left in myMessage.
                RespondBadCommand(myRequest, "Sequence of Operations '" & myOperation.Sequence & "' failed at step '" & myOperation.Name & "'.  Internal Error: " & myMessage)
            End If

            ' Satisfied is set after spawning, after the completion reply, after being marked
            ' Handled, and after a False status.
            myRequest.Satisfied = True

        Else
            ' When required fields are missing, only a plain reply is sent and Satisfied is not
            ' set.
            RespondPlainXML(myRequest, "Required Fields Not Satisfied")
        End If

    End Sub

    ''' <summary>
    ''' Replaces the mail configuration with a DataServFile passed as base64 in the File query
    ''' value. It saves the bytes through WriteFileWithBackup, reads the saved file back, and
    ''' decrypts it. The result is loaded into a DataSet shaped by the inline schema and handed to
    ''' the mail manager's ReconcileUpdate.
    ''' </summary>
    Private Sub RespondUpdateMailConfiguration(myRequest As Components.Communications.Request)

        Try

            ' If deserialization gives Nothing, the method sends no reply at all. If it throws,
            ' the Catch below answers instead.
            Dim myDataServFile As DataServFile = DirectCast(DeserializeFromBase64(CStr(myRequest.QueryString("File")), GetType(DataServFile)), DataServFile)

            If myDataServFile IsNot Nothing Then

                ' The new bytes are saved first and then read back from disk, so ReconcileUpdate
                ' sees exactly what is stored in MailConfiguration.encrypted.
                WriteFileWithBackup(Configuration.ConfigurationDataPath, "MailConfiguration.encrypted", myDataServFile.FileBytes)

                Dim myMailSet As New DataSet
                ' The inline schema defines three tables, Servers, AddressGroups and MailSettings,
                ' with only string columns. Loading it before ReadXml makes the decrypted XML fill
                ' these tables and columns.
                myMailSet.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" standalone=""yes""?><xs:schema id=""MailConfiguration"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">  <xs:element name=""MailConfiguration"" msdata:IsDataSet=""true"" msdata:UseCurrentLocale=""true"">    <xs:complexType>      <xs:choice minOccurs=""0"" maxOccurs=""unbounded"">        <xs:element name=""Servers"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Host"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Port"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Credentials"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""username"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""password"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""FromAddress"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>        <xs:element name=""AddressGroups"">          <xs:complexType>            <xs:sequence>              <xs:element name=""GroupName"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Addresses"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>        <xs:element name=""MailSettings"">          <xs:complexType>            <xs:sequence>              <xs:element name=""DefaultServer"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""DefaultSendToAddress"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Company"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Machine"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""DefaultSubjectBase"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""DefaultFooterBase"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:choice>    </xs:complexType>  </xs:element></xs:schema>"))
                Using myFileStream As New IO.FileStream(IO.Path.Combine(Configuration.ConfigurationDataPath, "MailConfiguration.encrypted"),
                                                        IO.FileMode.Open,
                                                        IO.FileAccess.Read)
                    ' Decrypt's result is cast to MemoryStream, so any other stream type throws
                    ' InvalidCastException into the Catch below. Position is reset so ReadXml
                    ' starts at the first byte.
                    Using myDecryptStream As IO.MemoryStream = DirectCast(DataservSecurity.SecurityManager.Decrypt(myFileStream, True), IO.MemoryStream)
                        myDecryptStream.Position = 0
                        myMailSet.ReadXml(myDecryptStream)
                    End Using
                End Using

                DataservNotification.DataservMailManager.getInstance.ReconcileUpdate(myMailSet)

                RespondPlainXML(myRequest, "Updated Mail Configuration Applied Successfully and Previous Version Backed Up.")

            End If

        Catch ex As Exception

            ' Any failure while deserializing, saving, decrypting, parsing or reconciling is
            ' logged as a MailFailure with its message and stack, and the client gets a short
            ' failure text.
            AllDataservLog.AddLogItem("Failed to Update Mail Configuration.", LogItem.DataservEvents.MailFailure, ex.Message, ex.StackTrace, LogLevel.Info)
            RespondPlainXML(myRequest, "Failed to update Mail Configuration.")

        End Try

    End Sub

    ''' <summary>
    ''' Resets all cycles unless the DisableResetAllCyclesCommand environment item is set. It closes
    ''' every running cycle and its running circuits in the database and empties AllRunningCycles.
    ''' It then writes the failed-to-write prompt tag and resets the writeback and trigger tags of
    ''' every configured circuit. A background task keeps trying to zero the step number tags. A
    ''' status reply is sent in both the disabled and the reset case.
    ''' </summary>
    Private Sub RespondResetAllCycles(myRequest As Request)

        Dim myStatus As String = "Cycles Wiped"

        Dim DisableCommand As DataservEnvironmentItem = AllDataservEnvironmentItems.Item("DisableResetAllCyclesCommand")
        ' The value is compared with both True and -1 because -1 is the integer form of True in
        ' VB.
        If DisableCommand IsNot Nothing AndAlso (DisableCommand.Value = True OrElse DisableCommand.Value = -1) Then
            AllDataservLog.AddLogItem("ResetAllCycles Command is disabled in the environment.", LogItem.DataservEvents.RequestHandleFailed, LogLevel.Info)
            myStatus = "Command Disabled"
        Else
            ' Keys are "cycle:circuit". An entry stays in the dictionary until the background task
            ' writes that circuit's step tag and WriteSpecificTag returns 0.
            Dim StepNumberTagsByKey As New Dictionary(Of String, String)

            For Each item As DataservCycle.Cycle In AllRunningCycles
                ' Each running cycle is closed with the database server's GetDate() before its own
                ' running circuits are closed.
                DataservSystemDatabase.QuickNonQuery("UPDATE Cycle SET CloseDate=GetDate(),CompletionStatus='" & CompletionStatus.Closed_Updating & "' WHERE Cycle_ID=" & item.CycleID & ";")
                For Each subitem As DataservCycle.Circuit In item.RunningCircuits

                    DataservSystemDatabase.QuickNonQuery("UPDATE Circuit SET CloseDate = GetDate() WHERE Circuit_ID = " & subitem.CircuitID)

                Next
            Next

            ' Once the database rows are closed, the in-memory running list is cleared so these
            ' cycles are no longer tracked as running.
            AllRunningCycles.Clear()

            Dim FailedToWriteTagName As String = CStr(AllDataservEnvironmentItems.Item("FailedToWriteHistoryPromptFunction").Value)

            Dim FailedToWriteTag As Tag = AllDataservTaglist.Tag(FailedToWriteTagName)

            If FailedToWriteTag IsNot Nothing Then
                ' The value is set on the object returned by Functions.Clone rather than on the
                ' taglist entry, and that object is what gets written. The same pattern is used
                ' for every tag below.
                FailedToWriteTag = DirectCast(Functions.Clone(FailedToWriteTag), Tag)
                FailedToWriteTag.Value = 1

                WriteSpecificTag(FailedToWriteTag)
            End If

            For Each cyc As DataservCycle.Cycle In AllDataservCycles

                For Each cir As DataservCycle.Circuit In cyc.Circuits

                    ' This runs over every configured cycle and circuit, not just the running
                    ' ones: FinalDataWriteback is set to 1 and FinalDataTrigger to 0.
                    Dim DataLabelTag As Tag = AllDataservTaglist.Tag(cir.FinalDataWriteback)
                    Dim DataReadTag As Tag = AllDataservTaglist.Tag(cir.FinalDataTrigger)

                    If DataLabelTag IsNot Nothing Then
                        DataLabelTag = DirectCast(Functions.Clone(DataLabelTag), Tag)
                        DataLabelTag.Value = 1

                        WriteSpecificTag(DataLabelTag)
                    End If

                    If DataReadTag IsNot Nothing Then
                        DataReadTag = DirectCast(Functions.Clone(DataReadTag), Tag)
                        DataReadTag.Value = 0

                        WriteSpecificTag(DataReadTag)
                    End If

                    Dim StepNumberKey As String = $"{cyc.Name}:{cir.Name}"
                    ' Two circuits with the same cycle and circuit names share one key, so they
                    ' end up as a single entry.
                    If StepNumberTagsByKey.ContainsKey(StepNumberKey) Then
                        StepNumberTagsByKey.Item(StepNumberKey) = cir.StepNumberTag
                    Else
                        StepNumberTagsByKey.Add(StepNumberKey, cir.StepNumberTag)
                    End If

                Next
            Next

            ' The task is not awaited, so the reply below is sent right away. It makes 301 passes,
            ' numbered 0 to 300, each followed by a one-second sleep, so it runs for at least
            ' about five minutes unless ShouldRun becomes False.
            Task.Run(Sub()

                         For scanCounter As Integer = 0 To 300
                             Try

                                 AllDataservLog.StartupStallClear(True, $"Starting reset all cycles loop {scanCounter} of 300")

                                 For Each cyc As DataservCycle.Cycle In AllDataservCycles
                                     ' The 10 ms pause per cycle spaces out the tag writes within
                                     ' a pass.
                                     Threading.Thread.Sleep(10)

                                     For Each cir As DataservCycle.Circuit In cyc.Circuits

                                         ' Only circuits still in the dictionary that have a
                                         ' non-blank step tag name are written.
                                         If StepNumberTagsByKey.ContainsKey($"{cyc.Name}:{cir.Name}") AndAlso
                                             Not String.IsNullOrWhiteSpace(cir.StepNumberTag) Then

                                             Dim thisTag As Tag = AllDataservTaglist.Tag(cir.StepNumberTag)

                                             If thisTag IsNot Nothing Then
                                                 thisTag = DirectCast(Functions.Clone(thisTag), Tag)
                                                 thisTag.Value = 0
                                                 ' Only a return of 0 from WriteSpecificTag counts as
                                                 ' success. Removing the key makes later passes skip
                                                 ' that circuit.
                                                 If WriteSpecificTag(thisTag) = 0 Then StepNumberTagsByKey.Remove($"{cyc.Name}:{cir.Name}")
                                             End If

                                         End If

                                         ' ShouldRun is checked after every circuit, and False
                                         ' ends the whole task at once, not just the current pass.
                                         If Not ShouldRun Then
                                             Return
                                         End If
                                     Next

                                 Next

                                 ' An exception in a pass is swallowed, and that pass's one-second
                                 ' sleep is skipped before the next pass starts.
                                 Threading.Thread.Sleep(1000)

                             Catch ex As Exception

                             End Try
                         Next

                     End Sub)
        End If

        ' The reply has ResponseStatus 1 and carries either "Cycles Wiped" or "Command Disabled"
        ' as an uncompressed System.String.
        Dim myReturnSet As DataSet = CreateResponseDataSet()
        Dim myReturnRow As DataRow = myReturnSet.Tables("Response").NewRow
        myReturnRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myReturnRow.Item("RequestGUID") = myRequest.GUID.ToString
        myReturnRow.Item("ResponseStatus") = 1
        myReturnRow.Item("ObjectClass") = "System.String"
        myReturnRow.Item("ObjectData") = myStatus
        myReturnRow.Item("ObjectCompressed") = False
        myReturnSet.Tables("Response").Rows.Add(myReturnRow)

        Respond(myRequest, myReturnSet.GetXml)

    End Sub

    ''' <summary>
    ''' Writes one log entry built from query values. MESSAGE is URL-unescaped and suffixed with the
    ''' caller's remote endpoint. EVENT, or TYPE if EVENT is absent, gives the event number. ERROR
    ''' and STACK are copied as they are. Missing values keep the defaults set above, and the reply
    ''' always reports success.
    ''' </summary>
    Private Sub RespondAddToLog(myrequest As Request)
        Dim myMessage As String = "Add to log request from " & myrequest.HostIP
        Dim myEvent As LogItem.DataservEvents = LogItem.DataservEvents.Checkpoint
        Dim myError As String = ""
        Dim myStack As String = ""
        If myrequest.QueryString.ContainsKey("MESSAGE") Then
            Dim myMessageText As String = myrequest.QueryString("MESSAGE").ToString
            Try
                ' If unescaping fails, the raw text is logged as it is.
                myMessageText = System.Uri.UnescapeDataString(myMessageText)
            Catch
            End Try

            myMessage = myMessageText & " Remote From '" & myrequest.Client.Socket.RemoteEndPoint.ToString & "'"
        End If

        If myrequest.QueryString.ContainsKey("EVENT") Then
            Try
                ' CInt throws on non-numeric text, so for example EVENT=abc keeps Checkpoint. A
                ' numeric value is cast to the enum without a range check, so any integer is
                ' accepted.
                myEvent = CType(CInt(myrequest.QueryString("EVENT")), LogItem.DataservEvents)
            Catch
            End Try
        ElseIf myrequest.QueryString.ContainsKey("TYPE") Then
            Try
                myEvent = CType(CInt(myrequest.QueryString("TYPE")), LogItem.DataservEvents)
            Catch
            End Try
        End If

        If myrequest.QueryString.ContainsKey("ERROR") Then
            myError = CStr(myrequest.QueryString("ERROR"))
        End If

        If myrequest.QueryString.ContainsKey("STACK") Then
            myStack = CStr(myrequest.QueryString("STACK"))
        End If

        ' The entry goes through Log.GetInstance rather than AllDataservLog and is always logged
        ' at Info level.
        Log.GetInstance.AddLogItem(myMessage, myEvent, myError, myStack, LogLevel.Info)
        RespondPlainXML(myrequest, "Event added to log succesfully")
    End Sub

End Module
