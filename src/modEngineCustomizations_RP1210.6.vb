' Decodes received J1939 frames into scaled tag values, picks or cycles the CAN baud rate per
' channel, and runs a fixed four-step firmware query. Parsemessage cuts each field out of the
' frame's bits with BitArraySlice and BitArrayToUInt32, then applies the definition's factor and
' offset. It checks filters whose values are read by GetValueFromDef and writes the results into
' the result tag group. ChangeBaud stores the next baud per channel in _setBaud, stamps
' _LastBaudChange and calls CloseRequested at most once per second. The firmware routine reads
' transmit definitions under _MessageLock and assembles reply bytes from _EB00_Message under
' _EB00_Lock.
Imports AlveZa.modEngineCustomizations
Imports System.Collections.Concurrent
Imports DataservCommunications.Adapters.RP1210_DPA_5

Partial Public Module modEngineCustomizations_RP1210

    ''' <summary>
    ''' Decodes one received frame against one definition. Nothing is written unless the condition
    ''' is true and no filter rejects any field, so a single filtered field drops every value of the
    ''' frame.
    ''' </summary>
    Private Sub Parsemessage(MessageDef As RP1210_Message, message As BeltadorCustomizations.RP1210_DPA_5.RP1210_Class.sJ1939Message)
        Dim ba As New BitArray(message.ucData)
        Dim parsecondition As Boolean = True
        ' A condition that throws counts as false, so a malformed statement suppresses the message
        ' and is logged each time it arrives.
        If MessageDef.ConditionParseStatement IsNot Nothing AndAlso Not String.IsNullOrEmpty(MessageDef.ConditionParseStatement) Then
            Try
                parsecondition = RegularExpression.Parse(MessageDef.ConditionParseStatement, False)
            Catch ex As Exception
                parsecondition = False
                AllBeltadorLog.AddLogItem($"RP1210 - RX Message '{MessageDef.Name}' - Condition Parse Statement Malformed - {MessageDef.ConditionParseStatement} - EX: {ex.Message}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            End Try
        End If

        If parsecondition Then
            Dim tagsToAdd As New Dictionary(Of String, Object)
            Dim skipConditionCheck = False
            For Each msgDef In MessageDef.Data
                ' Fields that run past the end of the payload are skipped, not truncated. For
                ' example, an 8-byte frame has 64 bits, so StartBit 60 with Length 8 is skipped.
                ' The log entry only appears with debug logging on.
                If ba.Length < msgDef.StartBit + msgDef.Length Then
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - RX Message '{MessageDef.Name}' - Message Definition Longer than Data Provided", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                Else
                    ' Worked example: payload bytes 1 and 2 are 0x10 and 0x27, and the field has
                    ' StartBit 8 and Length 16. The raw value is 0x2710 = 10000, and Factor 0.125
                    ' with Offset 0 yields 1250. BitArray keeps bit 0 of each byte first, so the
                    ' slice reads little-endian.
                    Dim data = BitArraySlice(ba, msgDef.StartBit, msgDef.Length)
                    Dim ivalue As UInteger = BitArrayToUInt32(data)
                    Dim value As Double = ivalue * msgDef.Factor
                    value += msgDef.Offset
                    Dim taggroup = $"{MessageDef.Name}.{msgDef.Name}"

                    ' When the definition lists several sources separated by commas, the tag name
                    ' is prefixed with the sender's two-digit hex address. This happens only if
                    ' that exact address text appears in the list; otherwise tags from different
                    ' senders share one name.
                    If MessageDef.Source.Contains(",") Then
                        If MessageDef.Source.Contains($"0x{message.ucSourceAddress.ToString("X2")}") Then
                            taggroup = $"0x{message.ucSourceAddress.ToString("X2")}.{taggroup}"
                        End If
                    End If

                    ' Channel 1 and single-channel setups keep the unprefixed name.
                    If _ChannelMap.Count > 1 AndAlso message.nChannel > 1 Then
                        taggroup = $"Chan{message.nChannel}.{taggroup}"
                    End If

                    Dim fulltagname = $"TAGGROUP::{CAN_RP1210_ResultTaggroup}::TAG::{taggroup}"
                    ' Filters are matched to the field by name and compare the raw, unscaled
                    ' value. Type 1 keeps the frame only if the value is in the list, and type 2
                    ' drops it if the value is in the list. Other types do nothing.
                    For Each filterdef In (From filter In MessageDef.Filters Where filter.Name = msgDef.Name Select filter).ToArray
                        Dim values As New List(Of UInteger)
                        For Each filterval In filterdef.FilterValues
                            values.Add(GetValueFromDef(filterval.Value))
                        Next
                        If filterdef.FilterType = 1 Then
                            If Not values.Contains(ivalue) Then skipConditionCheck = True
                        ElseIf filterdef.FilterType = 2 Then
                            If values.Contains(ivalue) Then skipConditionCheck = True
                        End If
                    Next
                    ' Dictionary.Add throws if two fields produce the same tag name, which ends
                    ' the method before any tag is written.
                    tagsToAdd.Add(taggroup, value)
                End If
            Next

            If skipConditionCheck = False Then
                For Each kvp In tagsToAdd
                    Dim fulltagname = $"TAGGROUP::{CAN_RP1210_ResultTaggroup}::TAG::{kvp.Key}"
                    ' Missing tags are created as Real in the result group and registered with
                    ' their first value; existing tags only get their value updated.
                    Dim tag As AlveZa.Components.Tags.Tag = AllBeltadorTaglist.Tag(fulltagname)
                    If tag Is Nothing Then
                        tag = New AlveZa.Components.Tags.Tag(kvp.Key, CAN_RP1210_ResultTaggroup, "",
                                            AlveZa.Components.Tags.Tag.Tag_Type.Real, 0, "N/A", Nothing)
                        tag.Value = kvp.Value
                        AllBeltadorTaglist.AddOrUpdateIfNew(tag)
                    Else
                        AllBeltadorTaglist.Tag(fulltagname).Value = kvp.Value
                    End If
                Next
            Else
                Console.WriteLine("message was filtered")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Copies length bits starting at startbit into a new array indexed from 0. The caller checks
    ''' that startbit + length fits; otherwise the index read throws.
    ''' </summary>
    Private Function BitArraySlice(ba As BitArray, startbit As Short, length As Short) As BitArray
        Dim ret As New BitArray(CInt(length))
        For i = 0 To length - 1
            ret.Item(i) = ba(startbit + i)
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Bit 0 of the input becomes the least significant bit. The buffer has five bytes but only the
    ''' first four are read, so slices longer than 32 bits lose their high bits, and slices longer
    ''' than 40 bits make CopyTo throw.
    ''' </summary>
    Private Function BitArrayToUInt32(ba As BitArray) As UInteger
        Dim bytes As Byte() = New Byte(4) {}
        For i = 0 To 4
            bytes(i) = 0
        Next
        ba.CopyTo(bytes, 0)
        Return BitConverter.ToUInt32(bytes, 0)
    End Function
    ''' <summary>
    ''' Rounds the bit count up to whole bytes. For example, 12 bits gives 2 bytes, and the top four
    ''' bits of the second byte stay zero.
    ''' </summary>
    Private Function BitArrayToByteArray(bits As BitArray) As Object
        Dim RetBytes = New Byte(CInt(Math.Ceiling(bits.Length / 8)) - 1) {}
        bits.CopyTo(RetBytes, 0)
        Return RetBytes
    End Function
    ''' <summary>
    ''' Reads a filter value: "0x1F" gives 31 and "b101" gives 5. Text with neither prefix returns
    ''' 0, and the prefix check is case-sensitive.
    ''' </summary>
    Private Function GetValueFromDef(value As String) As UInt32
        If value.StartsWith("0x") Then
            Return Convert.ToUInt32(value.Substring(2), 16)
        ElseIf value.StartsWith("b") Then
            Return Convert.ToUInt32(value.Substring(1), 2)
        End If
    End Function
    ''' <summary>
    ''' Turns a "0x" hex string into bits, two characters per byte, with each byte's least
    ''' significant bit first. So "0x1F02" gives 16 bits with 0x1F in bits 0–7. A "b" value gives a
    ''' fixed 32-bit array, and any other text returns Nothing.
    ''' </summary>
    Private Function GetValueFromDef(value As String, startBit As Integer) As BitArray
        If value.StartsWith("0x") Then
            Dim hexText As String = Mid(value, 3, value.Length - 1)
            Dim bits As New BitArray(CInt(hexText.Length / 2 * 8))
            Dim byteIndex As Integer = 0
            For i = 0 To hexText.Length - 2 Step 2
                Dim byteText As String = Mid(hexText, i + 1, 2)
                Dim byteBits As New BitArray(New Integer() {Convert.ToInt16(byteText, 16)})
                For bit = 0 To 7
                    bits(byteIndex * 8 + bit) = byteBits(bit)
                Next
                byteIndex += 1
            Next
            Return bits
        ElseIf value.StartsWith("b") Then
            Dim number As UInteger = Convert.ToUInt32(value.Substring(1), 2)
            ' The unsigned number is reinterpreted as Int32 through its bytes, so values above
            ' Int32.MaxValue keep their bit pattern instead of overflowing.
            Dim bits As New BitArray(New Integer() {BitConverter.ToInt32(BitConverter.GetBytes(number), 0)})
            Return bits
        End If
    End Function
    ''' <summary>
    ''' Picks the channel for the client, then decides the next baud for it. With several channels,
    ''' ClientID must be a key of _ChannelMap. With one channel, that channel is used whatever
    ''' ClientID is, and with none, channel 1 is used.
    ''' </summary>
    Private Sub ChangeBaud(ClientID As Object)
        Dim channel As Integer = 1
        If _ChannelMap.Count > 1 Then
            channel = _ChannelMap(CInt(ClientID))
        ElseIf _ChannelMap.Count = 1 Then
            channel = _ChannelMap(_ChannelMap.Keys(0))
        End If
        If BeltadorCustomizations.CustomizationHandler.GetInstance.IsEnabled("RP1210-OnlyAutoBaud") Then
            Dim newbaud As String = "Auto"
            _setBaud.AddOrUpdate(channel, newbaud, Function(oldkey, oldvalue) newbaud)
        ElseIf _defaultBaud.ToUpper.StartsWith("UNIT") AndAlso _defaultBaud.Contains("-") Then
            Dim testbaud As String = "Auto"
            Try
                testbaud = RegularExpression.Parse(_defaultBaud.Split({"-"c}, StringSplitOptions.RemoveEmptyEntries)(1), Nothing)
                If String.IsNullOrEmpty(testbaud) Then
                    testbaud = "Auto"
                End If
            Catch ex As Exception
            End Try
            _setBaud.AddOrUpdate(channel, testbaud, Function(oldkey, oldvalue) testbaud)
        ElseIf _defaultBaud.ToUpper.StartsWith("UNIT") Then
            Dim testbaud As String = "Auto"
            Try
                testbaud = RegularExpression.Parse("RUNNINGCIRCUIT::RunTest_Circuit::ACTIVERECIPETABLEVALUE::ProgramDownload_Password_Baudrate", Nothing)
                If String.IsNullOrEmpty(testbaud) Then
                    testbaud = "Auto"
                End If
            Catch ex As Exception
            End Try
            _setBaud.AddOrUpdate(channel, testbaud, Function(oldkey, oldvalue) testbaud)
        Else
            ' Plain defaults cycle: Auto goes to the default, 250000 and 500000 alternate, and any
            ' other stored value is left as is. The channel must already have an entry in
            ' _setBaud, since Item throws for a missing key.
            If _setBaud.Item(channel).Equals("Auto") Then
                Dim newbaud As String = _defaultBaud
                _setBaud.AddOrUpdate(channel, newbaud, Function(oldkey, oldvalue) newbaud)
            ElseIf _setBaud.Item(channel).Equals("250000") Then
                Dim newbaud As String = "500000"
                _setBaud.AddOrUpdate(channel, newbaud, Function(oldkey, oldvalue) newbaud)
            ElseIf _setBaud.Item(channel).Equals("500000") Then
                Dim newbaud As String = "250000"
                _setBaud.AddOrUpdate(channel, newbaud, Function(oldkey, oldvalue) newbaud)
            End If
        End If
        ' The timestamp is updated even when the cycle left the baud unchanged.
        _LastBaudChange.AddOrUpdate(channel, DateTime.Now, Function(oldkey, oldvalue) DateTime.Now)

        ' Close requests are throttled to one per second across all channels, so several channels
        ' switching together trigger a single CloseRequested.
        If (DateTime.Now - _LastBaudChangeCloseRequestTime).TotalMilliseconds > 1000 Then
            _LastBaudChangeCloseRequestTime = DateTime.Now
            CloseRequested()
        End If
    End Sub
    ''' <summary>
    ''' Sends four firmware requests in order and stores the reply text in GalvezaFirmware_Result.
    ''' Nothing is sent unless all four named transmit messages exist and their conditions pass. Any
    ''' exception ends the request without a log entry.
    ''' </summary>
    Private Sub Galveza_Issue_FirmwareRequest()
        AllBeltadorLog.AddLogItem("RP1210 - Entered Galveza Firmware Request", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
        Try
            Dim FirmwareRequest1 As RP1210_Message = Nothing
            Dim FirmwareRequest2 As RP1210_Message = Nothing
            Dim FirmwareRequest3 As RP1210_Message = Nothing
            Dim FirmwareRequest4 As RP1210_Message = Nothing
            Dim RequestMessages As RP1210_Message() = Nothing
            ' The definitions are copied under the lock so the loop below does not hold
            ' _MessageLock while it evaluates conditions.
            SyncLock _MessageLock
                RequestMessages = (From msg In RP1210_Messages
                                   Where
                                       msg.Direction = RP1210_Direction.TRANSMIT OrElse msg.Direction = RP1210_Direction.TX_AND_RX
                                   Select msg).ToArray
            End SyncLock
            If RequestMessages IsNot Nothing AndAlso RequestMessages.Length > 0 Then
                For Each reqMessage In RequestMessages
                    Dim parsecondition As Boolean = True
                    If reqMessage.ConditionParseStatement IsNot Nothing AndAlso Not String.IsNullOrEmpty(reqMessage.ConditionParseStatement) Then
                        Try
                            parsecondition = RegularExpression.Parse(reqMessage.ConditionParseStatement, False)
                        Catch ex As Exception
                            parsecondition = False
                            AllBeltadorLog.AddLogItem($"RP1210 - RX Message '{reqMessage.Name}' - Condition Parse Statement Malformed - {reqMessage.ConditionParseStatement} - EX: {ex.Message}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                        End Try
                    End If
                    ' Names compare case-insensitively. If several definitions share a name, the
                    ' last one whose condition passes is used.
                    If parsecondition Then
                        If reqMessage.Name.ToUpper = "Galveza_FIRMWARE_1".ToUpper Then
                            FirmwareRequest1 = reqMessage
                        ElseIf reqMessage.Name.ToUpper = "Galveza_FIRMWARE_2".ToUpper Then
                            FirmwareRequest2 = reqMessage
                        ElseIf reqMessage.Name.ToUpper = "Galveza_FIRMWARE_3".ToUpper Then
                            FirmwareRequest3 = reqMessage
                        ElseIf reqMessage.Name.ToUpper = "Galveza_FIRMWARE_4".ToUpper Then
                            FirmwareRequest4 = reqMessage
                        End If
                    End If
                Next
                If FirmwareRequest1 IsNot Nothing AndAlso FirmwareRequest2 IsNot Nothing AndAlso FirmwareRequest3 IsNot Nothing AndAlso FirmwareRequest4 IsNot Nothing Then
                    ' Clearing both the result tag and the collected reply bytes before the first
                    ' send keeps bytes from an earlier request out of this result.
                    AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Result").Value = String.Empty
                    AllBeltadorLog.AddLogItem("RP1210 - Entered Galveza Firmware Clearing Message", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    SyncLock _EB00_Lock
                        _EB00_Message.Clear()
                    End SyncLock
                    AllBeltadorLog.AddLogItem("RP1210 - Sending Galveza Firmware Request FEDA", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    SendTxMessage(FirmwareRequest1)
                    ' The pauses between sends give replies time to collect in _EB00_Message
                    ' before it is read below. The whole sequence blocks the calling thread for
                    ' about three seconds.
                    Threading.Thread.Sleep(500)
                    AllBeltadorLog.AddLogItem("RP1210 - Sending Galveza Firmware Request First Response", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    SendTxMessage(FirmwareRequest2)
                    Threading.Thread.Sleep(1000)
                    AllBeltadorLog.AddLogItem("RP1210 - Sending Galveza Firmware Request Second Response", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    SendTxMessage(FirmwareRequest3)
                    Threading.Thread.Sleep(1000)
                    AllBeltadorLog.AddLogItem("RP1210 - Sending Galveza Firmware Request Finished", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    SendTxMessage(FirmwareRequest4)
                    Threading.Thread.Sleep(500)
                    AllBeltadorLog.AddLogItem("RP1210 - Entered Galveza Firmware Ordering Results", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    SyncLock _EB00_Lock
                        Dim sb As New Text.StringBuilder
                        ' Reply groups are joined in key order. Each zero byte becomes a space and
                        ' other bytes map directly to characters, so 65 becomes "A".
                        Dim bytegroups = From b In _EB00_Message
                                         Order By b.Key
                                         Select b.Value
                        For Each bytegroup In bytegroups
                            For Each b In bytegroup
                                If b = 0 Then
                                    sb.Append(" ")
                                Else
                                    sb.Append(Convert.ToChar(b))
                                End If
                            Next
                        Next
                        AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Result").Value = sb.ToString
                    End SyncLock
                    AllBeltadorLog.AddLogItem("RP1210 - Finished Galveza Firmware Request FEDA", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Module
