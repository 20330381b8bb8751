' Builds and sends outgoing J1939 messages over either an RP1210 adapter or a gateway socket, and
' reports each outcome through tags. ProcessTxMessages snapshots the message list under
' _MessageLock, and ProcessTxMessage gates each message on its condition expression, its trigger
' expression, its send delay and a manual command tag. It also handles one-shot latching, then
' dispatches on _ConnectionType. Payload bytes come from BuildSendDataFromDataDef, which places
' each data part into a bit array at its start bit. The RP1210 path puts the PGN, priority and
' addresses ahead of the payload, calls the adapter's send function, and writes 1 or 2 to the
' acknowledgement tag; access violations cause cleanup and a six-second pause. Separate helpers
' set result tags to blank or -999 values when a wipe condition holds.
Imports DataservCommunications
Imports DataservCustomizations.GaldeRix
Imports DataservCustomizations.RP1210_DPA_5
Imports DataservData
Imports AlveZa.Components.Tags
Imports AlveZa.modEngineCustomizations
Imports BeltadorGlobal
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Runtime.ExceptionServices


Partial Public Module modEngineCustomizations_RP1210

#Region "CAN RP1210 Functions and Helpers (Used by simulators and field)"

#Region "CAN_RP1210 Variables and Constants"


#Region "Baud Changing State Engine"


#End Region

#End Region

#Region "Transit Queue and support functions - Will require Raptor Customizer interface"




    ''' <summary>
    ''' Returns one entry per message that reached dispatch: a boxed Boolean send outcome on the
    ''' RP1210 path (False included) or a built frame on the gateway path. Messages stopped by the
    ''' gating, and unknown connection types, add nothing.
    ''' </summary>
    Private Function ProcessTxMessages(Optional channel As Integer = 0) As List(Of Object)
        Dim lstReturn As New List(Of Object)
        Dim txMsgs() As RP1210_Message = Nothing
        ' Only the selection runs under the lock, so sending, which can sleep for six seconds,
        ' happens on a snapshot array while other threads may change RP1210_Messages.
        SyncLock _MessageLock
            ' A positive channel takes only that channel's messages. Zero or a negative value
            ' takes every non-null message.
            If channel > 0 Then
                txMsgs = (From txMsg In RP1210_Messages Where txMsg.Channel = channel).ToArray
            Else
                txMsgs = (From txMsg In RP1210_Messages Where txMsg IsNot Nothing).ToArray
            End If
        End SyncLock
        If Not (txMsgs Is Nothing) AndAlso txMsgs.Length > 0 Then
            For Each msg In txMsgs
                Dim result = ProcessTxMessage(msg, channel)
                If Not (result Is Nothing) Then lstReturn.Add(result)
            Next
        End If
        Return lstReturn
    End Function

    ''' <summary>
    ''' Each check starts as True, so a blank condition or trigger expression does not block
    ''' sending. A parse failure forces that check to False and is logged.
    ''' </summary>
    Private Function ProcessTxMessage(ByRef txMsg As RP1210_Message, Optional channel As Integer = 0) As Object
        Dim valid As Boolean = False
        Dim triggerCheck As Boolean = True
        Dim conditionCheck As Boolean = True
        Dim delayCheck As Boolean = True

        If Not (txMsg.ConditionParseStatement Is Nothing) AndAlso Not String.IsNullOrEmpty(txMsg.ConditionParseStatement) Then
            Try
                ' The expression is evaluated and CBool converts the result; a result that cannot
                ' convert throws into the catch and counts as a failed check.
                conditionCheck = CBool(RegularExpression.Parse(txMsg.ConditionParseStatement, False))
            Catch ex As Exception
                conditionCheck = False
                AllBeltadorLog.AddLogItem($"RP1210 - TX Message '{txMsg.Name}' - Condition Parse Statement Malformed - {txMsg.ConditionParseStatement} - EX: {ex.Message}", LogItem.DataservEvents.CustomizationError)
            End Try
        End If

        If Not (txMsg.TriggerTag Is Nothing) AndAlso Not String.IsNullOrEmpty(txMsg.TriggerTag) Then
            Try
                triggerCheck = CBool(RegularExpression.Parse(txMsg.TriggerTag, False))
            Catch ex As Exception
                triggerCheck = False
                AllBeltadorLog.AddLogItem($"RP1210 - TX Message '{txMsg.Name}' - Trigger Parse Statement Malformed - {txMsg.TriggerTag} - EX: {ex.Message}", LogItem.DataservEvents.CustomizationError)
            End Try
        End If
        ' At this point, the message has passed its condition and its trigger has been pulled, should we send the message?
        ' Added the additional check on delay, end for the tag/class creation.

        Try
            ' Delay is in milliseconds. With Delay 500, a last send 200 ms ago fails the check,
            ' while one 600 ms ago passes and restamps the time. Delay 0 always passes and always
            ' stamps. The stamp happens before the condition and trigger results are combined, so
            ' a message that fails its trigger still restarts its delay window.
            If Not txMsg.Delay = 0 AndAlso (Now - txMsg.LastSendTime).TotalMilliseconds < txMsg.Delay Then
                delayCheck = False
            Else
                txMsg.UpdateLastSendTime()
            End If
        Catch ex As Exception
            delayCheck = False
            AllBeltadorLog.AddLogItem($"RP1210 - TX Message '{txMsg.Name}' - Delay Failure - {txMsg.Delay} - {txMsg.LastSendTime} - EX: {ex.Message}", LogItem.DataservEvents.CustomizationError)
        End Try


        ' All three checks are already evaluated, so the non-short-circuit And only combines them.
        valid = triggerCheck And conditionCheck And delayCheck

        ' The per-message command tag in the info tag group lets an operator force a send. A True
        ' value bypasses the condition, trigger and delay checks.
        Dim cmdState = AllBeltadorTaglist.Tag($"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{txMsg.Name}")
        Dim cmdTrigger As Boolean = False
        If Not (cmdState Is Nothing) Then
            cmdTrigger = cmdState.Value
        End If

        'Does the Message pass all evaluations for sending.  
        If valid OrElse cmdTrigger Then

            ' A one-shot message sends once per rising edge. Once latched, later passing
            ' evaluations return Nothing until an evaluation where both the checks and the command
            ' are false clears the latch below.
            If txMsg.OneShot = 1 AndAlso txMsg.OneShotLatch Then
                Return Nothing
            ElseIf txMsg.OneShot = 1 Then
                AllBeltadorLog.AddLogItem($"RP1210 - TX Message '{txMsg.Name}' - Latched", LogItem.DataservEvents.CustomizationCheckpoint)
                txMsg.OneShotLatch = True
                ' The command tag is reset only when a one-shot latches. For a message that is not
                ' a one-shot, a True command tag stays set and the message resends on every pass.
                If cmdTrigger Then cmdState.Value = False
            End If

            ' A connection type matching neither case falls out of the Select, and the function
            ' returns Nothing.
            Select Case _ConnectionType
                Case "RP1210"
                    Return SendTxMessage(txMsg)
                Case "PCAN-GATEWAY-SOCKET"
                    Return SendTXMessage_PCANGATEWAYSOCKET(txMsg)
            End Select

        ElseIf txMsg.OneShot = 1 AndAlso txMsg.OneShotLatch Then
            AllBeltadorLog.AddLogItem($"RP1210 - TX Message '{txMsg.Name}' - UnLatched", LogItem.DataservEvents.CustomizationCheckpoint)
            txMsg.OneShotLatch = False
        End If

        Return Nothing

    End Function

#End Region

    <HandleProcessCorruptedStateExceptions()>
    Private Sub SendTestMessage()

        Dim data = {Convert.ToByte("44", 16), Convert.ToByte("00", 16), Convert.ToByte("19", 16), Convert.ToByte("19", 16), Convert.ToByte("0F", 16), Convert.ToByte("0F", 16), Convert.ToByte("00", 16), Convert.ToByte("00", 16)}
        CAN_RP1210_SendMessage(CAN_J1939_CLIENTID, Convert.ToByte("21", 16), Convert.ToByte("98", 16), &HFFCB, Convert.ToByte("06"), data)

    End Sub

    <HandleProcessCorruptedStateExceptions()>
    Public Function SendTxMessage(ByVal txMsg As RP1210_Message) As Boolean
        Dim retval As Boolean

        Dim toolValid As Boolean = True

        Dim SA As Byte = 0
        If CAN_J1939_TOOL_IDS.Count = 0 OrElse (CAN_J1939_TOOL_IDS.Count > 0 AndAlso CAN_J1939_TOOL_IDS.Contains(CByte(GetValueFromDef(txMsg.Source)))) Then
            SA = CByte(GetValueFromDef(txMsg.Source))
        Else
            toolValid = False
        End If


        If toolValid Then
            Dim sendData = BuildSendDataFromDataDef(txMsg)
            Try
                retval = CAN_RP1210_SendMessage(CAN_J1939_CLIENTID, SA, CByte(GetValueFromDef(txMsg.Destination)), txMsg.PGN, CByte(GetValueFromDef(txMsg.Priority)), sendData, txMsg.AckTag)
            Catch ex As AccessViolationException
                CAN_RP1210_ReportComFailure("RP1210 - CAN_RP1210_SendMessage.DecodeTx - Managed Library Memory Corruption - Delay And try again.")
                CleanupRP1210()
                System.Threading.Thread.Sleep(6000)
                retval = False
            End Try
        Else
            AllBeltadorLog.AddLogItem($"RP1210 - TX Message '{txMsg.Name}' - Selected Tool SA is not defined in customization.", LogItem.DataservEvents.CustomizationError)
        End If

        Return retval

    End Function


#Region "CAN_RP1210 Data Folding"
    ''' <summary>
    ''' The BitArray constructor takes a count of bits, so DataLength is a bit length. Each data
    ''' part writes bits 0 to Length-1 of its own value into positions StartBit onward; for example,
    ''' StartBit 8 and Length 4 fill bits 8 to 11.
    ''' </summary>
    Private Function BuildSendDataFromDataDef(txMsg As RP1210_Message) As Byte()
        Dim sendData As New BitArray(txMsg.DataLength)  'The data to send to the available data field
        For Each dataPart In txMsg.Data
            Dim holderData As BitArray = Nothing
            ' Values containing "::" are tag expressions and are resolved at send time. Any other
            ' value goes straight to GetValueFromDef with the part's start bit.
            If dataPart.Value.Contains("::") Then
                Try
                    Dim dataFinder = RegularExpression.Parse(dataPart.Value)
                    If dataFinder.GetType Is GetType(AlveZa.Components.Tags.Tag) Then
                        dataFinder = CType(dataFinder, AlveZa.Components.Tags.Tag).Value
                        ' A tag result is converted to Integer and wrapped as a 32-bit array whose
                        ' bit 0 is the integer's least significant bit.
                        holderData = New BitArray({CType(dataFinder, Integer)})
                    ElseIf dataFinder.GetType() Is GetType(List(Of Byte)) Then
                        Dim s As String = ""

                        ' Each byte becomes two hex digits, so the list {1, AB hex} becomes
                        ' "0x01AB" before being parsed like a literal definition value.
                        For Each b As Byte In dataFinder
                            Dim h = Hex(b)
                            If h.Length = 1 Then h = "0" & h
                            s &= h
                        Next
                        dataFinder = "0x" & s
                        holderData = GetValueFromDef(dataFinder.ToString, dataPart.StartBit)
                    End If
                Catch ex As Exception
                    ' Any failure in the tag-expression path is rethrown here. Nothing in this
                    ' code catches it, so it propagates out through ProcessTxMessage.
                    Throw New NotImplementedException("RP1210_Data value parsing is only partially implemented for a very narrow range of cases.  Your case, not so much.")
                End Try
            Else
                holderData = GetValueFromDef(dataPart.Value, dataPart.StartBit)
            End If
            If Not (holderData Is Nothing) Then
                ' A part whose StartBit plus Length exceeds the message length is skipped and
                ' logged, leaving its bits zero. An expression result of any other type leaves
                ' holderData Nothing and is logged below.
                If sendData.Length >= dataPart.Length + dataPart.StartBit Then
                    For i = 0 To dataPart.Length - 1
                        sendData(i + dataPart.StartBit) = holderData(i)
                    Next
                Else
                    AllBeltadorLog.AddLogItem($"'holderData' would extend beyond length of 'sendData' in modEngineCustomizations_RP1210 - datadef - '{dataPart.Name}' of '{txMsg.Name}'", LogItem.DataservEvents.CustomizationError)
                End If
            Else
                AllBeltadorLog.AddLogItem("'holderData' was nothing in modEngineCustomizations_RP1210 when attempting to compile CANBus Command", LogItem.DataservEvents.CustomizationError)
            End If
        Next
        Return CType(BitArrayToByteArray(sendData), Byte())
    End Function

#End Region

#Region "Custom Error Reporting"
    ''' <summary>
    ''' Marks both connections as closed and writes 2 to the PLC communication-error tag. Exceptions
    ''' are swallowed so that reporting cannot interrupt the cleanup path that called it.
    ''' </summary>
    Private Sub CAN_RP1210_ReportComFailure(message As String)
        Try
            AllBeltadorLog.AddLogItem($"RP1210 - Com Error : {message}", LogItem.DataservEvents.CustomizationError)
            BoschBridge.Open = False
            Open = False
            Dim ComError = AllBeltadorTaglist.Tag(CAN_RP1210_PLC_ComErrorTag)
            If ComError Is Nothing Then
                AllBeltadorLog.AddLogItem($"RP1210 - Com Error Tag '{CAN_RP1210_PLC_ComErrorTag}' is Nothing, cannot report.", LogItem.DataservEvents.CustomizationError)
            Else
                ComError.Value = 2
                WriteSpecificTag(ComError)
                AllBeltadorLog.AddLogItem($"ISO 15765 - Com Error Tag '{CAN_RP1210_PLC_ComErrorTag}' Set to '2'.", LogItem.DataservEvents.CustomizationNotice)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes 2 to the message's acknowledgement tag. The success path writes 1, so the PLC reads 1
    ''' as sent and 2 as failed.
    ''' </summary>
    Private Sub CAN_RP1210_ReportCommandFailure(message As String, Optional AckTag As String = "")
        Try
            AllBeltadorLog.AddLogItem($"RP1210 - Command Error : {message}", LogItem.DataservEvents.CustomizationError)
            Dim ComError = AllBeltadorTaglist.Tag(AckTag)
            If ComError Is Nothing Then
                AllBeltadorLog.AddLogItem($"RP1210 - Command Error Tag '{AckTag}' is Nothing, Cannot Write.", LogItem.DataservEvents.CustomizationError)
            Else
                ComError.Value = 2
                WriteSpecificTag(ComError)
                AllBeltadorLog.AddLogItem($"ISO 15765 - Command Error Tag '{AckTag}' Set to '2'.", LogItem.DataservEvents.CustomizationNotice)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the failure path, nothing is written unless sendToPLC is set and an AckTag is named,
    ''' so messages without an acknowledgement tag produce no tag traffic on success.
    ''' </summary>
    Private Sub CAN_RP1210_ReportCommandSuccess(message As String, sendToPLC As Boolean, Optional AckTag As String = "")
        If sendToPLC AndAlso Not String.IsNullOrEmpty(AckTag) Then
            Dim ComError = AllBeltadorTaglist.Tag(AckTag)
            If ComError Is Nothing Then
                AllBeltadorLog.AddLogItem($"RP1210 - Command Error Tag '{AckTag}' is Nothing, Cannot Write.", LogItem.DataservEvents.CustomizationError)
            Else
                ComError.Value = 1
                Try
                    WriteSpecificTag(ComError)
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem($"RP1210 - Failure Writing Tag '{AckTag}', Destination Likely Disposed.", LogItem.DataservEvents.CustomizationError)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The wipe expression may yield a Tag, which is compared with the wipe value (itself resolved
    ''' through a tag if it is one), or a Boolean, which is used directly. Any other result type
    ''' means no wipe.
    ''' </summary>
    Private Function ProcessWipeCondition() As Boolean
        Dim retval As Boolean = False
        Dim wipeCheck As Boolean = False

        Try
            Dim wipeParse = RegularExpression.Parse(CAN_RP1210_WipeTag)
            If Not wipeParse Is Nothing Then
                Select Case wipeParse.GetType
                    Case GetType(AlveZa.Components.Tags.Tag)
                        Dim wipeTag = CType(wipeParse, AlveZa.Components.Tags.Tag)
                        Dim wipeValue = RegularExpression.Parse(CAN_RP1210_WipeValueTag)
                        If TypeOf wipeValue Is AlveZa.Components.Tags.Tag Then
                            wipeValue = CType(wipeValue, AlveZa.Components.Tags.Tag).Value
                        End If
                        ' The comparison is numeric when both sides are numeric, so a tag holding
                        ' "5.0" matches a wipe value of 5. Otherwise it falls back to Equals
                        ' against the tag value's text.
                        If IsNumeric(wipeTag.Value) AndAlso IsNumeric(wipeValue) Then
                            wipeCheck = Double.Parse(wipeValue).Equals(Double.Parse(wipeTag.Value.ToString))
                        Else
                            wipeCheck = wipeValue.Equals(wipeTag.Value.ToString)
                        End If
                    Case GetType(Boolean)
                        wipeCheck = CBool(wipeParse)
                End Select
            End If

            If wipeCheck Then ForceWipe()
            retval = wipeCheck

        Catch ex As Exception
            AllBeltadorLog.AddLogItem($"RP1210 - Failed parsing wipe condition - '{CAN_RP1210_WipeTag}' - '{CAN_RP1210_WipeValueTag}'. EX: '{ex.Message}'", LogItem.DataservEvents.CustomizationError)
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Channel 0 wipes every tag in the result group. Channel 1, or any channel when no channel map
    ''' exists, selects names containing "_CH1_"; another channel n selects "_CHn_", matched after
    ''' upper-casing, so "eng_ch2_rpm" is wiped for channel 2.
    ''' </summary>
    Private Sub ForceWipe(Optional channel As Integer = 0)
        If Not (AllBeltadorTaglist.TagGroups(CAN_RP1210_ResultTaggroup) Is Nothing) Then
            Dim wipeTags As ICollection = AllBeltadorTaglist.TagGroups(CAN_RP1210_ResultTaggroup).Tags.Values
            If Not channel = 0 Then
                If channel = 1 OrElse _ChannelMap.Count = 0 Then
                    wipeTags = (From ch As Tag In wipeTags Where ch.Name.ToUpper.Contains("_CH1_")).ToArray
                Else
                    wipeTags = (From ch As Tag In wipeTags Where ch.Name.ToUpper.Contains($"_CH{channel}_")).ToArray
                End If
            End If
            ' String tags are cleared and all other tags get -999. A failure on one tag is
            ' swallowed so the remaining tags are still wiped.
            For Each wipedTag As Tag In wipeTags
                Try
                    If wipedTag.Type = Tag.Tag_Type.STR Then
                        wipedTag.Value = String.Empty
                    Else
                        wipedTag.Value = -999
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
        ' _hasWiped is set even when the result tag group does not exist.
        _hasWiped = True
    End Sub

#End Region

#Region "RP1210_CLASS Abstractions"

    <HandleProcessCorruptedStateExceptions()>
    Private Function CAN_RP1210_SendMessage(ByVal ClientID As Short, ByVal SourceAddress As Byte, ByVal DestinationAddress As Byte, ByVal pgn As Integer, ByVal _priority As Byte, ByVal DATA() As Byte, Optional AckTag As String = "") As Boolean
        If CAN_RP1210 Is Nothing OrElse CAN_RP1210_WasEnabled = False Then
            Return False
        End If

        ' VB array declarations give the upper bound, so finalData has one more element than
        ' LengthOfData. That trailing element stays zero, and only LengthOfData bytes are passed
        ' to the adapter.
        Dim LengthOfData As Long = 6 + DATA.Length  'Work out the length of Data
        Dim finalData(LengthOfData) As Byte         'Create new stream to hold the final output data
        Dim returnStatus As Short = -1

        ' The header is laid out as PGN in bytes 0 to 2, least significant byte first, then
        ' priority, source and destination, with the payload from byte 6. For example, PGN FFCB
        ' hex gives CB, FF, 00.
        finalData(0) = CType((pgn And &HFF) >> 0, Byte)  'LSB of PGN
        finalData(1) = CType((pgn And &HFF00) >> 8, Byte)
        finalData(2) = CType((pgn And &HFF0000) >> 16, Byte)  'MSB of PGN
        finalData(3) = 0
        finalData(3) = finalData(3) << 7
        finalData(3) = finalData(3) Or CByte(_priority)
        finalData(4) = SourceAddress
        finalData(5) = DestinationAddress

        Array.Copy(DATA, 0, finalData, 6, DATA.Length)

        Try
            Dim txChannel As Integer = 1
            Dim sentText As String

            ' The channel is used only to record the last transmitted text. Several map entries
            ' are looked up by ClientID, a single entry is used as is, and an empty map means
            ' channel 1. A missing ClientID throws into the generic catch, which cleans up and
            ' returns False.
            If _ChannelMap.Count > 1 Then
                txChannel = _ChannelMap(ClientID)
            ElseIf _ChannelMap.Count = 1 Then
                txChannel = _ChannelMap(_ChannelMap.Keys(0))
            End If
            Dim msg = CAN_RP1210.DecodeTxJ1939Message(finalData, CType(LengthOfData, Short), 1)
            sentText = CAN_RP1210.J1939TxMessageToString(msg)
            ' AddOrUpdate keeps just the most recent text per channel, replacing any earlier
            ' entry.
            _LastTxMessage.AddOrUpdate(txChannel, sentText, Function(id, Rmessage) sentText)

            If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Sending : {CAN_RP1210.J1939TxMessageToString(msg)}", LogItem.DataservEvents.CustomizationCheckpoint)

        Catch ex As AccessViolationException
            CAN_RP1210_ReportComFailure("RP1210 - CAN_RP1210_SendMessage.DecodeTx - Managed Library Memory Corruption - Delay And try again.")
            CleanupRP1210()

            System.Threading.Thread.Sleep(6000)
            Return False
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("RP1210 Failed During Get Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace)
            CleanupRP1210()
            Return False
        End Try

        Try
            ' The send is non-blocking, so a status of 0 means the adapter accepted the frame, not
            ' that it was acknowledged on the bus.
            returnStatus = CAN_RP1210.pRP1210_SendMessage.Invoke(ClientID, finalData, LengthOfData, 0, CAN_RP1210.NON_BLOCKING_IO)
        Catch ex As AccessViolationException
            CAN_RP1210_ReportComFailure("RP1210 - CAN_RP1210_SendMessage.SendMessage - Managed Library Memory Corruption - Delay And try again.")
            CleanupRP1210()
            System.Threading.Thread.Sleep(6000)
            Return False
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("RP1210 Failed During Get Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace)
            CleanupRP1210()
            Return False
        End Try
#Region "Speed Shift Retval Boilerplate"
        ' Status 0 writes 1 to the acknowledgement tag. Status 603 or the adapter's baud-rate
        ' error starts ChangeBaud without cleanup and returns False. Any other status writes 2 to
        ' the tag, tears the connection down and returns False.
        If returnStatus = 0 Then
            CAN_RP1210_ReportCommandSuccess($"TX[{pgn}]", True, AckTag)
        ElseIf (returnStatus = 603) OrElse (returnStatus = CAN_RP1210.ERR_CANNOT_SET_CAN_BAUDRATE) Then
            ChangeBaud(ClientID)
        Else
            CAN_RP1210_ReportCommandFailure($"TX[{pgn}] - retval='{returnStatus}'", AckTag)
            CleanupRP1210()
            Return False
        End If

#End Region
        Return returnStatus = 0

    End Function

#End Region

#Region "PCAN-GATEWAY-SOCKET Specific functions"

    ''' <summary>
    ''' Only builds the frame; the caller receives it through ProcessTxMessages and nothing here
    ''' transmits it. The frame length counts a fixed 28 bytes plus the payload, and the DLC is set
    ''' to the payload byte count.
    ''' </summary>
    Private Function SendTXMessage_PCANGATEWAYSOCKET(txMsg As RP1210_Message) As PCAN_GATEWAY_CAN_FD_FRAME
        Dim frame As New PCAN_GATEWAY_CAN_FD_FRAME

        Dim sendData = BuildSendDataFromDataDef(txMsg)
        frame.Length = 28 + sendData.Length
        frame.MessageType = Convert.ToByte("80", 16)
        frame.Tag = 0
        frame.TimeStampLow = 0
        'using TimeStampHigh instead of TimeStampLow will result in wrong timestamps
        '(approx. 1h15m earlier). This will be corrected by communication server.
        frame.TimeStampHigh = &H1
        ' The channel is fixed at 1, whatever the message's own Channel value.
        frame.Channel = 1
        frame.DLC = sendData.Length
        frame.Flags = CAN_FD_Frame_Flags.Frame_Is_Extended_ID Or CAN_FD_Frame_Flags.Priority_Should_Be_Ignored
        Dim J1939Header = PGNtoJ1939ID(txMsg.PGN, 4, CByte(GetValueFromDef(txMsg.Priority)), 0, CByte(GetValueFromDef(txMsg.Source)))
        ' A PDU1 message (PDU format below 240) carries its destination in the PDU specific byte.
        If J1939Header.PDUFormat < 240 Then J1939Header.PDUSpecific = GetValueFromDef(txMsg.Destination)
        ' The J1939 header, including the destination for PDU1 formats, becomes a 29-bit
        ' identifier; the Frame_Is_Extended_ID flag set above marks it as extended.
        frame.CANID = J1939toCANID(J1939Header)
        frame.CANDATA = sendData

        SendTXMessage_PCANGATEWAYSOCKET = frame
    End Function

#End Region

#End Region


End Module
