' Reads CAN traffic from an RP1210 adapter and routes each received J1939 frame to tag parsing.
' CAN_RP1210_GetResponse polls the driver, tracks per-channel response and baud-change times, and
' passes decoded frames to CAN_RP1210_ProcessResponse. That method applies the user-defined
' message definitions to each frame. It also runs the transport handshake: an EC00 request is
' stored and answered, and the EB00 data packets that follow are collected until the announced
' packet count arrives, then written to tags. Lock objects guard the shared reassembly
' dictionaries. Multibyte definitions are reassembled into one payload before Parsemessage sees
' them.
Imports System.Collections.ObjectModel
Imports System.Runtime.ExceptionServices
Imports AlveZa.Components.Tags
Imports DataservCustomizations.RP1210_DPA_5.RP1210_Class

Partial Public Module modEngineCustomizations_RP1210


    ''' <summary>
    ''' Polls one client for a frame and returns the driver's byte count or error code. It returns 0
    ''' when no driver object exists and -32768 on an unexpected exception. The attribute lets the
    ''' AccessViolationException handler below run for faults raised inside the native read.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Function CAN_RP1210_GetResponse(ClientID As Short) As Short

        ' Stays 0 if the function exits early because CAN_RP1210 is Nothing.
        CAN_RP1210_GetResponse = 0

        ' A VB bound of 2000 gives 2001 bytes, and RxBuffer.Length passes that full size to the
        ' read.
        Dim RxBuffer(2000) As Byte
        Dim BytesRead As Short

        ' Stays 1 when _ChannelMap is empty.
        Dim RP1210_ChannelID As Integer = 1 ' 0 Based Channel Indexing

        ' With several mappings each ClientID picks its own channel. With exactly one, that
        ' channel is used for any ClientID. Both timing dictionaries below are indexed by this
        ' channel.
        If _ChannelMap.Count > 1 Then
            RP1210_ChannelID = _ChannelMap(ClientID)
        ElseIf _ChannelMap.Count = 1 Then
            RP1210_ChannelID = _ChannelMap(_ChannelMap.Keys(0))
        End If

        Try
            If CAN_RP1210 Is Nothing Then Exit Function

            'Timer to track if a baud change is necessary
            Dim TimeSinceLastResponse As TimeSpan = DateTime.Now - _LastResponseTime(RP1210_ChannelID)
            ' Both spans are taken before the read, so the silence test further down uses the
            ' times as they stood before this poll.
            Dim TimeSinceLastBaudChange As TimeSpan = DateTime.Now - _LastBaudChange(RP1210_ChannelID)

            ' The result is either a count of bytes placed in RxBuffer or a negative driver error
            ' code.
            BytesRead = CAN_RP1210.pRP1210_ReadMessage(ClientID, RxBuffer, RxBuffer.Length, 0)

            CAN_RP1210_GetResponse = BytesRead

            ' Errors come back negated, so each constant is compared after multiplying by -1.
            If BytesRead = (-1) * CAN_RP1210.ERR_HARDWARE_NOT_RESPONDING Then

                ''1.   Power is applied to the manufacturer’s hardware device 
                ''2.   The Manufacturer’s hardware device is attached to the vehicle, and the vehicle is attached to the cab. 
                ''3.   That vehicle ECU  is turned on - if applicable. 
                ''4.   The hardware hasn’t been locked out by another program 

                CAN_RP1210_ReportComFailure("RP1210 - Hardware Not Responding On Read.")
                ' The hardware-not-responding case is reported as a com failure before the baud
                ' rate is retried.
                ChangeBaud(ClientID)

            ElseIf BytesRead = -603 OrElse BytesRead = (-1) * CAN_RP1210.ERR_CANNOT_SET_CAN_BAUDRATE Then

                ''Error code 603 is returned on a failed transmission if the wrong baud rate is set. 
                ChangeBaud(ClientID)

            ElseIf BytesRead > 0 Then

                ' Handle any received data message and parse it to the appropriate tag
                Dim rxMessage = CAN_RP1210.DecodeRxJ1939Message(RxBuffer, BytesRead, ClientID)

                ' Per-frame logging happens only with debug logging switched on.
                If CAN_RP1210_DebugLoging Then
                    AllBeltadorLog.AddLogItem($"RP1210 - Received : {CAN_RP1210.J1939RxMessageToString(rxMessage)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                End If

                ' The first frame after a closed state starts the send timer, but only if the
                ' timer exists and is stopped. Open is set afterward, so later frames skip the
                ' timer check.
                BeltadorCustomizations.GaldeRix.BoschBridge.Open = True
                If Not Open AndAlso CAN_RP1210_Send_Timer?.Enabled = False Then CAN_RP1210_Send_Timer?.Start()
                Open = True
                ' Refreshing the last response time here is what holds off the ten-second silence
                ' baud change below.
                _LastResponseTime.AddOrUpdate(RP1210_ChannelID, DateTime.Now, Function(oldkey, oldvalue) DateTime.Now)
                ' Keeps the text form of the newest frame for each channel.
                _LastRxMessage.AddOrUpdate(RP1210_ChannelID, CAN_RP1210.J1939RxMessageToString(rxMessage), Function(oldkey, oldvalue) CAN_RP1210.J1939RxMessageToString(rxMessage))
                ' The ProcessResponse result is not used, so the return value stays the byte
                ' count.
                CAN_RP1210_ProcessResponse(rxMessage)

            Else

                ' A zero or unlisted negative result changes baud only after 10 seconds without
                ' data and 5 seconds since the last change. Example: response 12 s ago, change 6 s
                ' ago gives a change; response 12 s ago, change 3 s ago waits.
                If TimeSinceLastResponse.TotalSeconds > 10.0 AndAlso TimeSinceLastBaudChange.TotalSeconds > 5.0 Then
                    ChangeBaud(ClientID)
                End If
            End If

        Catch ex As AccessViolationException
            ' The return value stays as already set, either 0 or BytesRead. The thread sleeps 6
            ' seconds before cleanup.
            CAN_RP1210_ReportComFailure("RP1210 - CAN_RP1210_GetResponse.ReadMessage - Managed Library Memory Corruption - Delay And try again.")
            Threading.Thread.Sleep(6000)
            CleanupRP1210()
        Catch ex As Exception
            ' Short.MinValue marks failures other than access violations.
            CAN_RP1210_GetResponse = -32768
            AllBeltadorLog.AddLogItem("RP1210 Failed During Get Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            CleanupRP1210()
        End Try

        ' Reached on every path except the early Exit Function when no driver object exists.
        _hasWiped = False

    End Function



    ''' <summary>
    ''' Returns True unless an access violation is caught. Each stage below has its own Try, so a
    ''' failure in one stage does not stop the stages after it.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Function CAN_RP1210_ProcessResponse(message As BeltadorCustomizations.RP1210_DPA_5.RP1210_Class.sJ1939Message) As Boolean
        CAN_RP1210_ProcessResponse = True

        Try

            '' First Check if there are any user defined Messages.

            For Each MessageDef In RP1210_Messages.Where(Function(msg) message.ulPGN = msg.ID).ToArray
                Try
                    Parsemessage(MessageDef, message)
                Catch e As Exception
                    AllBeltadorLog.AddLogItem($"RP1210 - Message Processing Failed. In {MessageDef?.Name}", LogItem.DataservEvents.CustomizationError, e.Message, e.StackTrace, LogLevel.Info)
                End Try
            Next

            ' This is true for PGN 60160 (EB00) when the destination is 239, 249, 243 or 33. For
            ' example, destination 249 qualifies and destination 100 does not.
            If message.ulPGN = 60160 AndAlso (Not (message.ucDestAddress <> 239 AndAlso message.ucDestAddress <> 249 AndAlso message.ucDestAddress <> 243) OrElse message.ucDestAddress = 33) Then
                Try

                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Received EB00 : {CAN_RP1210.J1939RxMessageToString(message)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

                    ' Byte 0 is the dictionary key, and bytes 1 through the end are appended to
                    ' that key's list. Repeated frames with the same byte 0 keep extending one
                    ' list.
                    Dim SourceAddress As Byte = message.ucData(0)

                    SyncLock _EB00_Lock

                        If Not _EB00_Message.ContainsKey(SourceAddress) Then _EB00_Message.Add(SourceAddress, New List(Of Byte))

                        For i = 1 To message.ucData.Length - 1
                            _EB00_Message(SourceAddress).Add(message.ucData(i))
                        Next

                    End SyncLock

                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("RP1210 - PGN EB00 Message Processing Failed.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

            End If

            Try

                ' Check If Message Is A CM-RTS CMTP Request
                If message.ulPGN = 60416 Then

                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Received EC00 : {CAN_RP1210.J1939RxMessageToString(message)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

                    ' _CMTP_Lock serializes this handshake state with the EB00 collection stage
                    ' below.
                    SyncLock _CMTP_Lock

                        ' Is It A CMTP Request, If Yes The Hang on to it until you get the Data Transfer Message
                        ' Then Reply With CM-CTS Message So The ECM can send the Data
                        If message.ucData(0) = 255 Then
                            ' Reset
                            _CMTP_ActiveControl = Nothing
                            ' The 255 control byte drops the pending request, so later EB00
                            ' packets are ignored until a new request arrives.
                            _CMTP_ActiveSID = 0

                        ElseIf message.ucData(0) = 16 Then
                            ' Request For Variable Multi Parameter Information

                            _CMTP_ActiveControl = message
                            ' Builds the CM-CTS reply by copying the request's header with source
                            ' and destination swapped, so the reply goes back to the requester.
                            Dim Response As New BeltadorCustomizations.RP1210_DPA_5.RP1210_Class.sJ1939Message
                            Response.ulTimeStamp = _CMTP_ActiveControl?.ulTimeStamp
                            Response.nChannel = _CMTP_ActiveControl?.nChannel
                            Response.ucSourceAddress = _CMTP_ActiveControl?.ucDestAddress
                            Response.ucDestAddress = _CMTP_ActiveControl?.ucSourceAddress
                            Response.ucPriority = _CMTP_ActiveControl?.ucPriority
                            Response.sHow = _CMTP_ActiveControl?.sHow
                            Response.ulPGN = _CMTP_ActiveControl?.ulPGN
                            Response.ulDataLength = 8
                            ' The reply has 0x11 first, then the requester's packet count from
                            ' byte 3. Bytes 3 and 4 are 0xFF, and bytes 5 to 7 copy the requested
                            ' PGN. Byte 2 becomes _CMTP_ActiveSID + 1, which is 1 after a reset,
                            ' so sending starts at the first packet.
                            Response.ucData = {&H11, _CMTP_ActiveControl?.ucData(3), &H0, &HFF, &HFF, 0, 0, 0}
                            Response.ucData(2) = CInt(_CMTP_ActiveSID) + 1
                            Response.ucData(5) = _CMTP_ActiveControl?.ucData(5)
                            Response.ucData(6) = _CMTP_ActiveControl?.ucData(6)
                            Response.ucData(7) = _CMTP_ActiveControl?.ucData(7)

                            If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Sending EC00 : {CAN_RP1210.J1939RxMessageToString(Response)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                            ' The reply always goes out on CAN_J1939_CLIENTID, whatever client
                            ' received the request.
                            CAN_RP1210_SendMessage(CAN_J1939_CLIENTID, Response.ucSourceAddress, Response.ucDestAddress, Response.ulPGN, Response.ucPriority, Response.ucData, "")

                        End If

                    End SyncLock

                End If

            Catch ex As Exception
                AllBeltadorLog.AddLogItem("RP1210 - CM-RTS Message Processing Failed.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

            Try


                If message.ulPGN = 60160 Then

                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Received EB00 : {CAN_RP1210.J1939RxMessageToString(message)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

                    SyncLock _CMTP_Lock

                        ' Did We Have An Active CMTP Request, Is This The Data Transfer Message For Said Request
                        ' Did We Finally Get The Response We Wanted Of Our CoRP1210dmid
                        If _CMTP_ActiveControl.HasValue Then

                            ' Takes the 24 bits starting at bit 40 of the stored request. The
                            ' BitArray built from its bytes places these in bytes 5 through 7, the
                            ' same bytes echoed in the CTS reply.
                            Dim CoRP1210dmid As UInt32 = BitArrayToUInt32(BitArraySlice(New BitArray(_CMTP_ActiveControl?.ucData), 40, 24))
                            Dim CoRP1210dmidSID As Byte? = _CMTP_ActiveControl?.ucData(3)

                            ' Byte 0 of each data packet is its sequence number. It keys the
                            ' packet's payload bytes within the PGN's dictionary.
                            Dim SID As Byte = message.ucData(0)
                            If _CMTP_Messages.ContainsKey(CoRP1210dmid) = False Then _CMTP_Messages.Add(CoRP1210dmid, New Dictionary(Of Byte, List(Of Byte)))
                            With _CMTP_Messages(CoRP1210dmid)

                                ' A repeated sequence number appends to its existing list, so the
                                ' payload grows but the key count does not.
                                If .ContainsKey(SID) = False Then .Add(SID, New List(Of Byte))

                                For i = 1 To message.ucData.Length - 1
                                    .Item(SID).Add(message.ucData(i))
                                Next

                                If CAN_RP1210_DebugLoging Then
                                    Dim str As New Text.StringBuilder
                                    For Each v In .OrderBy(Function(e) e.Key).Select(Function(e) e.Value)
                                        For Each b In v
                                            str.Append(b.ToString("X2"))
                                            str.Append(" ")
                                        Next
                                    Next
                                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Received EB00 : PGN '{CoRP1210dmid}' @ '{str.ToString()}'", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                                End If

                                ' Completion counts distinct sequence numbers, not bytes. If the
                                ' request announced 3 packets, the tags are written once keys 1, 2
                                ' and 3 are present.
                                Dim MsgCount As Integer = .Count
                                ' If this is Nothing, the comparison below yields Nothing and the
                                ' If treats it as false.
                                Dim MsgExpectedCount As Integer? = CoRP1210dmidSID

                                If MsgCount = MsgExpectedCount Then

                                    ' Write Values Out To Tags
                                    Dim ResultTag = AllBeltadorTaglist.Tag(CAN_RP1210_ResultTaggroup, CoRP1210dmid)
                                    ' The result tags are created on first use, then fetched again
                                    ' so the assignments below update the listed tags.
                                    If ResultTag Is Nothing Then
                                        AllBeltadorTaglist.AddOrUpdateIfNew(New Tag(CStr(CoRP1210dmid), CAN_RP1210_ResultTaggroup, "", Tag.Tag_Type.STR))
                                        ResultTag = AllBeltadorTaglist.Tag(CAN_RP1210_ResultTaggroup, CoRP1210dmid)
                                    End If

                                    Dim ResultTextTag = AllBeltadorTaglist.Tag(CAN_RP1210_ResultTaggroup, $"{CoRP1210dmid}_Text")
                                    If ResultTextTag Is Nothing Then
                                        AllBeltadorTaglist.AddOrUpdateIfNew(New Tag($"{CoRP1210dmid}_Text", CAN_RP1210_ResultTaggroup, "", Tag.Tag_Type.STR))
                                        ResultTextTag = AllBeltadorTaglist.Tag(CAN_RP1210_ResultTaggroup, $"{CoRP1210dmid}_Text")
                                    End If

                                    Dim sbHex As New Text.StringBuilder
                                    Dim sbTxt As New Text.StringBuilder


                                    ' Sorting by sequence number rebuilds the payload in packet
                                    ' order even if packets arrived out of order.
                                    For Each b In .OrderBy(Function(e) e.Key).Select(Function(e) e.Value)
                                        For Each byt In b
                                            sbHex.Append(byt.ToString("X2"))
                                            sbHex.Append(" ")

                                            ' Zero bytes become spaces in the text, and other
                                            ' bytes map to the character with the same code.
                                            ' Example: bytes 41 00 42 give hex "41 00 42 " and
                                            ' text "A B".
                                            If byt = 0 Then
                                                sbTxt.Append(" ")
                                            Else
                                                sbTxt.Append(System.Convert.ToChar(byt))
                                            End If
                                        Next
                                    Next

                                    ResultTag.Value = sbHex.ToString
                                    ResultTextTag.Value = sbTxt.ToString

                                    '' Clean Up
                                    _CMTP_ActiveControl = Nothing
                                    _CMTP_ActiveSID = 0
                                    ' Only this PGN's packet dictionary is cleared. The outer key
                                    ' remains for the next request.
                                    .Clear()

                                End If


                            End With
                        End If

                    End SyncLock

                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("RP1210 - CM-DT Message Processing Failed.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

            ' This second pass reassembles multi-packet payloads only for definitions flagged
            ' Multibyte.
            For Each MessageDef In RP1210_Messages.Where(Function(msg) msg.Multibyte = True AndAlso message.ulPGN = msg.ID).ToArray
                Try
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Received MultiByte PGN : {CAN_RP1210.J1939RxMessageToString(message)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

                    Dim MultiPacket As J1939MultiPacket = Nothing

                    ' The high nibble of byte 0 names the packet set and the low nibble the
                    ' position. Example: 0x20 starts set 2, and 0x21 is the next packet of that
                    ' set.
                    Dim BAMSeqID As Double = Math.Floor(message.ucData(0) / 16)
                    SyncLock _MultiPacket_Lock

                        ' If Start packet, create new message
                        If message.ucData(0) Mod 16 = 0 Then
                            Dim TotalPackets As Byte = message.ucData(1)

                            ' Clear Out Old Partial Bams For Same PGN
                            If _MultiPacket_Messages.ContainsKey(message.ulPGN) Then
                                ' A new start packet for the same PGN throws away any half-built
                                ' assembly.
                                _MultiPacket_Messages.Remove(message.ulPGN)
                            End If

                            ' Add Fresh Bam Message
                            MultiPacket = New J1939MultiPacket(message.ulPGN, message.ucData(0), TotalPackets)
                            MultiPacket.AppendData(message.ucData)
                            _MultiPacket_Messages.Add(message.ulPGN, MultiPacket)
                        Else

                            ' If Subsequent packet of existing message.

                            If _MultiPacket_Messages.ContainsKey(message.ulPGN) Then
                                ' Find the matching Start packet
                                MultiPacket = _MultiPacket_Messages.Item(message.ulPGN)

                                ' Check That We are looking at the same Set, and same packet.
                                If Math.Floor(MultiPacket.SequenceID / 16) = BAMSeqID AndAlso MultiPacket.SequenceID = message.ucData(0) Then
                                    ' Add this subsequent packet of the existing message
                                    MultiPacket.AppendData(message.ucData)
                                Else
                                    ' A packet from a different set or an unexpected sequence is
                                    ' not appended. The stored assembly stays in place for a later
                                    ' matching packet.
                                    MultiPacket = Nothing
                                End If

                            End If

                            ' Completion is checked only after subsequent packets, so a start
                            ' packet alone never triggers a parse.
                            If MultiPacket IsNot Nothing AndAlso MultiPacket.IsComplete Then
                                ' Process Complete Messages.
                                Parsemessage(MessageDef, message, MultiPacket)
                            End If

                        End If

                    End SyncLock

                Catch ex As Exception

                End Try
            Next

        Catch ex As AccessViolationException
            ' Unlike the read path, cleanup runs before the 6-second sleep here.
            CAN_RP1210_ReportComFailure("RP1210 - CAN_RP1210_SendMessage.DecodeTx - Managed Library Memory Corruption - Delay And try again.")
            CleanupRP1210()
            Threading.Thread.Sleep(6000)
            Return False
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("RP1210 - Message Processing Failed.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the frame's data and length with the reassembled bytes, then applies the
    ''' single-frame parser. The structure is passed by value, so the caller's frame keeps its
    ''' original data.
    ''' </summary>
    Private Sub Parsemessage(MessageDef As RP1210_Message, message As BeltadorCustomizations.RP1210_DPA_5.RP1210_Class.sJ1939Message, multipacket As J1939MultiPacket)
        message.ulDataLength = multipacket.Data.Count
        message.ucData = multipacket.Data.ToArray

        Parsemessage(MessageDef, message)
    End Sub

End Module
