' Runs a named manual operation by dispatching on operation.Name. Each branch reads its settings
' from a CustomizationItem whose CustomData is a pipe-delimited string, and resolves tag paths
' through RegularExpression.Parse. It then acts on a device through PacketTransport stepper
' packets, raw IPC3Messager frames, an XMODEM transfer, or the IPC3 and Liteport readers, and
' usually reports the outcome with WriteSpecificTag. The valve and compressor branches share one
' shape: send a packet with retries, wait scanInterval milliseconds, then write 1 for an
' acknowledged reply or 2 otherwise. Several branches act only for particular
' PresetControlBoardType values and do nothing at all for others. Because the method is Async Sub,
' its caller regains control at the first Await and cannot observe completion; exceptions reaching
' the outer Catch are logged, not rethrown.
Imports DataservCustomizations
Imports DataservCustomizations.BrineNex
Imports BeltadorData.Components.Events
Imports AlveZa.Components.Operations
Imports AlveZa.Components.Tags
Imports BeltadorGlobal
Imports BeltadorManualOperations.Components
Imports BeltadorParseEngine.Components
Imports DataservTetraCOMM
Imports System.Threading

Partial Public Module modMainProgram

    ''' <summary>
    ''' Names not matched by any Case fall through the Select with no action and no log entry.
    ''' </summary>
    Public Async Sub PerformCustomAction(ByVal operation As Operation)
        ' Valve and compressor branches read CustomData fields by position: 2 = valve position, 3
        ' = response tag, 4 = scan interval in ms, 5 = optional retries, 6 = optional readback
        ' tag. For example, "a|b|120|RespTag|250|3|PosTag" sends 120, retries 3 times, waits 250
        ' ms, and on acknowledgement writes 120 to PosTag and 1 to RespTag.
        Dim responseTagCustomDataIndex As Integer = 3
        Dim alarmPointOffset As Integer = 5
        ' Default retry count, used only when CustomData has fewer than six fields.
        Dim retries As Integer = 2
        ' Milliseconds to wait between getting the stepper reply and writing the response tag.
        Dim scanInterval As Integer = 0

        ' Initalize the PacketTransport class
        Dim pktTrans As New PacketTransport
        ' An empty string means no readback tag was configured, so the position write-back after
        ' sending is skipped.
        Dim readIPTagAddress As String = ""
        Dim response As StepperPacket
        ' Starts as Nothing, so a Catch that runs before the tag is read from CustomData skips the
        ' failure write.
        Dim stepperResponseTag As String

        ' Outer handler for branches without their own Try; the valve and compressor branches
        ' catch their own errors first.
        Try
            Select Case operation.Name
                Case "ValveToOpenAll"
                    Try
                        Dim valveToOpenAll As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ValveToOpenAll")
                        ' The response tag is read before anything else can fail, so the Catch
                        ' below can still report failure on it.
                        stepperResponseTag = valveToOpenAll.CustomData.Split("|")(responseTagCustomDataIndex)
                        ' The string field is converted to Integer implicitly; a non-numeric value
                        ' throws and lands in the Catch, which writes 2.
                        scanInterval = valveToOpenAll.CustomData.Split("|")(4)
                        ' Fields 5 and 6 are optional; the length checks keep a short CustomData
                        ' from indexing past the array. Integer.Parse still throws on a present
                        ' but non-numeric field.
                        If valveToOpenAll.CustomData.Split("|").Length >= 6 Then
                            retries = Integer.Parse(valveToOpenAll.CustomData.Split("|")(5))
                            If valveToOpenAll.CustomData.Split("|").Length >= 7 Then readIPTagAddress = valveToOpenAll.CustomData.Split("|")(6)
                        End If
                        ' Field 2 is either a literal position or, if it contains "::", a tag path
                        ' resolved to its current value.
                        Dim valvePosApp As String = valveToOpenAll.CustomData.Split("|")(2)                             '* This is the valve position *'
                        If valvePosApp IsNot Nothing Then
                            If valvePosApp.Contains("::") Then valvePosApp = RegularExpression.Parse(valvePosApp, Nothing)
                        End If
                        If valvePosApp IsNot Nothing Then
                            AllBeltadorLog.AddLogItem("Sending valve position '" & valvePosApp.ToString & "' to stepper.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                            ' Packet template 5 has its last data element replaced with the
                            ' numeric position. The other valve branches differ only in the
                            ' template index: 2, 3 and 4.
                            response = pktTrans.SendPacket(PacketTransport.ValidPackets(5).SetLastDataElement(StringToInt(valvePosApp)), retries)
                            stepperResponseTag = valveToOpenAll.CustomData.Split("|")(responseTagCustomDataIndex)

                            ' Readback tag on success gets the position that was sent, and on a
                            ' negative reply gets -1. Neither is written when no readback tag is
                            ' configured.
                            If response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, valvePosApp)
                            ElseIf Not response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, -1)
                            End If

                            ' response?.IsAcknowledge is a nullable Boolean; Nothing takes the
                            ' False arm, so a missing response also yields 2.
                            Dim nAckTagValue As Integer = If(response?.IsAcknowledge, 1, 2)

                            ' Thread.Sleep blocks the calling thread for the whole interval; this
                            ' runs before any Await, so the caller is blocked too.
                            Threading.Thread.Sleep(scanInterval)
                            ' Written only after the wait, so the response tag changes no earlier
                            ' than scanInterval after the reply.
                            WriteSpecificTag(stepperResponseTag, nAckTagValue)
                            AllBeltadorLog.AddLogItem("Wrote " & nAckTagValue & " to " & stepperResponseTag, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        End If
                    Catch ex As Exception
                        ' Errors are reported with the same value 2 as a negative acknowledgement,
                        ' so the tag reader cannot tell a configuration error from a refused
                        ' packet.
                        If stepperResponseTag IsNot Nothing Then WriteSpecificTag(stepperResponseTag, 2)
                        AllBeltadorLog.AddLogItem("Error in SZ PerformCustomAction: " & ex.Message, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End Try

                ' Same flow as ValveToOpenAll, but using customization "ValveToPositionOne" and
                ' packet template 2.
                Case "ValveToPositionOne"
                    Try
                        Dim valveToPositionOne As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ValveToPositionOne")
                        stepperResponseTag = valveToPositionOne.CustomData.Split("|")(responseTagCustomDataIndex)
                        scanInterval = valveToPositionOne.CustomData.Split("|")(4)
                        If valveToPositionOne.CustomData.Split("|").Length >= 6 Then
                            retries = Integer.Parse(valveToPositionOne.CustomData.Split("|")(5))
                            If valveToPositionOne.CustomData.Split("|").Length >= 7 Then readIPTagAddress = valveToPositionOne.CustomData.Split("|")(6)
                        End If
                        Dim valvePosApp As String = valveToPositionOne.CustomData.Split("|")(2)                             '* This is the valve position *'
                        If valvePosApp IsNot Nothing Then
                            If valvePosApp.Contains("::") Then valvePosApp = RegularExpression.Parse(valvePosApp, Nothing)
                        End If
                        If valvePosApp IsNot Nothing Then
                            AllBeltadorLog.AddLogItem("Sending valve position '" & valvePosApp.ToString & "' to stepper.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                            ' Template 2 carries the position for this branch.
                            response = pktTrans.SendPacket(PacketTransport.ValidPackets(2).SetLastDataElement(StringToInt(valvePosApp)), retries)
                            stepperResponseTag = valveToPositionOne.CustomData.Split("|")(responseTagCustomDataIndex)

                            If response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, valvePosApp)
                            ElseIf Not response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, -1)
                            End If

                            Dim nAckTagValue As Integer = If(response?.IsAcknowledge, 1, 2)

                            Threading.Thread.Sleep(scanInterval)
                            WriteSpecificTag(stepperResponseTag, nAckTagValue)
                            AllBeltadorLog.AddLogItem("Wrote " & nAckTagValue & " to " & stepperResponseTag, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        End If
                    Catch ex As Exception
                        If stepperResponseTag IsNot Nothing Then WriteSpecificTag(stepperResponseTag, 2)
                        AllBeltadorLog.AddLogItem("Error in SZ PerformCustomAction: " & ex.Message, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End Try

                ' Same flow as ValveToOpenAll, but using customization "ValveToPositionTwo" and
                ' packet template 3.
                Case "ValveToPositionTwo"
                    Try
                        Dim valveToPositionTwo As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ValveToPositionTwo")
                        stepperResponseTag = valveToPositionTwo.CustomData.Split("|")(responseTagCustomDataIndex)
                        scanInterval = valveToPositionTwo.CustomData.Split("|")(4)
                        If valveToPositionTwo.CustomData.Split("|").Length >= 6 Then
                            retries = Integer.Parse(valveToPositionTwo.CustomData.Split("|")(5))
                            If valveToPositionTwo.CustomData.Split("|").Length >= 7 Then readIPTagAddress = valveToPositionTwo.CustomData.Split("|")(6)
                        End If
                        Dim valvePosApp As String = valveToPositionTwo.CustomData.Split("|")(2)                             '* This is the valve position *'
                        If valvePosApp IsNot Nothing Then
                            If valvePosApp.Contains("::") Then valvePosApp = RegularExpression.Parse(valvePosApp, Nothing)
                        End If
                        If valvePosApp IsNot Nothing Then
                            AllBeltadorLog.AddLogItem("Sending valve position '" & valvePosApp.ToString & "' to stepper.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                            response = pktTrans.SendPacket(PacketTransport.ValidPackets(3).SetLastDataElement(StringToInt(valvePosApp)), retries)
                            stepperResponseTag = valveToPositionTwo.CustomData.Split("|")(responseTagCustomDataIndex)

                            If response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, valvePosApp)
                            ElseIf Not response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, -1)
                            End If

                            Dim nAckTagValue As Integer = If(response?.IsAcknowledge, 1, 2)

                            Threading.Thread.Sleep(scanInterval)
                            WriteSpecificTag(stepperResponseTag, nAckTagValue)
                            AllBeltadorLog.AddLogItem("Wrote " & nAckTagValue & " to " & stepperResponseTag, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        End If
                    Catch ex As Exception
                        If stepperResponseTag IsNot Nothing Then WriteSpecificTag(stepperResponseTag, 2)
                        AllBeltadorLog.AddLogItem("Error in SZ PerformCustomAction: " & ex.Message, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End Try

                ' Same flow as ValveToOpenAll, but using customization "ValveToPositionThree" and
                ' packet template 4.
                Case "ValveToPositionThree"
                    Try
                        Dim valveToPositionThree As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ValveToPositionThree")
                        stepperResponseTag = valveToPositionThree.CustomData.Split("|")(responseTagCustomDataIndex)
                        scanInterval = valveToPositionThree.CustomData.Split("|")(4)
                        If valveToPositionThree.CustomData.Split("|").Length >= 6 Then
                            retries = Integer.Parse(valveToPositionThree.CustomData.Split("|")(5))
                            If valveToPositionThree.CustomData.Split("|").Length >= 7 Then readIPTagAddress = valveToPositionThree.CustomData.Split("|")(6)
                        End If
                        Dim valvePosApp As String = valveToPositionThree.CustomData.Split("|")(2)                             '* This is the valve position *'
                        If valvePosApp IsNot Nothing Then
                            If valvePosApp.Contains("::") Then valvePosApp = RegularExpression.Parse(valvePosApp, Nothing)
                        End If
                        If valvePosApp IsNot Nothing Then
                            AllBeltadorLog.AddLogItem("Sending valve position '" & valvePosApp.ToString & "' to stepper.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                            response = pktTrans.SendPacket(PacketTransport.ValidPackets(4).SetLastDataElement(StringToInt(valvePosApp)), retries)
                            stepperResponseTag = valveToPositionThree.CustomData.Split("|")(responseTagCustomDataIndex)

                            If response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, valvePosApp)
                            ElseIf Not response.IsAcknowledge AndAlso readIPTagAddress <> "" Then
                                WriteSpecificTag(readIPTagAddress, -1)
                            End If

                            Dim nAckTagValue As Integer = If(response?.IsAcknowledge, 1, 2)

                            Threading.Thread.Sleep(scanInterval)
                            WriteSpecificTag(stepperResponseTag, nAckTagValue)
                            AllBeltadorLog.AddLogItem("Wrote " & nAckTagValue & " to " & stepperResponseTag, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        End If
                    Catch ex As Exception
                        If stepperResponseTag IsNot Nothing Then WriteSpecificTag(stepperResponseTag, 2)
                        AllBeltadorLog.AddLogItem("Error in SZ PerformCustomAction: " & ex.Message, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End Try

                ' Compressor bumps send a fixed packet with no position and no readback tag. Only
                ' fields 3, 4 and the optional 5 are used.
                Case "BumpCompressor1"
                    Try
                        Dim bumpComp1 As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("BumpCompressor1")
                        stepperResponseTag = bumpComp1.CustomData.Split("|")(responseTagCustomDataIndex)
                        scanInterval = bumpComp1.CustomData.Split("|")(4)
                        If bumpComp1.CustomData.Split("|").Length >= 6 Then retries = Integer.Parse(bumpComp1.CustomData.Split("|")(5))
                        AllBeltadorLog.AddLogItem("Bumping compressor 1.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                        ' PacketTransport.Compressor1 is sent as is; retries comes from field 5 or
                        ' stays 2.
                        response = pktTrans.SendPacket(PacketTransport.Compressor1, retries)
                        stepperResponseTag = bumpComp1.CustomData.Split("|")(responseTagCustomDataIndex)
                        Dim nAckTagValue As Integer = If(response?.IsAcknowledge, 1, 2)
                        Threading.Thread.Sleep(scanInterval)
                        WriteSpecificTag(stepperResponseTag, nAckTagValue)
                        AllBeltadorLog.AddLogItem("Wrote " & nAckTagValue & " to " & stepperResponseTag, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Catch ex As Exception
                        ' A failure before field 3 is read leaves stepperResponseTag Nothing, so
                        ' only the log entry is made.
                        If stepperResponseTag IsNot Nothing Then WriteSpecificTag(stepperResponseTag, 2)
                        AllBeltadorLog.AddLogItem("Error in SZ PerformCustomAction: " & ex.Message, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End Try

                ' Mirrors BumpCompressor1 with customization "BumpCompressor2" and packet
                ' PacketTransport.Compressor2.
                Case "BumpCompressor2"
                    Try
                        Dim bumpComp2 As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("BumpCompressor2")
                        stepperResponseTag = bumpComp2.CustomData.Split("|")(responseTagCustomDataIndex)
                        scanInterval = bumpComp2.CustomData.Split("|")(4)
                        If bumpComp2.CustomData.Split("|").Length >= 6 Then retries = Integer.Parse(bumpComp2.CustomData.Split("|")(5))
                        AllBeltadorLog.AddLogItem("Bumping compressor 2.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                        response = pktTrans.SendPacket(PacketTransport.Compressor2, retries)
                        stepperResponseTag = bumpComp2.CustomData.Split("|")(responseTagCustomDataIndex)
                        Dim nAckTagValue As Integer = If(response?.IsAcknowledge, 1, 2)
                        Threading.Thread.Sleep(scanInterval)
                        WriteSpecificTag(stepperResponseTag, nAckTagValue)
                        AllBeltadorLog.AddLogItem("Wrote " & nAckTagValue & " to " & stepperResponseTag, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Catch ex As Exception
                        If stepperResponseTag IsNot Nothing Then WriteSpecificTag(stepperResponseTag, 2)
                        AllBeltadorLog.AddLogItem("Error in SZ PerformCustomAction: " & ex.Message, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End Try


                ' Builds and sends a four-byte speed frame only when the board type is none of 8,
                ' 1, 4 or 5. For those types the branch ends without writing the response tag.
                Case "SET IPC3 FAN SPEED 1"

                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 8 - BioFence
                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 1 - AFC-6
                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 4 - NNB

                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("SET IPC3 FAN SPEED 1")

                    'Get the unit type
                    Dim unitType As Object = RegularExpression.Parse("RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType", Nothing).Value
                    'Give it a start speed to go to?
                    If unitType <> "8" AndAlso unitType <> "1" AndAlso unitType <> "4" AndAlso unitType <> "5" Then

                        ' CustomData field 2 is the tag path holding the desired speed; field 3 is
                        ' the tag that receives 1 after sending.
                        Dim fanSpeedTag As String = op.CustomData.Split("|")(2)
                        Dim responseTag As String = op.CustomData.Split("|")(3)

                        ' The resolved tag value is parsed to Integer and split by BitConverter,
                        ' which gives little-endian bytes on the usual platforms. For example,
                        ' 1500 (0x05DC) gives DC 05 00 00. Only the low 16 bits are sent, so 70000
                        ' would go out as 4464.
                        Dim SpeedBytes() As Byte = BitConverter.GetBytes(Integer.Parse(CStr(RegularExpression.Parse(fanSpeedTag, Nothing))))
                        Dim lBytes As New List(Of Byte)
                        'Add the header
                        lBytes.Add(&HFC)
                        ' Two fixed header bytes lead every speed frame; the speed bytes follow.
                        lBytes.Add(&HE6)
                        'Then the byte array
                        lBytes.Add(SpeedBytes(1))
                        ' Index 1 then index 0 puts the high byte first, so 1500 becomes FC E6 05
                        ' DC.
                        lBytes.Add(SpeedBytes(0))
                        Dim iCount As Integer = 1

                        ' The speed tag is resolved a second time here for the log text; the value
                        ' sent is the one captured in SpeedBytes.
                        AllBeltadorLog.AddLogItem("Sending '" & TetraGlobals.BytesToSpaceDelimitedString(lBytes.ToArray) & "' to Tetra, Desired Speed = " & Integer.Parse(CStr(RegularExpression.Parse(fanSpeedTag, Nothing))).ToString, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                        ' The same frame is sent 50 times back to back with no delay between
                        ' sends.
                        Do While iCount <= 50
                            IPC3Messager.SendMessage(lBytes.ToArray, True)
                            iCount += 1
                        Loop

                        ' The response tag is set to 1 after the loop without checking any reply
                        ' from the device.
                        WriteSpecificTag(responseTag, 1)

                    End If

                ' Unlike speed 1, this branch has no board-type check, sends the frame 25 times,
                ' and writes no response tag. The existing comment lists the board types it is
                ' intended for.
                Case "SET IPC3 FAN SPEED 2"

                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 8 - BioFence
                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 2 - AFC-5
                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 3 - AFC-7
                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 6 - EM
                    'RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType = 7 - EM

                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("SET IPC3 FAN SPEED 2")
                    ' Only field 2, the speed tag path, is used here.
                    Dim fanSpeedTag As String = op.CustomData.Split("|")(2)

                    ' Same byte packing as speed 1: only the low 16 bits are used, high byte
                    ' first.
                    Dim SpeedBytes() As Byte = BitConverter.GetBytes(Integer.Parse(CStr(RegularExpression.Parse(fanSpeedTag, Nothing))))
                    Dim lBytes As New List(Of Byte)
                    'Add the header
                    lBytes.Add(&HFC)
                    lBytes.Add(&HE6)
                    'Then the byte array
                    lBytes.Add(SpeedBytes(1))
                    lBytes.Add(SpeedBytes(0))

                    Dim iCount As Integer = 1

                    ' The loop counter starts at 1, so the loop sends exactly 25 copies.
                    Do While iCount <= 25
                        IPC3Messager.SendMessage(lBytes.ToArray, True)
                        iCount += 1
                    Loop


                ' CustomData fields: 2 = file-name tag, 3 = folder tag, 4 = board-type tag, 5 =
                ' response tag.
                Case "DOWNLOAD PM FILE"
                    Dim downloadPM As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("DOWNLOAD PM FILE")

                    Dim pmFileTag As String = downloadPM.CustomData.Split("|")(2)
                    Dim pmFolderTag As String = downloadPM.CustomData.Split("|")(3)
                    Dim unitTypeTag As String = downloadPM.CustomData.Split("|")(4)
                    Dim responseTag As String = downloadPM.CustomData.Split("|")(5)

                    ' CType throws if Parse does not return a Tag. The outer Catch then logs it,
                    ' and no response tag is written.
                    Dim unitType As String = CType(RegularExpression.Parse(unitTypeTag, Nothing), Tag).Value.ToString

                    ' Only board types 6 and 7 download; for any other type the branch writes
                    ' nothing.
                    If unitType = "6" Or unitType = "7" Then

                        AllBeltadorLog.AddLogItem("Kicking off PM File Download via XMODEM", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                        Dim pmFile As String = CType(RegularExpression.Parse(pmFileTag, Nothing), Tag).Value
                        Dim pmFolder As String = CType(RegularExpression.Parse(pmFolderTag, Nothing), Tag).Value
                        Dim pmFileBytes As Byte() = GetPMFileBytes(pmFile, pmFolder, 0)
                        ' Awaiting here returns control to the caller; the rest of the branch runs
                        ' when the transfer finishes.
                        Dim xModemResult As XModemDownloadResult = Await PerformXMODEMDownload(pmFileBytes, 30, {"2", "4", "5", "1"}, "")
                        If xModemResult.Result Then
                            AllBeltadorLog.AddLogItem("AFC Personality Written", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            'write 1 to pmDownloadTags
                            WriteSpecificTag(responseTag, 1)
                        Else
                            ' On failure the XMODEM logger text goes into the log entry as detail.
                            AllBeltadorLog.AddLogItem("FAILED to download AFC Personality", LogItem.DataservEvents.ManualOperationFailed, xModemResult.Logger.ToString, "", LogLevel.Info)
                            ' 11000 marks a failed download, while 1 marks success.
                            WriteSpecificTag(responseTag, 11000)

                        End If
                    End If

                ' The 4-second wait runs before the settings are read and blocks the calling
                ' thread.
                Case "OPEN IPC3 COMMS"

                    'This is going to try and find out which file to read from to attempt comms.

                    'Example Looks like TA7 and EM and EMNOEVC have >5 seconds between Seconds Up messages?!?

                    Threading.Thread.Sleep(4000)

                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("OPEN IPC3 COMMS")

                    ' Field 2 is the board-type tag path and field 3 the response tag path.
                    Dim unitTypeTag As String = op.CustomData.Split("|")(2)
                    Dim responseTag As String = op.CustomData.Split("|")(3)

                    Dim unitType As String = CType(RegularExpression.Parse(unitTypeTag, Nothing), Tag).Value.ToString

                    ' Only board types 2, 3, 6 and 7 have a member file; other types start no
                    ' reader.
                    If unitType = "2" OrElse unitType = "3" OrElse unitType = "6" OrElse unitType = "7" Then

                        ' File names are appended directly, so ConfigurationDataPath must already
                        ' end with a path separator.
                        Dim file As String = [Global].Configuration.ConfigurationDataPath

                        Select Case unitType
                            Case "2"
                                file &= "IPC3_Members_TA7.xml"
                            Case "3"
                                file &= "IPC3_Members_TA8.xml"
                            Case "6"
                                file &= "IPC3_Members_TEM.xml"
                            Case "7"
                                file &= "IPC3_Members_TEM_NOEVC.xml"
                        End Select

                        ' Starts the IPC3 reader with the member file chosen for the board type.
                        StartReadingIPC3(file, "")

                    End If

                ' Fields are read the same way as in the open branch, but only the IPC3Messager
                ' check decides whether to shut down.
                Case "CLOSE IPC3 COMMS"
                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("CLOSE IPC3 COMMS")
                    Dim unitTypeTag As String = op.CustomData.Split("|")(2)
                    Dim responseTag As String = op.CustomData.Split("|")(3)
                    Dim unitType As String = CType(RegularExpression.Parse(unitTypeTag, Nothing), Tag).Value.ToString
                    ' The guard skips the shutdown call when no IPC3 messager exists.
                    If IPC3Messager IsNot Nothing Then ShutDownIPC3Comms()

                ' CustomData field 2 is resolved directly to the board type, and field 3 is the
                ' response tag.
                Case "EVALUATE IPC3 ITEMS"
                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("EVALUATE IPC3 ITEMS")
                    Dim unitType As String = CType(RegularExpression.Parse(op.CustomData.Split("|")(2), Nothing), Tag).Value.ToString
                    Dim responseTag As String = op.CustomData.Split("|")(3)
                    If unitType = "6" OrElse unitType = "7" OrElse unitType = "2" OrElse unitType = "3" Then
                        Dim cts As New CancellationTokenSource
                        ' Evaluation is given 40 seconds before the token is cancelled.
                        cts.CancelAfter(TimeSpan.FromSeconds(40))
                        ' The integer result is written to the response tag as text.
                        Dim result As Integer = Await EvaluateTetraItems(cts)
                        WriteSpecificTag(responseTag, result.ToString)
                        ' Logs the running count from the IPC3MessagesRead tag after the
                        ' evaluation completes.
                        AllBeltadorLog.AddLogItem("IPC3 Messages Read = " & CType(RegularExpression.Parse("TAGGROUP::IPC3Tags::TAG::IPC3MessagesRead", Nothing), Tag).Value, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    End If

                ' The Liteport reader is started only for board type 1, using G5_Members.xml from
                ' the configuration folder.
                Case "OPEN LITEPORT COMMS"
                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("OPEN LITEPORT COMMS")
                    Dim unitType As String = CType(RegularExpression.Parse(op.CustomData.Split("|")(2), Nothing), Tag).Value.ToString

                    'Switching to 1 for AFC
                    If unitType = "1" Then
                        'G5 has been upgraded to include the 0x93 and 0x94
                        Dim file As String = [Global].Configuration.ConfigurationDataPath & "G5_Members.xml"
                        AllBeltadorLog.AddLogItem("Opening Liteport Comms.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        StartReadingLiteport(file, "")
                    End If

                ' Field 2 is the board-type tag and field 3 the response tag; other board types do
                ' nothing.
                Case "EVALUATE LITEPORT ITEMS"
                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("EVALUATE LITEPORT ITEMS")
                    Dim unitType As String = CType(RegularExpression.Parse(op.CustomData.Split("|")(2), Nothing), Tag).Value.ToString
                    Dim responseTag As String = op.CustomData.Split("|")(3)

                    'go to 1 for AFC
                    If unitType = "1" Then
                        ' The start time is captured so the evaluation duration can be logged.
                        Dim startTime As Long = Now.Ticks
                        AllBeltadorLog.AddLogItem("Evaluating Liteport", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        Dim cts As New CancellationTokenSource
                        ' Liteport evaluation gets 30 seconds, against 40 for IPC3.
                        cts.CancelAfter(TimeSpan.FromSeconds(30))
                        Dim result As Integer = Await EvaluateLiteportItems(cts)
                        ' Ticks are 100 ns, so dividing by 10000 gives milliseconds. For example,
                        ' 25,000,000 elapsed ticks log as 2500.
                        Dim interval As Integer = CInt((Now.Ticks - startTime) / 10000.0R)

                        AllBeltadorLog.AddLogItem("Liteport response = " & result.ToString & ", " & interval.ToString & " milliseconds.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        WriteSpecificTag(responseTag, result.ToString)
                    End If

                ' Both names share one branch; the customization is looked up by the operation's
                ' own name. Fields: 2 = board type, 3 = response tag, 4 = presence tag.
                Case "READ O", "READ Y"

                    Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization(operation.Name)
                    Dim unitType As String = CType(RegularExpression.Parse(op.CustomData.Split("|")(2), Nothing), Tag).Value.ToString
                    ' The presence tag value is converted with CBool, so a value that cannot be
                    ' read as Boolean throws into the outer Catch.
                    Dim ysPresent As Boolean = CBool(CType(RegularExpression.Parse(op.CustomData.Split("|")(4), Nothing), Tag).Value)
                    Dim responseTag As String = op.CustomData.Split("|")(3)

                    If unitType = "1" Then
                        ' Writes 1 when present and 2 when absent, and only for board type 1.
                        WriteSpecificTag(responseTag, If(ysPresent, 1, 2))
                    End If

                ' Copies the current fan speed into a response tag several times so the reader has
                ' time to pick it up.
                Case "READ IPC3 FAN SPEED"

                    ' The board type comes from a fixed recipe path, not from CustomData.
                    Dim unitType As String = RegularExpression.Parse("RUNNINGCIRCUIT::Circuit1::ACTIVERECIPE::PresetControlBoardType", Nothing).Value.ToString

                    AllBeltadorLog.AddLogItem($"Unit Type {unitType}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                    ' Board type 8 leaves the branch without writing anything.
                    If unitType = "8" Then
                        'Exit function if BioFence
                    Else

                        ' One-second delay before the first copy; it blocks the calling thread.
                        Threading.Thread.Sleep(1000)

                        Dim op As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization(operation.Name)
                        ' Field order is reversed from the other branches: field 3 is the source
                        ' speed tag and field 2 the response tag.
                        Dim fanSpeedTag As String = op.CustomData.Split("|")(3)
                        Dim responseTag As String = op.CustomData.Split("|")(2)

                        ' Five writes 500 ms apart, so the branch takes about 3.5 seconds
                        ' including the initial wait.
                        For i As Integer = 1 To 5

                            ' The tag is resolved again on each pass, so every write carries the
                            ' latest value.
                            Dim fanSpeed = RegularExpression.Parse(fanSpeedTag, Nothing)
                            ' When the speed tag cannot be resolved, 0 is written instead.
                            If fanSpeed Is Nothing Then
                                AllBeltadorLog.AddLogItem("Sending '0' to PLC for fan speed, '" & fanSpeedTag & "' not found", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                WriteSpecificTag(responseTag, 0)
                            Else
                                AllBeltadorLog.AddLogItem("Sending '" & CType(fanSpeed, Tag).Value.ToString & "' to PLC for fan speed, '", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                WriteSpecificTag(responseTag, CType(fanSpeed, Tag).Value)
                            End If

                            Threading.Thread.Sleep(500)

                        Next

                    End If

            End Select

        Catch ex As Exception
            ' Errors here go to Log.GetInstance with message and stack trace. No response tag is
            ' written, so branches without their own Catch leave the tag unchanged.
            Log.GetInstance.AddLogItem("Error processing custom manual operation!", LogItem.DataservEvents.ResponseFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Sub

End Module
