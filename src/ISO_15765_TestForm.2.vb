Public Class ISO_15765_TestForm

    Private PLCMessageTag As String = ""
    Private PLCCommandTags As New List(Of String)

    Private PLCACKTag As String = ""

    Private CommandCount As Integer = 20

    Private WithEvents TagUpdateTimer As New Timers.Timer(1000)
    Private WithEvents DPATimer As Timers.Timer
    Private WithEvents DPAErrorTimer As Timers.Timer

    Private ISORequests As New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request_Collection
    Private objTrafficLock As New Object

    Private LastSendTime As DateTime = DateTime.MinValue
    Private BeginSendingKeepAlive As Boolean = False

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub ShowForm(ByVal CustomizationData As String)

        ' Fields are taken by position after empty entries are dropped: 0 is the message tag, 1
        ' the command tag pattern, 2 the ack tag. An empty field shifts the later ones down, extra
        ' fields are ignored, and missing ones stay "".
        Dim CustomizationParts() As String = CustomizationData.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)

        For i As Integer = 0 To CustomizationParts.Count - 1
            Select Case i
                Case 0


                    PLCMessageTag = CustomizationParts(i)
                Case 1


                    GenerateCommandTags(CustomizationParts(i))

                Case 2

                    PLCACKTag = CustomizationParts(i)
            End Select

        Next

        TagUpdateTimer.Start()

        ' Called before the form is shown so that only Open is enabled until the adapter opens.
        DisableDPA()


        Me.Show()

    End Sub

    ''' <summary>
    ''' Builds CommandCount (20) tag names from one pattern. For example, "Cmd[x]" gives "Cmd[0]" to
    ''' "Cmd[19]". A pattern without "[x]" gives 20 copies of the same name.
    ''' </summary>
    Private Sub GenerateCommandTags(ByVal tagBase As String)

        PLCCommandTags.Clear()
        lvCommand.Items.Clear()

        For i As Integer = 0 To CommandCount - 1

            Dim tagName As String = tagBase.Replace("[x]", String.Format("[{0}]", i))

            PLCCommandTags.Add(tagName)


            Dim lvi As New ListViewItem(CStr(i))
            lvi.SubItems.Add("")
            ' UpdateCommandListView reads the tag name back from here, so each row stays tied to
            ' its tag.
            lvi.Tag = tagName

            lvCommand.Items.Add(lvi)

        Next

    End Sub
    ''' <summary>
    ''' Timers are created only once. The 25 ms timer reads and sends traffic, and the 1 s timer
    ''' clears failed and timed-out requests.
    ''' </summary>
    Private Sub StartDPAMonitoring()

        If DPAErrorTimer Is Nothing Then
            DPAErrorTimer = New System.Timers.Timer(1000)
        End If

        If DPATimer Is Nothing Then
            DPATimer = New System.Timers.Timer(25)
        End If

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

        ' Timers.Timer raises Elapsed on pool threads. Stopping it until the work ends keeps ticks
        ' from overlapping, which is why errors are swallowed before the restart.
        sender.Stop()

        Try

            If PLCMessageLabel.InvokeRequired Then


                PLCMessageLabel.Invoke(Sub() PLCMessageLabel.Text = Global.AlveZa.modMainProgram.AllBeltadorTaglist.Tag(PLCMessageTag).Value)
            Else
                PLCMessageLabel.Text = Global.AlveZa.modMainProgram.AllBeltadorTaglist.Tag(PLCMessageTag).Value
            End If

            If PLCAckLabel.InvokeRequired Then


                PLCAckLabel.Invoke(Sub() PLCAckLabel.Text = Global.AlveZa.modMainProgram.AllBeltadorTaglist.Tag(PLCACKTag).Value)
            Else
                PLCAckLabel.Text = Global.AlveZa.modMainProgram.AllBeltadorTaglist.Tag(PLCACKTag).Value
            End If

            If lvCommand.InvokeRequired Then


                lvCommand.Invoke(Sub() UpdateCommandListView())
            Else
                UpdateCommandListView()
            End If

        Catch ex As Exception

        End Try

        sender.Start()

    End Sub
    Private Sub UpdateCommandListView()

        For i As Integer = 0 To lvCommand.Items.Count - 1

            Dim lvi As ListViewItem = lvCommand.Items(i)
            ' Each row has its own Try so that one missing tag does not stop the other rows from
            ' updating.
            Try
                lvi.SubItems(1).Text = Global.AlveZa.modMainProgram.AllBeltadorTaglist.Tag(lvi.Tag).Value
            Catch ex As Exception

            End Try

        Next

    End Sub

    Private Sub OpenBtn_Click(sender As System.Object, e As System.EventArgs) Handles OpenBtn.Click

        Dim resp As String = "Success"
        Dim opened As Boolean = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.OpenPassThruSession(New Byte() {&H19, &HDA, &HB, &HF9}, resp)

        If DPAStatusLabel.InvokeRequired Then


            DPAStatusLabel.Invoke(Sub() DPAStatusLabel.Text = resp)
        Else
            DPAStatusLabel.Text = resp
        End If
        ' Monitoring starts only when the response text is "Success", compared without regard to
        ' case.
        If resp.Equals("Success", StringComparison.CurrentCultureIgnoreCase) Then
            StartDPAMonitoring()
        End If


    End Sub
    Private Sub LoginBtn_Click(sender As Object, e As EventArgs) Handles LoginBtn.Click

        SyncLock objTrafficLock

            ' Only the first stage of the login. When the positive reply arrives, NewMessage
            ' queues the key request.
            ISORequests.Add(New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request("27 03", "67 03", "7F 27", 2000, Guid.NewGuid.ToString, "Login"))


        End SyncLock


    End Sub

    Private Sub btnSession_Click(sender As Object, e As EventArgs) Handles btnSession.Click


        SyncLock objTrafficLock
            ISORequests.Add(New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request("10 40", "50 40", "7F 10", 1000, Guid.NewGuid.ToString, "StartSession"))
        End SyncLock


    End Sub

    Private Sub DPA_Timer_Elapsed(sender As Timers.Timer, e As EventArgs) Handles DPATimer.Elapsed

        sender.Stop()

        Dim shouldContinue As Boolean = True

        ' Reads at most one message per tick, so replies are handled every 25 ms at best.
        Dim res As BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.PASSTHRU_MSG = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.ReadMessage

        Try
            If res.Data IsNot Nothing Then
                Me.Invoke(Sub() Me.NewMessage(res))
            End If
        Catch ex As Exception

            shouldContinue = False

            Me.Invoke(Sub()
                          Me.ErrorLabel.Text = "Error Parsing Message: " & ex.Message
                          Me.ErrorLabel.Visible = True
                      End Sub)

        End Try

        Try

            ' Responded requests are pruned first so that the send loop below only sees pending
            ' ones.
            SyncLock objTrafficLock
                For i As Integer = ISORequests.Count - 1 To 0 Step -1
                    If ISORequests(i).Responded Then
                        ISORequests.RemoveAt(i)
                    End If
                Next
            End SyncLock

            SyncLock objTrafficLock
                For Each s As BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request In ISORequests

                    If s.Sent = False Then

                        ' Every request gets this fixed header before its own bytes.
                        Dim msg() As Byte = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.GetBytesFromString("18 DA 0B F9 " & s.Request)
                        If msg Is Nothing Then
                            If Me.InvokeRequired Then
                                Me.BeginInvoke(Sub()
                                              Me.ErrorLabel.Text = String.Format("{0} is invalid.", s.Request)
                                              Me.ErrorLabel.Visible = True
                                          End Sub)
                            Else
                                Me.ErrorLabel.Text = String.Format("{0} is invalid.", s.Request)
                                Me.ErrorLabel.Visible = True
                            End If

                        Else
                            s.TicksSent = Now.Ticks

                            Dim num As UInt32 = 0
                            Dim str As String = ""
                            Dim sent As Boolean = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.SendMessage(msg, num, str)

                            If Not sent Then
                                ' This fallback runs only on the first failure at 500000. After
                                ' that the rate stays at 250000, so later failures are not
                                ' retried. The 3 s sleep keeps objTrafficLock held, which stalls
                                ' this timer and blocks anyone waiting on the lock.
                                If BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.ulProtocolBaud = 500000 Then
                                    BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.ulProtocolBaud = 250000
                                    BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.SetBaudRate(BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.ulProtocolBaud)
                                    Threading.Thread.Sleep(3000)
                                    sent = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.SendMessage(msg, num, str)
                                End If
                            End If

                            ' Marked as sent even on failure so it is never sent again.
                            ' CheckFailedMessages then reports it through Successful = False.
                            s.Sent = True
                            LastSendTime = Now
                            s.Successful = sent
                            If sent Then
                                Me.BeginInvoke(Sub() DPAMessageTXLabel.Text = "Tx: [18 DA 0B F9] " & s.Request)
                            Else
                                Me.BeginInvoke(Sub() DPAMessageTXLabel.Text = "Tx: [18 DA 0B F9] " & s.Request & " - Failed")
                            End If
                        End If

                    End If

                Next
                ' Enabled once the login key request is queued, and never cleared. The keep-alive
                ' is added after the loop, so it goes out on the next tick, and each send resets
                ' the 100 ms gap.
                If BeginSendingKeepAlive Then
                    If (Now - LastSendTime).TotalMilliseconds > 100 Then
                        Dim keepAlive As Boolean = False
                        Dim request As New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request("3E 00", "7E 00", "7F 3E", 100, Guid.NewGuid.ToString, "KEEP Alive")
                        ISORequests.Add(request)
                    End If
                End If

            End SyncLock
        Catch ex As Exception

            shouldContinue = False

            Me.Invoke(Sub()
                          Me.ErrorLabel.Text = "General error parsing message: " & ex.Message
                          Me.ErrorLabel.Visible = True
                      End Sub)

        End Try

        sender.Start()


    End Sub
    Private Sub NewMessage(ByVal msg As BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.PASSTHRU_MSG)

        If msg.DataSize = 0 Then
            Me.Invoke(Sub()
                          Me.ErrorLabel.Text = "Message is empty: " & If(msg.Data Is Nothing, "Data is nothing", "Data is zero-length")
                      End Sub)
            Return

        End If

        Dim msgData As String = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.GetHexStringFromBytes(msg.Data, CInt(msg.DataSize))

        ' Replies carry this header. Removing it lets the responses be matched against the request
        ' bytes.
        Dim strippedData As String = Replace(msgData, "18 DA F9 0B ", "")

        Dim R As BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request = Nothing
        ' A frame that is only the outgoing header carries no reply and is ignored.
        If Not msgData = "18 DA 0B F9" Then


            Me.Invoke(Sub() Me.DPAMessageRXLabel.Text = "Rx: " & Replace(msgData, "18 DA F9 0B", "[18 DA F9 0B] "))

            SyncLock objTrafficLock
            For Each s As BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request In ISORequests

                ' Matched by prefix, so every pending request whose expected reply starts the data
                ' is marked, not just the first one.
                If s.Sent AndAlso Not s.Responded AndAlso
                        (strippedData.StartsWith(s.PositiveResponse) OrElse strippedData.StartsWith(s.NegativeResponse)) Then

                    Dim logged As Boolean = strippedData.StartsWith(s.PositiveResponse)
                    If Not logged Then

                        ' Runs for any negative reply, not only a login. It overwrites the same
                        ' file in the working directory each time.
                        System.IO.File.WriteAllText("SecuritySeedResponse.txt", strippedData & vbNewLine & "Positive Response Starts With '" & s.PositiveResponse & "'")

                    End If
                    Dim xmlMSG As String = "<NewDataSet>" & vbNewLine &
                "<RESPONSE>" & vbNewLine &
                vbTab & "<REQUEST>%%CMD%%</REQUEST>" & vbNewLine &
                vbTab & "<RESULT>%%RESULT%%</RESULT>" & vbNewLine &
                vbTab & "<MSG>%%MSG%%</MSG>" & vbNewLine &
                vbTab & "<GUID>%%GUID%%</GUID>" & vbNewLine &
                "</RESPONSE>" & vbNewLine &
                "</NewDataSet>" & vbNewLine & vbNewLine

                    xmlMSG = Replace(xmlMSG, "%%GUID%%", s.GUID)
                    xmlMSG = Replace(xmlMSG, "%%CMD%%", s.Command)
                    xmlMSG = Replace(xmlMSG, "%%MSG%%", "")
                    xmlMSG = Replace(xmlMSG, "%%RESULT%%", If(Not logged, "99", "0"))

                    ' A positive seed reply is not finished here. GenerateLoginRequest marks it
                    ' responded and builds the key stage.
                    If s.Request = "27 03" AndAlso logged Then
                        R = GenerateLoginRequest(s, msg)
                    Else
                        If Me.InvokeRequired Then
                            Me.Invoke(Sub()
                                          Me.ErrorLabel.Text = String.Format("{0} - {1}", s.Command, If(logged, "Good", "Bad"))
                                      End Sub)
                        Else
                            Me.ErrorLabel.Text = String.Format("{0} - {1}", s.Command, If(logged, "Good", "Bad"))
                        End If

                        s.Responded = True
                    End If

                End If

            Next

            ' The key request is added after the loop so the collection is not changed while it is
            ' being enumerated.
            If (R IsNot Nothing) Then

                ISORequests.Add(R)
                BeginSendingKeepAlive = True

            End If
            End SyncLock

        End If

    End Sub
    Private Function GenerateLoginRequest(ByVal R As BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request, ByVal msg As BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.PASSTHRU_MSG) As BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request

        Dim strseed As String = ""
        ' Takes the seed from data bytes 6 to 9, which follow the 4-byte header and the 2-byte
        ' reply. For example, bytes 12 34 56 78 give "12345678".
        For i As Integer = 6 To 9
            strseed = strseed & msg.Data(i).ToString("X2")
        Next

        R.Responded = True
        Dim key As String = BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.GetSecurityKey(strseed)
        ' Expects an 8-character hex key. For example, "AABBCCDD" becomes "27 04 AA BB CC DD". A
        ' shorter key gives short or empty pairs.
        Dim keyRequest As String = "27 04 " & Mid(key, 1, 2) & " " & Mid(key, 3, 2) & " " & Mid(key, 5, 2) & " " & Mid(key, 7, 2)
        R.Responded = True

        ' Reuses the GUID and Command of the seed request so both stages report as one login.
        Return New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request(keyRequest, "67 04", "7F 27", 2000, R.GUID, R.Command)

    End Function
    Private Sub CheckFailedMessages(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles DPAErrorTimer.Elapsed


        ' Walks backwards so RemoveAt does not skip the next entry. This runs on its own timer
        ' thread alongside the 25 ms tick.
        SyncLock objTrafficLock
        For i As Integer = ISORequests.Count - 1 To 0 Step -1

            Dim r As BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request = ISORequests(i)
            If r.Sent AndAlso Not r.Successful Then

                If Me.InvokeRequired Then
                    Me.BeginInvoke(Sub()
                                  Me.ErrorLabel.Text = String.Format("{0} - {1}", r.Command, "Bad")

                              End Sub)
                Else
                    Me.ErrorLabel.Text = String.Format("{0} - {1}", r.Command, "Bad")
                End If

                SyncLock objTrafficLock

                    ISORequests.RemoveAt(i)
                End SyncLock
                ' Only one failed send is cleared per tick. Any others are cleared on later ticks.
                Exit For

            ElseIf r.Sent AndAlso (Now.Ticks - r.TicksSent > 30000000) Then


                If Me.InvokeRequired Then
                    Me.BeginInvoke(Sub()
                                  Me.ErrorLabel.Text = String.Format("{0} - {1}", r.Command, "Bad")

                              End Sub)
                Else
                    Me.ErrorLabel.Text = String.Format("{0} - {1}", r.Command, "Bad")
                End If

                SyncLock objTrafficLock

                    ISORequests.RemoveAt(i)
                End SyncLock

            End If
        Next
        End SyncLock

    End Sub

    Private Sub SendBtn_Click(sender As Object, e As EventArgs) Handles SendBtn.Click

        If lvCommand.SelectedItems.Count > 0 Then

            ' Sends the tag value shown in the row, not the tag name. Nothing happens when no row
            ' is selected.
            Dim request As String = lvCommand.SelectedItems(0).SubItems(1).Text

            SyncLock objTrafficLock
                ISORequests.Add(New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request(request, "6F 00 02 03", "7F 2F", 1000, Guid.NewGuid.ToString, String.Format("Send - {0}", request)))
            End SyncLock

        End If


    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles RawSendBtn.Click

        ' The text is queued exactly as typed. Cancelling the box gives an empty string.
        Dim request As String = InputBox("Raw Byte String:")

        SyncLock objTrafficLock
            ISORequests.Add(New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request(request, "6F 00 02 03", "7F 2F", 1000, Guid.NewGuid.ToString, String.Format("Send Raw - {0}", request)))
        End SyncLock


    End Sub

    Private Sub Me_Closing(sender As Object, e As System.EventArgs) Handles Me.FormClosed


        TagUpdateTimer.Stop()
        TagUpdateTimer.Dispose()
        DisableDPA()

        ' Releases the adapter library when the form closes, whether or not Open succeeded.
        BeltadorCustomizations.ISO_15765_DPA_5.m15765_Declarations.FreeLibraryAndFunctions()

    End Sub

    Private Sub cmdPurgeCycle_Click(sender As Object, e As EventArgs) Handles cmdPurgeCycle.Click

        SyncLock objTrafficLock
            ISORequests.Add(New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request("2F 00 02 03 50 AA 87 E4 00 00 00 00 00 00 00 00", "6F 00 02 03", "7F 2F", 1000, Guid.NewGuid.ToString, String.Format("Send Raw - {0}", "2F 00 02 03 50 AA 87 E4 00 00 00 00 00 00 00 00")))
        End SyncLock

        ' These sleeps run on a background thread for about 55 s (10 s plus 30 × 1.5 s), so the
        ' form stays responsive. The queued requests are sent meanwhile by the 25 ms timer thread.
        Dim purgeThread As New System.Threading.Thread(Sub()
            System.Threading.Thread.Sleep(10000)
            For i As Integer = 1 To 30

                SyncLock objTrafficLock
                    ISORequests.Add(New BeltadorCustomizations.ISO_15765_DPA_5.ISO15765Request("2F 00 02 03 50 AA 80 C8 00 00 00 00 00 00 00 00", "6F 00 02 03", "7F 2F", 1000, Guid.NewGuid.ToString, String.Format("Send Raw - {0}", "2F 00 02 03 50 AA 80 C8 00 00 00 00 00 00 00 00")))
                End SyncLock
                System.Threading.Thread.Sleep(1500)
            Next
        End Sub)
        purgeThread.IsBackground = True
        purgeThread.Start()


    End Sub

End Class
