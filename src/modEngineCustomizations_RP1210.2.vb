' Keeps the RP1210 tag list ready, loads the RP1210 adapter library once, and brings in frames
' from PCAN gateway sockets. InitializeTags resets the info-group status tags, and
' InitializeMessageTags resets one numeric result tag per message data item, per source and per
' channel. InitializeRP1210 creates the shared CAN_RP1210 object under _InitilizeLock. For each
' gateway address, InitializePCANGATEWAYSOCKET starts a connect task and a poll task. Polled
' frames pass through ProcessReceive_PCANGATEWAY, which decodes the 29-bit ID with CANIDtoJ1939
' into an sJ1939Message, records per-channel receive state and hands it to
' CAN_RP1210_ProcessResponse.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports DataservCustomizations.RP1210_DPA_5
Imports AlveZa.Components.Tags
Imports Newtonsoft.Json

Partial Public Module modEngineCustomizations_RP1210

    ''' <summary>
    ''' Each call resets existing tags to their starting values instead of only adding missing ones,
    ''' so it also clears state left over from an earlier session.
    ''' </summary>
    Private Sub InitializeTags()
        ' Both tag groups are created outside the Try, so a failure here is not swallowed the way
        ' the tag updates below are.
        If AllBeltadorTaglist.TagGroups(CAN_RP1210_ResultTaggroup) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(CAN_RP1210_ResultTaggroup, "", 1000, "RP1210"))
        End If
        If AllBeltadorTaglist.TagGroups(CAN_RP1210_InfoTaggroup) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(CAN_RP1210_InfoTaggroup, "", 1000, "RP1210_INFO"))
        End If

        Try
            Dim _message As RP1210_Message() = Nothing
            ' Copies the messages that have a Source into an array while holding _MessageLock, so
            ' the loop below never walks RP1210_Messages while other code changes it.
            SyncLock _MessageLock
                _message = (From existing In RP1210_Messages
                            Where Not existing.Source Is Nothing
                            Select existing).ToArray()
            End SyncLock

            If Not (_message Is Nothing) AndAlso _message.Length > 0 Then
                For Each item In _message
                    Dim itemName As String = String.Format("{0}", item.Name)
                    ' Builds the same full-name form the tag list uses for lookup. Finding the tag
                    ' resets it to False; otherwise a new Bool tag is added.
                    Dim newtagfullname As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{itemName}"
                    If AllBeltadorTaglist.Tag(newtagfullname) Is Nothing Then
                        Dim TE = New Tag(itemName, CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.Bool)
                        TE.Value = False
                        AllBeltadorTaglist.AddOrUpdateIfNew(TE)
                    Else
                        AllBeltadorTaglist.Tag(newtagfullname).Value = False
                    End If
                Next
            End If

            ' Version, DetailVersion and Hardware are cleared to empty text on every call, so no
            ' value from a previous adapter remains visible.
            If AllBeltadorTaglist.Tag(CAN_INFO_VersionTagFullName) Is Nothing Then
                Dim TE = New Tag("Version", CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.STR)
                TE.Value = String.Empty
                AllBeltadorTaglist.AddOrUpdateIfNew(TE)
            Else
                AllBeltadorTaglist.Tag(CAN_INFO_VersionTagFullName).Value = String.Empty
            End If

            If AllBeltadorTaglist.Tag(CAN_INFO_DetailVersionTagFullName) Is Nothing Then
                Dim TE = New Tag("DetailVersion", CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.STR)
                TE.Value = String.Empty
                AllBeltadorTaglist.AddOrUpdateIfNew(TE)
            Else
                AllBeltadorTaglist.Tag(CAN_INFO_DetailVersionTagFullName).Value = String.Empty
            End If


            If AllBeltadorTaglist.Tag(CAN_INFO_HardwareTagFullName) Is Nothing Then
                Dim TE = New Tag("Hardware", CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.STR)
                TE.Value = String.Empty
                AllBeltadorTaglist.AddOrUpdateIfNew(TE)
            Else
                AllBeltadorTaglist.Tag(CAN_INFO_HardwareTagFullName).Value = String.Empty
            End If

            ' These tags are looked up by group and short name instead of by a prebuilt full name;
            ' the result is the same kind of reset.
            If AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Request") Is Nothing Then
                Dim TE = New Tag("GalvezaFirmware_Request", CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.Bool)
                TE.Value = False
                AllBeltadorTaglist.AddOrUpdateIfNew(TE)
            Else
                AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Request").Value = False
            End If
            If AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Result") Is Nothing Then
                Dim TE = New Tag("GalvezaFirmware_Result", CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.STR)
                TE.Value = String.Empty
                AllBeltadorTaglist.AddOrUpdateIfNew(TE)
            Else
                AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "GalvezaFirmware_Result").Value = String.Empty
            End If

            If AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "CloseRequest") Is Nothing Then
                Dim TE = New Tag("CloseRequest", CAN_RP1210_InfoTaggroup, "", Tag.Tag_Type.Bool)
                TE.Value = False
                AllBeltadorTaglist.AddOrUpdateIfNew(TE)
            Else
                AllBeltadorTaglist.Tag(CAN_RP1210_InfoTaggroup, "CloseRequest").Value = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Nested Try blocks limit a failure to the smallest unit: one tag name, one data item, one
    ''' message, or the whole pass. Failures are logged only when CAN_RP1210_DebugLoging is on.
    ''' </summary>
    Private Sub InitializeMessageTags()
        If CAN_RP1210_DebugLoging Then
            Try
                AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {MethodInfo.GetCurrentMethod.Name}", LogItem.DataservEvents.CustomizationCheckpoint, "Detail DEBUG", String.Join(vbCrLf, (New StackTrace).GetFrames.Select(Function(frame) frame.GetMethod.Name)), LogLevel.Info)
            Catch ex As Exception
            End Try
        End If

        Try
            For Each t In RP1210_Messages
                Try
                    For Each d In t.Data
                        Try
                            Dim itemList As New List(Of String)
                            ' The base tag name is "Message.Data". A Source that is Nothing makes
                            ' Contains throw, which the level 2 handler catches, skipping only
                            ' this data item.
                            Dim name As String = $"{t.Name}.{d.Name}"

                            'Since we already have it formatted in source for J1939, just add it in
                            If t.Source.Contains(",") Then
                                ' With a comma-separated Source, each entry becomes its own
                                ' prefixed name. GetValueFromDef's value is written as at least
                                ' two hex digits, so a value of 3 gives "0x03.Message.Data".
                                For Each s In t.Source.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                                    itemList.Add($"0x{GetValueFromDef(s.Trim).ToString("X2")}.{name}")
                                Next
                            Else
                                'Add the Messagename.dataname combo
                                itemList.Add(name)
                            End If

                            'Duplicate for Every Channel
                            If _ChannelMap.Count > 1 Then
                                ' The base names are copied first because adding to itemList while
                                ' enumerating it would throw. Base names stay in the list, so 2
                                ' source names with 3 channel entries give 2 + 6 = 8 tags; with
                                ' one channel no "Chan" names are added.
                                Dim baseItems As String() = itemList.ToArray()
                                For Each _channelmapEntry In _ChannelMap
                                    For Each _temp In baseItems
                                        itemList.Add($"Chan{_channelmapEntry}.{_temp}")
                                    Next
                                Next
                            End If

                            For Each itemname In itemList
                                Try
                                    If AllBeltadorTaglist.Tag(itemname) Is Nothing Then
                                        Dim TE = New Tag(itemname, CAN_RP1210_ResultTaggroup, "", Tag.Tag_Type.Real)
                                        ' New and existing result tags both start at -999 until a
                                        ' decoded value overwrites them.
                                        TE.Value = -999
                                        AllBeltadorTaglist.AddOrUpdateIfNew(TE)
                                    Else
                                        AllBeltadorTaglist.Tag(itemname).Value = -999
                                    End If

                                Catch ex As Exception
                                    If CAN_RP1210_DebugLoging Then
                                        Try
                                            AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {MethodInfo.GetCurrentMethod.Name} - level 3", LogItem.DataservEvents.CustomizationCheckpoint, ex.Message, ex.StackTrace, LogLevel.Info)
                                        Catch inex As Exception
                                        End Try
                                    End If
                                End Try
                            Next
                        Catch ex As Exception
                            If CAN_RP1210_DebugLoging Then
                                Try
                                    AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {MethodInfo.GetCurrentMethod.Name} - level 2", LogItem.DataservEvents.CustomizationCheckpoint, ex.Message, ex.StackTrace, LogLevel.Info)
                                Catch inex As Exception
                                End Try
                            End If
                        End Try
                    Next
                Catch ex As Exception
                    If CAN_RP1210_DebugLoging Then
                        Try
                            AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {MethodInfo.GetCurrentMethod.Name} - level 1", LogItem.DataservEvents.CustomizationCheckpoint, ex.Message, ex.StackTrace, LogLevel.Info)
                        Catch inex As Exception
                        End Try
                    End If
                End Try
            Next

        Catch ex As Exception
            If CAN_RP1210_DebugLoging Then
                Try
                    AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {MethodInfo.GetCurrentMethod.Name} - level 0", LogItem.DataservEvents.CustomizationCheckpoint, ex.Message, ex.StackTrace, LogLevel.Info)
                Catch inex As Exception
                End Try
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The attribute lets the AccessViolationException handler below catch a memory fault raised
    ''' inside the native library load.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Sub InitializeRP1210()
        ' A cheap check before locking: it does nothing if the object already exists or the
        ' connection is not RP1210.
        If (Not CAN_RP1210 Is Nothing) OrElse Not _ConnectionType = "RP1210" Then Return
        Dim lockTaken As Boolean = False
        Try

            ' TryEnter does not wait. A concurrent caller finds the lock held and returns at once
            ' instead of loading the library a second time.
            Monitor.TryEnter(_InitilizeLock, lockTaken)

            If lockTaken Then

                ' Checked again under the lock, because another thread may have finished
                ' initializing between the first check and TryEnter.
                If (Not CAN_RP1210 Is Nothing) OrElse Not _ConnectionType = "RP1210" Then Exit Sub

                Try

                    ' CAN_RP1210 is assigned before the library loads, so a failed load must go
                    ' through CleanupRP1210.
                    CAN_RP1210 = New RP1210_Class
                    CAN_RP1210.LoadDLLAndFunctions(CAN_RP1210_DLL_Path)

                Catch ex As AccessViolationException
                    ' The six-second sleep runs while the lock is still held, so other callers
                    ' return early during the delay.
                    CAN_RP1210_ReportComFailure($"RP1210 - InitializeRP1210 - Managed Library Memory Corruption - Delay And try again. - {ex.Message}")
                    Thread.Sleep(6000)
                    CleanupRP1210()
                    Return
                Catch ex As Exception
                    CAN_RP1210_ReportComFailure($"RP1210 - InitializeRP1210 - Library Load Failure - {ex.Message}")
                    CleanupRP1210()
                    Return
                End Try

            Else
                Return
            End If
        Catch ex As Exception
        Finally
            ' The Finally also runs on the Exit Sub and Return paths above, so the lock is
            ' released only when TryEnter actually took it.
            If lockTaken Then Monitor.Exit(_InitilizeLock)
        End Try

    End Sub

    <HandleProcessCorruptedStateExceptions>
    Private Sub InitializePCANGATEWAYSOCKET(addresses As KeyValuePair(Of String, Integer)())
        ' hostAddress and port are declared inside the loop, so each task captures its own pair
        ' instead of the last one.
        For Each item In addresses
            Dim hostAddress As String = item.Key
            Dim port As Integer = item.Value
            Task.Run(Async Function()

                         Try
                             Dim i As Integer = 0
                             ' Retries until PCANSETTINGSetup succeeds. Nine failures each wait 1
                             ' s, and the tenth reports and waits 5 s before the count restarts,
                             ' so a failure is reported about every 14 s plus connection time. No
                             ' close check stops this loop.
                             While True
                                 Try
                                     PCANSETTINGSetup(hostAddress, port)
                                     Exit While
                                 Catch ex As Exception
                                     i += 1
                                     If i >= 10 Then
                                         CAN_RP1210_ReportComFailure($"RP1210 PCAN_GATEWAYSOCKET - Problem Connecting to host address: {hostAddress} / port: {port}")
                                         i = 0
                                         Threading.Thread.Sleep(5000)
                                     Else
                                         Threading.Thread.Sleep(1000)
                                     End If
                                 End Try
                             End While

                         Catch ex As Exception
                         End Try
                     End Function)
            ' Started whether or not the connection succeeded. It sleeps only after an exception,
            ' so an empty poll loops straight back. It ends when the link is closed
            ' (CloseRequested), as the read timer of an adapter link does; the next start of
            ' monitoring starts another.
            Task.Run(Async Function()

                         Try
                             Do Until CAN_RP1210_IsClosed

                                 Try
                                     Dim pcanframes As List(Of PCAN_GATEWAY_CAN_FD_FRAME) = PCANGatewaySocketConnect.GetPCANFrames()
                                     If Not pcanframes Is Nothing AndAlso pcanframes.Count > 0 Then
                                         For Each frame In pcanframes
                                             ProcessReceive_PCANGATEWAY(frame)
                                         Next
                                     End If
                                 Catch ex As Exception
                                     Threading.Thread.Sleep(50)
                                 End Try

                             Loop

                         Catch ex As Exception
                         End Try
                     End Function)

        Next
    End Sub

    <HandleProcessCorruptedStateExceptions>
    Private Sub ProcessReceive_PCANGATEWAY(packet As PCAN_GATEWAY_CAN_FD_FRAME)
        ' Every exception is swallowed here, so a bad frame is dropped without ending the poll
        ' loop and without its 50 ms back-off.
        Try

            Dim newmsg As New RP1210_Class.sJ1939Message
            Dim response() As Byte = New Byte(10 + packet.DLC - 1) {}
            Dim bytesT() As Byte = BitConverter.GetBytes(packet.TimeStampLow)
            Dim bytesC() As Byte = BitConverter.GetBytes(packet.CANID)

            With newmsg
                .ulTimeStamp = BitConverter.ToUInt32(bytesT, 0)
                .nChannel = packet.Channel

                ' The priority, source address, destination and PGN below all come from this
                ' decoded ID.
                Dim j1939 As J1939ID = CANIDtoJ1939(packet.CANID)

                .nChannel = packet.Channel
                .ulTimeStamp = packet.TimeStampLow
                .ucSourceAddress = j1939.SourceID
                ' PDU1 frames keep the destination from the PS byte; PDU2 frames are recorded as sent
                ' to 255, the J1939 global address.
                .ucDestAddress = If(j1939.PDUFormat < 240, CByte(j1939.PDUSpecific And &HFF), CByte(255))

                .ucPriority = j1939.Priority
                .sHow = "CAN"

                ' For a PDU1 frame the PGN carries 0 in its low byte, because that byte is the
                ' destination stored in ucDestAddress.
                .ulPGN = j1939.PGN

                .ulDataLength = packet.DLC
                .ucData = packet.CANDATA
                If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - PCAN Gateway to J1939 : {CAN_RP1210.J1939RxMessageToString(newmsg)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

            End With

            ' AddOrUpdate adds the channel key on its first frame and replaces the value
            ' afterwards, so each channel keeps only its latest time and text.
            _LastResponseTime.AddOrUpdate(newmsg.nChannel, DateTime.Now, Function(oldkey, oldvalue) DateTime.Now)
            _LastRxMessage.AddOrUpdate(newmsg.nChannel, CAN_RP1210.J1939RxMessageToString(newmsg), Function(key, value) CAN_RP1210.J1939RxMessageToString(newmsg))
            ' The frame reaches the shared response handling only after the per-channel
            ' bookkeeping has been updated.
            CAN_RP1210_ProcessResponse(newmsg)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Splits a 29-bit extended ID: bits 26-28 priority, bit 25 reserved, bit 24 data page, bits
    ''' 16-23 PF, bits 8-15 PS, bits 0-7 source. ExtID takes bits 29-31. Example: 0x0CF00400 gives
    ''' priority 3, PF 0xF0, PS 0x04, source 0.
    ''' </summary>
    Private Function CANIDtoJ1939(canid As UInteger) As J1939ID
        Dim _id As New J1939ID
        With _id
            _id.ExtID = CByte(canid >> 29)
            _id.Priority = CByte(canid >> 26 And &H7UL)
            _id.Reserverd = CByte(canid >> 25 And &H1UL)
            _id.DataPage = CByte(canid >> 24 And &H1UL)
            _id.PDUFormat = CUShort(canid >> 16 And &HFFUL)
            _id.PDUSpecific = CUShort(canid >> 8 And &HFFUL)
            _id.SourceID = CUShort(canid >> 0 And &HFFUL)

            ' PS counts toward the PGN only when PF is 240 or more. In 0x0CF00400, PF 240 makes
            ' the PGN 0xF004; in 0x18EA00F9, PF 0xEA keeps PS out and the PGN is 0xEA00.
            Dim [cint] As Integer = If(.PDUFormat >= 240, CInt(CUShort(.PDUSpecific << 0)), 0)
            .PGN = CUInt([cint])
            .PGN = (CUShort(.PDUFormat << 8)) Or .PGN  'PDU is lower 2
            .PGN = ((.DataPage And &HFF) << 16) Or .PGN 'DataPage is 3rd
            ' The reserved bit goes in as PGN bit 17, above the data page at bit 16.
            .PGN = ((.Reserverd And &HFF) << 17) Or .PGN

        End With
        Return _id
    End Function

    ''' <summary>
    ''' Packs the fields back in the layout CANIDtoJ1939 reads, but ExtID is not packed, so bits
    ''' 29-31 are always 0. PS is written whatever PF is, so for PDU1 it carries the destination.
    ''' Priority 3, PF 0xF0, PS 0x04 and source 0 give back 0x0CF00400.
    ''' </summary>
    Private Function J1939toCANID(jid As J1939ID) As UInteger
        Dim _id As UInteger = 0
        ' If a conversion throws, the value packed so far is returned; if the first step fails,
        ' that value is 0.
        Try
            _id = CUInt(((jid.PDUSpecific And &HFFFFFFFF) << 8) Or (jid.SourceID))
            _id = CUInt(((jid.PDUFormat And &HFFFFFFFF) << 16) Or (_id))
            _id = CUInt(((jid.DataPage And &HFFFFFFFF) << 24) Or (_id))
            _id = CUInt(((jid.Reserverd And &HFFFFFFFF) << 25) Or (_id))
            _id = CUInt(((jid.Priority And &HFFFFFFFF) << 26) Or (_id))

        Catch ex As Exception
        End Try

        Return _id
    End Function

    Private Function PGNtoJ1939ID(pgn As UInteger, extid As Byte, priority As Byte, reserved As Byte, sourceid As Byte) As J1939ID
        Dim j1939 As New J1939ID
        j1939.PGN = pgn
        j1939.ExtID = extid
        j1939.Priority = priority
        j1939.Reserverd = reserved
        j1939.SourceID = sourceid
        ' Data page comes from PGN bit 16. The reserved field comes from the argument and not from
        ' PGN bit 17.
        j1939.DataPage = CByte((pgn >> 16) And &H1UL)
        j1939.PDUFormat = CUShort((pgn >> 8) And &HFFUL)
        ' PS is the PGN's low byte, so PGN 0xEA00 yields PS 0, which J1939toCANID then packs as
        ' the destination.
        j1939.PDUSpecific = CUShort(pgn And &HFFUL)

        Return j1939
    End Function

    Private Sub InitializeInfoMonitor()
        'Start Info Monitor

        Dim newtask As New System.Threading.Tasks.Task(AddressOf CAN_RP1210Info_Monitor)
        ' The task is started on the default scheduler and no reference is kept; each call starts
        ' another monitor.
        newtask.Start()
    End Sub

End Module
