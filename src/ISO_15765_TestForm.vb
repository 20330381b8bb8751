Imports DataservCustomizations
Imports DataservCustomizations.ISO_15765_DPA_5
Imports DataservLog
Imports System.IO

''' <summary>
''' Test window that queues diagnostic requests in ISORequests and lets DPATimer send them and match
''' the replies, while TagUpdateTimer mirrors controller tag values into the labels and the command
''' list.
''' </summary>
Public Class ISO_15765_TestForm

    ' properties that need to be output based on the tag
    Private PLCMessageTag As String = ""
    Private PLCCommandTags As New List(Of String)
    Private PLCACKTag As String = ""
    Private CommandCount As Integer = 20
    ''' <summary>
    ''' Fires every 1000 ms on a pool thread, so every control update from its handler must go
    ''' through Invoke.
    ''' </summary>
    Private WithEvents TagUpdateTimer As New Timers.Timer(1000)

    ' ISO Requests 
    Private ISORequests As New ISO_15765_DPA_5.ISO15765Request_Collection

    ''' <summary>
    ''' Guards ISORequests while the DPA timer thread prunes, sends and appends keep-alive requests.
    ''' </summary>
    Private objTrafficLock As New Object
    Private LastSendTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Turns true once the security key request has been queued, and nothing shown resets it.
    ''' </summary>
    Private BeginSendingKeepAlive As Boolean = False

    Private WithEvents DPATimer As Timers.Timer
    Private WithEvents DPAErrorTimer As Timers.Timer


#Region "Form Methods"
    Public Sub ShowForm(ByVal CustomizationData As String)

        ' Get the customization data
        Dim A() As String

        ' Split and search for the tags here...
        A = CustomizationData.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

        ' loop through all the elements and get our tag names
        ' Message Tags will be [x]
        ' Ack Tags will be [Ack_x]
        For N As Integer = 0 To (A.Count - 1)

            Select Case N

                Case 0
                    PLCMessageTag = A(N)

                Case 1
                    GenerateCommandTags(A(N))

                Case 2
                    PLCACKTag = A(N)
            End Select


        Next

        TagUpdateTimer.Start()
        ' Called before any DPA timer exists, so here it only puts the buttons into their pre-open
        ' state.
        DisableDPA()
        Me.Show()

    End Sub
    Private Sub GenerateCommandTags(ByVal tagBase As String)
        PLCCommandTags.Clear()
        lvCommand.Items.Clear()

        For I As Integer = 0 To CommandCount - 1

            ' Makes CommandCount names, for example "Cmd[x]" becomes "Cmd[0]" through "Cmd[19]". A
            ' base without "[x]" gives 20 copies of the same name.
            Dim MyNewTagName As String = tagBase.Replace("[x]", String.Format("[{0}]", I))

            ' for each parameter we want a tag
            PLCCommandTags.Add(MyNewTagName)
            Dim NewItem As New ListViewItem(I)
            NewItem.SubItems.Add("")
            ' UpdateCommandListView reads the tag name back from here.
            NewItem.Tag = MyNewTagName
            lvCommand.Items.Add(NewItem)
        Next

    End Sub
    Private Sub StartDPAMonitoring()

        If DPAErrorTimer Is Nothing Then DPAErrorTimer = New Timers.Timer(1000)
        If DPATimer Is Nothing Then DPATimer = New Timers.Timer(25)
        DPAErrorTimer.Start()
        DPATimer.Start()


        OpenBtn.Enabled = False
        LoginBtn.Enabled = True
        btnSession.Enabled = True
        SendBtn.Enabled = True
        RawSendBtn.Enabled = True


    End Sub
    Private Sub DisableDPA()
        If DPAErrorTimer IsNot Nothing Then
            DPAErrorTimer.Stop()
            DPAErrorTimer.Dispose()
        End If

        If DPATimer IsNot Nothing Then
            DPATimer.Stop()
            DPATimer.Dispose()
        End If

        OpenBtn.Enabled = True
        LoginBtn.Enabled = False
        btnSession.Enabled = False
        SendBtn.Enabled = False
        RawSendBtn.Enabled = False
    End Sub

    Private Sub TagTimer_Elapsed(sender As Timers.Timer, e As EventArgs) Handles TagUpdateTimer.Elapsed
        ' Stopped while working and restarted at the end, so a slow tick cannot overlap the next
        ' one.
        sender.Stop()

        ' The first exception skips the rest of this tick's updates, but the timer is still
        ' restarted below.
        Try
            ' Set the PLC Message
            If Me.PLCMessageLabel.InvokeRequired Then
                PLCMessageLabel.Invoke(New MethodInvoker(Sub() Me.PLCMessageLabel.Text = AllBeltadorTaglist.Tag(PLCMessageTag).Value))
            Else
                PLCMessageLabel.Text = AllBeltadorTaglist.Tag(PLCMessageTag).Value
            End If

            If Me.PLCAckLabel.InvokeRequired Then
                PLCAckLabel.Invoke(New MethodInvoker(Sub() Me.PLCAckLabel.Text = AllBeltadorTaglist.Tag(PLCACKTag).Value))
            Else
                PLCAckLabel.Text = AllBeltadorTaglist.Tag(PLCACKTag).Value
            End If

            If Me.lvCommand.InvokeRequired Then
                lvCommand.Invoke(New MethodInvoker(Sub() UpdateCommandListView()))
            Else
                UpdateCommandListView()
            End If

        Catch ex As Exception

        End Try

        sender.Start()

    End Sub

    Private Sub UpdateCommandListView()

        For i As Integer = 0 To lvCommand.Items.Count - 1

            Dim MyItem As ListViewItem = lvCommand.Items(i)

            ' Caught per item, so one unreadable tag does not stop the other rows refreshing.
            Try
                MyItem.SubItems(1).Text = AllBeltadorTaglist.Tag(MyItem.Tag).Value

            Catch ex As Exception
            End Try

        Next


    End Sub

#End Region

#Region "DPA and NEW MESSAGE Handling"


#Region "Open, Login, SendCommand"

    Private Sub OpenBtn_Click(sender As Object, e As EventArgs) Handles OpenBtn.Click
        Dim DPAStatus As String = "Success"

        Dim Opened As Boolean = ISO_15765_DPA_5.OpenPassThruSession(New Byte() {&H19, &HDA, &HB, &HF9}, DPAStatus)
        If Me.DPAStatusLabel.InvokeRequired Then
            DPAStatusLabel.Invoke(New MethodInvoker(Sub() Me.DPAStatusLabel.Text = DPAStatus))
        Else
            DPAStatusLabel.Text = DPAStatus
        End If

        ' Start the monitoring
        If DPAStatus.Equals("Success", StringComparison.CurrentCultureIgnoreCase) Then StartDPAMonitoring()

    End Sub
    Private Sub LoginBtn_Click(sender As Object, e As EventArgs) Handles LoginBtn.Click

        SyncLock objTrafficLock

            ' The key request built in GenerateLoginRequest reuses this GUID and command name, so
            ' both login steps report under one identity.
            ISORequests.Add(New ISO_15765_DPA_5.ISO15765Request("27 03", "67 03", "7F 27", 2000, System.Guid.NewGuid.ToString, "Login"))

        End SyncLock

    End Sub
    Private Sub btnSession_Click(sender As Object, e As EventArgs) Handles btnSession.Click

        SyncLock objTrafficLock
            ISORequests.Add(New ISO_15765_DPA_5.ISO15765Request("10 40", "50 40", "7F 10", 1000, System.Guid.NewGuid.ToString, "StartSession"))
        End SyncLock

    End Sub


#End Region

#Region "DPA Timer & Handlers"

    Private Sub DPA_Timer_Elapsed(sender As Timers.Timer, e As EventArgs) Handles DPATimer.Elapsed

        ' Stopped for the whole pass because sends below can sleep for 3 s. A restart before the
        ' end would let ticks run concurrently.
        sender.Stop()

        Dim Successful As Boolean = True
        Dim msg As PASSTHRU_MSG = ReadMessage()
        Try
            ' process the message    

            If msg.Data IsNot Nothing Then
                Me.Invoke(New MethodInvoker(Sub() Me.NewMessage(msg)))
            End If


        Catch ex As Exception
            Successful = False
            Me.Invoke(New MethodInvoker(Sub()
                                            Me.ErrorLabel.Text = "Error Parsing Message: " & ex.Message
                                            Me.ErrorLabel.Visible = True
                                        End Sub))
        End Try

        Try

            ' Go through our requests...
            ' Remove those that are complete...
            ' Process any uncompleted requests
            SyncLock objTrafficLock
                ' Walks backwards so RemoveAt does not shift the indices still to be visited.
                For I As Integer = ISORequests.Count - 1 To 0 Step -1
                    If ISORequests(I).Responded Then ISORequests.RemoveAt(I)
                Next

            End SyncLock

            ' Process any requests that haven't yet been sent....
            SyncLock objTrafficLock

                For Each R As ISO15765Request In ISORequests

                    ' look for unsent requests
                    If R.Sent = False Then

                        ' this is an unsent request.  Send it and update the properties
                        Dim NewBytes() As Byte


                        ' Every request gets the same four header bytes in front. Replies come
                        ' back with the last two header bytes swapped, which NewMessage strips.
                        NewBytes = ISO_15765_DPA_5.GetBytesFromString("18 DA 0B F9 " & R.Request)

                        If NewBytes Is Nothing Then
                            If Me.InvokeRequired Then
                                BeginInvoke(New MethodInvoker(Sub()
                                                             Me.ErrorLabel.Text = String.Format("{0} is invalid.", R.Request)
                                                             Me.ErrorLabel.Visible = True
                                                         End Sub))
                            Else
                                Me.ErrorLabel.Text = String.Format("{0} is invalid.", R.Request)
                                Me.ErrorLabel.Visible = True
                            End If
                        Else

                            R.TicksSent = DateAndTime.Now.Ticks
                            Dim BytesWritten As UInteger = 0
                            Dim LibraryResponse As String = ""
                            Dim SendSuccess As Boolean = ISO_15765_DPA_5.SendMessage(NewBytes, BytesWritten, LibraryResponse)


                            If SendSuccess = False Then
                                ' On a failed send at 500000 the baud drops to 250000 once, waits
                                ' 3 s and retries. At any other baud there is no retry.
                                If ISO_15765_DPA_5.ulProtocolBaud = 500000 Then
                                    ISO_15765_DPA_5.ulProtocolBaud = 250000
                                    ISO_15765_DPA_5.SetBaudRate((ISO_15765_DPA_5.ulProtocolBaud))
                                    Threading.Thread.Sleep(3000)
                                    SendSuccess = ISO_15765_DPA_5.SendMessage(NewBytes, BytesWritten, LibraryResponse)
                                End If
                            End If

                            ' Marked sent even when the send failed. CheckFailedMessages then
                            ' removes it because Successful is False.
                            R.Sent = True
                            LastSendTime = DateAndTime.Now

                            R.Successful = SendSuccess

                            If SendSuccess Then
                                Me.BeginInvoke(New MethodInvoker(Sub() Me.DPAMessageTXLabel.Text = "Tx: [18 DA 0B F9] " & R.Request))
                            Else
                                Me.BeginInvoke(New MethodInvoker(Sub() Me.DPAMessageTXLabel.Text = "Tx: [18 DA 0B F9] " & R.Request & " - Failed"))
                            End If

                        End If

                    End If
                Next

                ' and look for "keep alive requests" 
                ' BeginSendingKeepAlive
                If BeginSendingKeepAlive = True Then

                    ' Queued inside the same lock after the For Each has finished, so the
                    ' enumeration is not disturbed. It is sent on the next tick, once nothing has
                    ' gone out for more than 100 ms.
                    If (Now - LastSendTime).TotalMilliseconds > 100 Then
                        ' Send a command 

                        Dim SendKeepAlive As Boolean = False
                        Dim R As New ISO15765Request("3E 00", "7E 00", "7F 3E", 100, System.Guid.NewGuid.ToString, "KEEP Alive")
                        ISORequests.Add(R)
                    End If

                End If

            End SyncLock

        Catch ex As Exception
            Successful = False
            Me.Invoke(New MethodInvoker(Sub()
                                            Me.ErrorLabel.Text = "General error parsing message: " & ex.Message
                                            Me.ErrorLabel.Visible = True
                                        End Sub))
        End Try

        sender.Start()
    End Sub

    Private Sub NewMessage(ByVal msg As PASSTHRU_MSG)

        ' Got a new message
        ' Now if that new message matches something in the list 
        ' then process it accordingly

        If msg.DataSize = 0 Then
            Invoke(New MethodInvoker(Sub() Me.ErrorLabel.Text = "Message is empty: " & If(msg.Data Is Nothing, "Data is nothing", "Data is zero-length")))

        Else

            Dim MsgDataString = ISO_15765_DPA_5.GetHexStringFromBytes(msg.Data, msg.DataSize)
            Dim MsgDataNoHead As String = Replace(MsgDataString, "18 DA F9 0B ", "")
            Dim AdditionalRequest As ISO15765Request = Nothing

            ' A frame holding only the outgoing header has no payload to match and is skipped.
            If Not MsgDataString = "18 DA 0B F9" Then

                Invoke(New MethodInvoker(Sub()
                                             MsgDataString = Replace(MsgDataString, "18 DA F9 0B", "[18 DA F9 0B] ")
                                             Me.DPAMessageRXLabel.Text = "Rx: " & MsgDataString
                                         End Sub))

                ' get to the mesage being sent
                SyncLock objTrafficLock
                For Each R As ISO15765Request In ISORequests

                    ' A reply matches by prefix. A positive prefix is the request's first byte
                    ' plus 0x40, for example 27 to 67. A negative prefix is 7F followed by the
                    ' request byte.
                    If R.Sent AndAlso R.Responded = False Then
                        If MsgDataNoHead.StartsWith(R.PositiveResponse) OrElse MsgDataNoHead.StartsWith(R.NegativeResponse) Then

                            Dim ResponseIsPositive As Boolean = MsgDataNoHead.StartsWith(R.PositiveResponse)

                            If Not ResponseIsPositive Then IO.File.WriteAllText("SecuritySeedResponse.txt", MsgDataNoHead & ControlChars.NewLine & "Positive Response Starts With '" & R.PositiveResponse & "'")

                            ' Make a new PSYNC Response
                            Dim PSyncMessage As String = "<NewDataSet>" & ControlChars.NewLine &
                            "<RESPONSE>" & ControlChars.NewLine &
                            vbTab & "<REQUEST>%%CMD%%</REQUEST>" & ControlChars.NewLine &
                            vbTab & "<RESULT>%%RESULT%%</RESULT>" & ControlChars.NewLine &
                            vbTab & "<MSG>%%MSG%%</MSG>" & ControlChars.NewLine &
                            vbTab & "<GUID>%%GUID%%</GUID>" & ControlChars.NewLine &
                            "</RESPONSE>" & ControlChars.NewLine &
                            "</NewDataSet>" & ControlChars.NewLine & ControlChars.NewLine

                            PSyncMessage = Replace(PSyncMessage, "%%GUID%%", R.GUID)
                            PSyncMessage = Replace(PSyncMessage, "%%CMD%%", R.Command)
                            PSyncMessage = Replace(PSyncMessage, "%%MSG%%", "")
                            PSyncMessage = Replace(PSyncMessage, "%%RESULT%%", If(ResponseIsPositive = False, "99", "0"))

                            ' A positive seed reply does not finish the login. It produces the key
                            ' request, and GenerateLoginRequest marks this request answered.
                            If R.Request = "27 03" AndAlso ResponseIsPositive Then
                                AdditionalRequest = GenerateLoginRequest(R, msg)
                            Else

                                If InvokeRequired Then
                                    Invoke(New MethodInvoker(Sub() Me.ErrorLabel.Text = String.Format("{0} - {1}", R.Command, IIf(ResponseIsPositive, "Good", "Bad"))))
                                Else
                                    Me.ErrorLabel.Text = String.Format("{0} - {1}", R.Command, IIf(ResponseIsPositive, "Good", "Bad"))
                                End If

                                R.Responded = True
                            End If

                            If MsgDataNoHead.StartsWith(R.NegativeResponse) Then

                            End If

                        End If
                    End If

                Next

                ' if we have an "additional" request
                If Not AdditionalRequest Is Nothing Then
                    ' Added after the loop because adding to ISORequests inside its For Each would
                    ' throw.
                    ISORequests.Add(AdditionalRequest)
                    BeginSendingKeepAlive = True

                End If
                End SyncLock
            End If
        End If

    End Sub

    ''' <summary>
    ''' The reply data is the 4 header bytes followed by "67 03", so the seed sits in bytes 6 to 9.
    ''' For example "18 DA F9 0B 67 03 12 34 56 78" gives Seed "12345678".
    ''' </summary>
    Private Function GenerateLoginRequest(ByVal R As ISO15765Request, ByVal msg As PASSTHRU_MSG) As ISO15765Request

        ' generates a new login request
        Dim Seed As String = ""
        For I As Integer = 6 To 9
            Seed &= msg.Data(I).ToString("X2")
        Next

        R.Responded = True
        Dim SecurityKey As String = ISO_15765_DPA_5.GetSecurityKey(Seed)

        ' 27 04 A1 A2 A3 A4
        Dim NewRequest As String = "27 04 " & Mid(SecurityKey, 1, 2) & " " & Mid(SecurityKey, 3, 2) & " " & Mid(SecurityKey, 5, 2) & " " & Mid(SecurityKey, 7, 2)
        R.Responded = True

        Return New ISO15765Request(NewRequest, "67 04", "7F 27", 2000, R.GUID, R.Command)
    End Function

    ''' <summary>
    ''' Runs every 1000 ms and removes failed or stale requests so they stop blocking reply
    ''' matching.
    ''' </summary>
    Private Sub CheckFailedMessages(sender As Object, e As Timers.ElapsedEventArgs) Handles DPAErrorTimer.Elapsed


        ' Check for failed messages
        SyncLock objTrafficLock
        For I As Integer = ISORequests.Count - 1 To 0 Step -1

            ' if sent
            ' if response received
            ' if successful
            Dim R As ISO15765Request = ISORequests(I)
            If R.Sent AndAlso R.Successful = False Then
                ' This one failed.  Remove it from our list and update the error
                If Me.InvokeRequired Then
                    BeginInvoke(New MethodInvoker(Sub() Me.ErrorLabel.Text = String.Format("{0} - {1}", R.Command, "Bad")))
                Else
                    Me.ErrorLabel.Text = String.Format("{0} - {1}", R.Command, "Bad")
                End If

                SyncLock objTrafficLock
                    ISORequests.RemoveAt(I)

                End SyncLock
                ' Only one send failure is removed per tick.
                Exit For
            End If

            ' Ticks are 100 ns, so 30000000 is 3 s after sending, whatever timeout the request was
            ' built with.
            If R.Sent AndAlso (Now.Ticks - R.TicksSent) > 30000000 Then
                ' This one failed.  Remove it from our list and update the error

                If Me.InvokeRequired Then
                    BeginInvoke(New MethodInvoker(Sub() Me.ErrorLabel.Text = String.Format("{0} - {1}", R.Command, "Bad")))
                Else
                    Me.ErrorLabel.Text = String.Format("{0} - {1}", R.Command, "Bad")
                End If

                SyncLock objTrafficLock
                    ISORequests.RemoveAt(I)
                End SyncLock
            End If
        Next
        End SyncLock

    End Sub

#End Region

#End Region


    Private Sub SendBtn_Click(sender As Object, e As EventArgs) Handles SendBtn.Click
        ' Make sure there is one selected
        If lvCommand.SelectedItems.Count <= 0 Then Return
        ' Sends the value currently shown for the selected tag, not the tag name.
        Dim SelectedCommand As String = lvCommand.SelectedItems(0).SubItems(1).Text

        ' run it to the data stream
        SyncLock objTrafficLock
            ISORequests.Add(New ISO15765Request(SelectedCommand, "6F 00 02 03", "7F 2F", 1000, System.Guid.NewGuid.ToString, String.Format("Send - {0}", SelectedCommand)))
        End SyncLock

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles RawSendBtn.Click
        Dim SelectedCommand As String = InputBox("Raw Byte String:")

        ' run it to the data stream
        SyncLock objTrafficLock
            ISORequests.Add(New ISO15765Request(SelectedCommand, "6F 00 02 03", "7F 2F", 1000, System.Guid.NewGuid.ToString, String.Format("Send Raw - {0}", SelectedCommand)))
        End SyncLock

    End Sub

    Private Sub Me_Closing(ByVal sender As Object, e As EventArgs) Handles MyBase.FormClosed
        TagUpdateTimer.Stop()
        TagUpdateTimer.Dispose()
        DisableDPA()
        FreeLibraryAndFunctions()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread for 10 s plus 30 × 1.5 s, about 55 s in all, so the window stays
    ''' responsive.
    ''' </summary>
    Private Sub cmdPurgeCycle_Click(sender As Object, e As EventArgs) Handles cmdPurgeCycle.Click

        Threading.ThreadPool.QueueUserWorkItem(Sub(state)
            ' 1. Create the message
            SyncLock objTrafficLock
                ISORequests.Add(New ISO15765Request("2F 00 02 03 50 AA 87 E4 00 00 00 00 00 00 00 00", "6F 00 02 03", "7F 2F", 1000, System.Guid.NewGuid.ToString,
                                                    String.Format("Send Raw - {0}", "2F 00 02 03 50 AA 87 E4 00 00 00 00 00 00 00 00")))
            End SyncLock

            ' Sleep for some time
            Threading.Thread.Sleep(10000)

            For I As Integer = 1 To 30
                SyncLock objTrafficLock
                    ISORequests.Add(New ISO15765Request("2F 00 02 03 50 AA 80 C8 00 00 00 00 00 00 00 00", "6F 00 02 03", "7F 2F", 1000, System.Guid.NewGuid.ToString,
                                                        String.Format("Send Raw - {0}", "2F 00 02 03 50 AA 80 C8 00 00 00 00 00 00 00 00")))
                End SyncLock
                Threading.Thread.Sleep(1500)
            Next
        End Sub)

    End Sub

End Class
