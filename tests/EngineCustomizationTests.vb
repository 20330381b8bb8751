Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports AlveZa
Imports AlveZa.Components.Tags
Imports DataservCustomizations
Imports DataservCustomizations.RP1210_DPA_5
Imports DataservTetraCOMM

''' <summary>
''' The engine customizations: ELM over UDP, the MISATIX FIFO line file, J1939 over a PCAN gateway,
''' option codes and the cycle-reached lookups for real; the device jobs through their "no device"
''' paths. Customizations.xml and the customization files are written into the engine's
''' configuration folder and removed after each test.
''' </summary>
<Collection("Engine")>
Public Class EngineCustomizationTests
    Implements IDisposable

    Private ReadOnly _engine As EngineFixture
    ''' <summary>
    ''' Holds every file or folder made by WriteFile. Dispose deletes them all.
    ''' </summary>
    Private ReadOnly _files As New List(Of String)

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    ''' <summary>Enables exactly these customizations (name, CustomData pairs) and has the handler read them.</summary>
    Private Sub Customize(ParamArray nameAndData As String())
        ' With no arguments the root stays empty, which Dispose uses to turn every customization
        ' off. Arguments are read in pairs, so an odd count throws IndexOutOfRangeException at
        ' nameAndData(i + 1).
        Dim root As New XElement("CUSTOMIZATIONS")
        For i = 0 To nameAndData.Length - 1 Step 2
            root.Add(New XElement("CUSTOMIZATION", New XElement("Name", nameAndData(i)), New XElement("Enabled", "true"), New XElement("CustomData", nameAndData(i + 1))))
        Next
        Dim file = Path.Combine(_engine.DataPath, "Customizations.xml")
        root.Save(file)
        ' Setting FilePath is what makes the handler read the file just saved.
        CustomizationHandler.GetInstance.FilePath = file
    End Sub

    ''' <summary>Writes the file (or, for Nothing, creates the folder) in the configuration folder, removed after the test.</summary>
    Private Function WriteFile(name As String, content As String) As String
        Dim file = Path.Combine(_engine.DataPath, name)
        ' Nothing as content makes a folder instead of a file. Dispose tells the two apart with
        ' Directory.Exists.
        If content Is Nothing Then Directory.CreateDirectory(file) Else IO.File.WriteAllText(file, content)
        _files.Add(file)
        Return file
    End Function

    Private Shared Function TestTag(name As String, Optional value As Object = 0) As Tag
        ' AddOrUpdateIfNew leaves an existing T10 tag in place. The tag is then fetched by group
        ' and name, so the value is set on the instance the taglist actually holds, even if an
        ' earlier test created it.
        modMainProgram.AllDataservTaglist.AddOrUpdateIfNew(New Tag(name, "T10", "", Tag.Tag_Type.Real, 0, "N/A", Nothing))
        Dim t = modMainProgram.AllDataservTaglist.Tag("T10", name)
        t.Value = value
        Return t
    End Function

    Private Shared Function TagValue(fullName As String) As Object
        ' An unknown tag gives Nothing, which string interpolation renders as empty text. This is
        ' how the MISATIX slots show an empty chassis, as in "=-1".
        Return modMainProgram.AllDataservTaglist.Tag(fullName)?.Value
    End Function

    Private Shared Function Logged(text As String) As Boolean
        Return modMainProgram.AllDataservLog.Items.Any(Function(i) i.Message.Contains(text))
    End Function

    Private Shared Function FreePort(udp As Boolean) As Integer
        Using s As New Socket(AddressFamily.InterNetwork, If(udp, SocketType.Dgram, SocketType.Stream), If(udp, ProtocolType.Udp, ProtocolType.Tcp))
            ' Binding to port 0 lets the system choose a free port. The socket is closed when the
            ' Using ends, so the engine can then bind that port.
            s.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(s.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Shared Function GatewayFrame(canId As UInteger, ParamArray data As Byte()) As Byte()
        ' Every frame is sent on channel 1 with 8 data bytes and an extended (29-bit) CAN ID.
        Return New PCAN_GATEWAY_CAN_FD_FRAME With {.Channel = 1, .DLC = 8, .Flags = CAN_FD_Frame_Flags.Frame_Is_Extended_ID, .CANID = canId, .CANDATA = data}.GetBytes()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' All customizations are disabled first, then the files and folders they pointed at are
        ' removed.
        Customize()
        For Each file In _files
            If Directory.Exists(file) Then Directory.Delete(file, True) Else IO.File.Delete(file)
        Next
    End Sub

    <Fact>
    Public Sub ElmAnswersAServiceRequestOverUdpWithItsConfiguredFrame()
        Dim listenPort = FreePort(True), replyPort = FreePort(True)
        Customize("ELM - DAS IDT", $"false|{listenPort}|127.0.0.1|{replyPort}|2|7")
        Dim ready = TestTag("ElmReady", 1)
        TestTag("ElmSpeed", 300)
        WriteFile("Customization-ELM.xml",
            <ELM>
                <ServiceRequest><Name>Identify</Name><ServiceNumber>1</ServiceNumber><Config>TAGGROUP::T10::TAG::ElmReady</Config></ServiceRequest>
                <DataResponse><Name>Generic</Name>
                    <Data><Name>Marker</Name><Desc/><StartBit>96</StartBit><Length>8</Length><Offset>0</Offset><Min>0</Min><Max>0</Max><Value>0x5A</Value></Data>
                    <Data><Name>Speed</Name><Desc/><StartBit>104</StartBit><Length>16</Length><Offset>0</Offset><Min>0</Min><Max>1000</Max><Value>TAGGROUP::T10::TAG::ElmSpeed</Value></Data>
                </DataResponse>
            </ELM>.ToString)
        ' The configuration is read only after the ELM XML has been written. CleanUp in the
        ' Finally stops it even if an assertion fails.
        modEngineCustomizations_ELM.ELM_DAS_IDT_CheckForConfig()
        Try
            Using stand As New UdpClient(New IPEndPoint(IPAddress.Loopback, replyPort)), sender As New UdpClient
                ' The 5 s timeout turns a missing reply into a SocketException rather than a hang.
                stand.Client.ReceiveTimeout = 5000
                Dim exchange = Function(request As Byte()) As Byte()
                                   sender.Send(request, request.Length, New IPEndPoint(IPAddress.Loopback, listenPort))
                                   Return stand.Receive(Nothing)
                               End Function
                Dim frame(43) As Byte
                ' The toggle byte &H10 comes back as &H11. Bytes 41 and 43 come back unchanged.
                frame(0) = 2 : frame(1) = 1 : frame(3) = &H10 : frame(41) = &H33 : frame(43) = &H44
                ' Byte 42 holds the XOR of bytes 0 to 41. Only 2, 1, &H10 and &H33 are nonzero, so
                ' the checksum is 2 Xor 1 Xor &H10 Xor &H33 = &H20.
                For i = 0 To 41 : frame(42) = frame(42) Xor frame(i) : Next

                Dim reply = exchange(frame)
                Assert.Equal(44, reply.Length)
                ' Stand ID, accepted, toggle + 1, the service data (0x5A, then 300 big-endian), the
                ' request's MFT number and diag byte mirrored.
                Assert.Equal({7, 1, &H11, &H5A, &H1, &H2C, &H33, &H44}, {0, 1, 11, 12, 13, 14, 41, 43}.Select(Function(i) CInt(reply(i))))
                ' The reply follows the same rule: its byte 42 is the XOR of its bytes 0 to 41.
                Dim check As Byte = 0
                For i = 0 To 41 : check = check Xor reply(i) : Next
                Assert.Equal(check, reply(42))

                ready.Value = 0                                         ' the condition fails: "data out of range"
                Assert.Equal(2, exchange(frame)(1))
                frame(42) = frame(42) Xor &HFF                          ' a bad checksum is not processed
                ' This step must come after the ready test because the same frame array is reused.
                ' Flipping all bits of byte 42 makes the checksum wrong, and the reply still
                ' arrives with status 0.
                Assert.Equal(0, exchange(frame)(1))
            End Using
        Finally
            modEngineCustomizations_ELM.ELM_DAS_IDT_CleanUp()
        End Try
    End Sub

    <Fact>
    Public Sub MisatixFifoPlacesTheLineFilesChassisAroundTheStation()
        ' The exemption check fills in each circuit's Serial and Model scan items.
        Dim scanners = Path.Combine(_engine.DataPath, "ScannerConfig.xml")
        ' The original scanner configuration text is kept and written back in the Finally.
        Dim original = IO.File.ReadAllText(scanners)
        Dim withSerial = XDocument.Parse(original)
        For Each name In {"Serial", "Model"}
            withSerial.Root.Add(New XElement("ScanItem", New XElement("Name", name), New XElement("Display", name), New XElement("Type", "Incoming"),
                                             New XElement("Source"), New XElement("Start", 0), New XElement("Stop"), New XElement("Length"), New XElement("ShowManual", False)))
        Next
        withSerial.Save(scanners)
        Try
            Dim lineFile = WriteFile("t10-line.csv", "LineNo,LocationNo,ChassisNo" & vbLf & "1,3,CH-A" & vbLf & "1,4,CH-B" & vbLf & "1,5,CH-C" & vbLf & "1,7,CH-D" & vbLf & "2,5,CH-X" & vbLf)
            Customize("MISATIX - FIFO", $"{lineFile}|false|false|1|5|NoHistoryTable|1|NoHistoryTable|T10")
            modEngineCustomizations_MISATIX.MISATIX_FIFO_CheckForConfig()
            ' Renders each slot as Chassis=State in a fixed order: Before 0 to 2, At 0 to 1, then
            ' Past 0 to 2.
            Dim slots = Function() String.Join(" ", {"BeforeLocation_0", "BeforeLocation_1", "BeforeLocation_2", "AtLocation_0", "AtLocation_1", "PastLocation_0", "PastLocation_1", "PastLocation_2"}.
                                                   Select(Function(n) $"{TagValue($"TAGGROUP::MISATIX_FIFO_INFO::TAG::{n}_Chassis")}={TagValue($"TAGGROUP::MISATIX_FIFO_INFO::TAG::{n}_State")}"))
            ' Line 1 only; nearest the station first; Before 1, AtTool 2, and Failed 4 for a chassis past
            ' the station with no history record; empty slots -1.
            Assert.True(EngineFixture.WaitFor(Function() slots() = "CH-B=1 CH-A=1 =-1 CH-C=2 =-1 CH-D=4 =-1 =-1"), slots())

            ' A change to the line file (more than 5 s after the last read) moves the chassis on.
            Assert.True(EngineFixture.WaitFor(Function() CDbl(TagValue("TAGGROUP::MISATIX_FIFO_INFO::TAG::TimeSinceLastFileProcess")) > 5.5))
            ' In the new file CH-A at 4 is before the station, CH-B at 5 is at it, and CH-C at 6
            ' is past it. CH-C shows state 4, since it has no history record.
            IO.File.WriteAllText(lineFile, "LineNo,LocationNo,ChassisNo" & vbLf & "1,4,CH-A" & vbLf & "1,5,CH-B" & vbLf & "1,6,CH-C" & vbLf)
            Assert.True(EngineFixture.WaitFor(Function() slots() = "CH-A=1 =-1 =-1 CH-B=2 =-1 CH-C=4 =-1 =-1", 20), slots())
        Finally
            IO.File.WriteAllText(scanners, original)
        End Try
    End Sub

    <Fact>
    Public Sub Rp1210ReportsNoAdapterAndDecodesJ1939FramesFromAPcanGateway()
        Dim comError = TestTag("CanComError")
        WriteFile("Customization-RP1210Messages.xml",
            <RP1210Messages>
                <RP1210Message><RP1210Message_Id>1</RP1210Message_Id><Name>EEC1</Name><PGN>61444</PGN><Source>0x00</Source></RP1210Message>
                <RP1210Message><RP1210Message_Id>2</RP1210Message_Id><Name>VI</Name><PGN>65260</PGN><Source>0x00</Source><Multibyte>true</Multibyte></RP1210Message>
                <RP1210_Data><RP1210Message_Id>1</RP1210Message_Id><Level>1</Level><Name>Torque</Name><StartBit>16</StartBit><Length>8</Length><Offset>-125</Offset></RP1210_Data>
                <RP1210_Data><RP1210Message_Id>1</RP1210Message_Id><Level>1</Level><Name>Speed</Name><StartBit>24</StartBit><Length>16</Length><Factor>0.125</Factor></RP1210_Data>
                <RP1210_Data><RP1210Message_Id>2</RP1210Message_Id><Level>1</Level><Name>Word</Name><StartBit>64</StartBit><Length>16</Length></RP1210_Data>
                <RP1210Message><RP1210Message_Id>3</RP1210Message_Id><Name>Request</Name><PGN>59904</PGN><Priority>0x03</Priority><Source>0x21</Source><Destination>0x98</Destination><Channel>1</Channel><OneShot>1</OneShot></RP1210Message>
                <RP1210_Data><RP1210Message_Id>3</RP1210Message_Id><Level>1</Level><Name>Low</Name><StartBit>0</StartBit><Length>8</Length><Value>0xAB</Value></RP1210_Data>
                <RP1210_Data><RP1210Message_Id>3</RP1210Message_Id><Level>1</Level><Name>High</Name><StartBit>8</StartBit><Length>8</Length><Value>LITERAL::1</Value></RP1210_Data>
                <RP1210Message><RP1210Message_Id>4</RP1210Message_Id><Name>Pair</Name><PGN>65262</PGN><Source>0x00,0x01</Source></RP1210Message>
                <RP1210_Data><RP1210Message_Id>4</RP1210Message_Id><Level>1</Level><Name>Temp</Name><StartBit>0</StartBit><Length>8</Length></RP1210_Data>
            </RP1210Messages>.ToString)

        ' Through an adapter library: no adapter answers, so the connect fails into the com error.
        Customize("RP1210_DPA_5", "DGDPA5MA.dll|F9|TAGGROUP::T10::TAG::CanComError|RP1210|NoWipe|NoWipe|false")
        ' The adapter library finds no adapter. The test waits for the com error tag to reach 2
        ' and checks that error code 142 was logged.
        modEngineCustomizations_RP1210.BeginRP1210Monitoring()
        Try
            Assert.True(EngineFixture.WaitFor(Function() CInt(comError.Value) = 2))
            Assert.True(Logged("Error Code: 142"))
            ' A message of several senders has a tag for each.
            Assert.Equal(-999, CInt(TagValue("TAGGROUP::RP1210::TAG::0x01.Pair.Temp")))
        Finally
            ' Monitoring is closed in the Finally, so the gateway part below starts from a closed
            ' state.
            modEngineCustomizations_RP1210.CloseRequested()
        End Try

        ' Through a PCAN gateway: its CAN frames are decoded as J1939 into the result group.
        Dim gateway As New TcpListener(IPAddress.Loopback, 0)
        gateway.Start()
        Try
            Dim port = CType(gateway.LocalEndpoint, IPEndPoint).Port
            Customize("RP1210_DPA_5", $"PCAN-GATEWAY-SOCKET(127.0.0.1:{port})|F9|TAGGROUP::T10::TAG::CanComError|RP1210|NoWipe|NoWipe|false")
            ' The hardware loop runs on a background thread, so it cannot keep the test process
            ' alive.
            Dim hardware As New Thread(AddressOf modEngineCustomizations_RP1210.HardwareMain_RP1210) With {.IsBackground = True}
            hardware.Start()
            modEngineCustomizations_RP1210.BeginRP1210Monitoring()
            Assert.True(EngineFixture.WaitFor(Function() modEngineCustomizations_RP1210.IsRP1210Alive))
            ' The test expects the engine to open the receive link before the sender's link. The
            ' two accepted connections are taken in that order.
            Dim accepted = gateway.AcceptTcpClientAsync()
            Assert.True(accepted.Wait(15000), "The gateway link was not opened.")
            Using link = accepted.Result
                ' The sender's own link gets the transmit message once, with its own priority and
                ' addresses; a field whose value is neither a tag nor bytes is left empty.
                Dim senderLink = gateway.AcceptTcpClientAsync()
                Assert.True(senderLink.Wait(15000), "The sender's link was not opened.")
                Using sent = senderLink.Result
                    ' Waiting until 36 bytes are buffered lets the single Read below take the
                    ' whole frame held in the 36-byte array.
                    Assert.True(EngineFixture.WaitFor(Function() sent.Available >= 36))
                    Dim frame(35) As Byte
                    sent.GetStream().Read(frame, 0, frame.Length)
                    Dim request As New PCAN_GATEWAY_CAN_FD_FRAME(frame)
                    ' The ID is built the J1939 way. Priority 3 at bit 26 gives &HC000000. PGN
                    ' 59904 (&HEA00) with destination &H98 gives &HEA98, shifted left by 8 to
                    ' &HEA9800. Adding source &H21 gives &HCEA9821.
                    Assert.Equal(&HCEA9821UI, request.CANID)
                    Assert.Equal(New Byte() {&HAB, 0}, request.CANDATA.Take(2).ToArray)
                End Using
                For Each frame In {GatewayFrame(&HCF00400UI, &HFF, &HFF, 175, &H20, &H1C, &HFF, &HFF, &HFF),   ' EEC1 from 0x00
                                   GatewayFrame(&H18FEEC00UI, &H20, 10, 1, 2, 3, 4, 5, 6),                     ' 10 bytes in two packets
                                   GatewayFrame(&H18FEEC00UI, &H21, 7, 8, &H34, &H12, 11, 12, 13)}
                    link.GetStream().Write(frame, 0, frame.Length)
                Next
                ' raw × Factor + Offset; the multi-packet field lies in the second packet.
                Dim values = Function() String.Join(" ", {"EEC1.Torque", "EEC1.Speed", "VI.Word"}.Select(Function(n) TagValue("TAGGROUP::RP1210::TAG::" & n)))
                ' Torque is 175 − 125 = 50. Speed bytes &H20, &H1C read low byte first give &H1C20
                ' = 7200, and 7200 × 0.125 = 900. Word bytes &H34, &H12 give &H1234 = 4660.
                Assert.True(EngineFixture.WaitFor(Function() values() = "50 900 4660"), values())

                ' Once closed, the link's frames are no longer decoded.
                modEngineCustomizations_RP1210.CloseRequested()
                Thread.Sleep(300)
                ' A torque byte of 200 would decode to 75 if the link were still read. The
                ' unchanged "50 900 4660" shows it is not.
                Dim later = GatewayFrame(&HCF00400UI, &HFF, &HFF, 200, &H20, &H1C, &HFF, &HFF, &HFF)
                link.GetStream().Write(later, 0, later.Length)
                Thread.Sleep(300)
                Assert.Equal("50 900 4660", values())
            End Using
        Finally
            ' CloseRequested is called again here in case an assertion failed before the close
            ' above.
            modEngineCustomizations_RP1210.CloseRequested()
            gateway.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DeviceJobsTakeTheirNoDevicePaths()
        ' ISO 15765: the pass-thru session does not open, which the com error tag reports.
        Dim isoComError = TestTag("IsoComError")
        ' The fifth field names DPA5.dll. Opening finds no pass-thru device, so the com error tag
        ' goes to 1 and the reason is logged.
        Customize("ISO_15765_DPA_5", "TAGGROUP::T10::TAG::IsoMessage|TAGGROUP::T10::TAG::IsoCommand[x]|TAGGROUP::T10::TAG::IsoAck|TAGGROUP::T10::TAG::IsoComError|" &
                                     "DPA5.dll|0|LITERAL::True|LITERAL::True")
        Try
            modEngineCustomizations.BeginISO15765Monitoring()
            Assert.True(EngineFixture.WaitFor(Function() CInt(isoComError.Value) = 1))
            Assert.True(Logged("ISO 15765 - Com Error : No DPA-5 pass-thru device found"))

            ' Its test form shows the same when asked to open, and offers no login.
            Dim status As String = "", canLogin As Boolean = True
            ' The form is driven on the UI thread. Its status text and login state are copied into
            ' locals, which the test reads after OnUi returns.
            _engine.OnUi(Sub()
                             modEngineCustomizations.OpenISO15765TestForm()
                             Dim form = Application.OpenForms.OfType(Of ISO_15765_TestForm).Single
                             form.OpenBtn.PerformClick()
                             status = form.Controls.Find("DPAStatusLabel", True).Single.Text
                             canLogin = form.LoginBtn.Enabled
                             form.Close()
                         End Sub)
            Assert.StartsWith("No DPA-5 pass-thru device found", status)
            Assert.False(canLogin)
        Finally
            ' The monitor has no stop of its own; its timer is stopped so the engine is left as found.
            Dim timerField = GetType(modEngineCustomizations).GetField("CANABS_Timer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            ' The null-conditional covers a timer that was never created. Setting the field to
            ' Nothing afterwards keeps a disposed timer from being reused.
            CType(timerField.GetValue(Nothing), Timers.Timer)?.Dispose()
            timerField.SetValue(Nothing, Nothing)
        End Try

        ' Tetra IPC3 through the custom Tetra event: the port does not open, the clients are told.
        Dim added As New List(Of DataservEnvironment.DataservEnvironmentItem)
        For Each name In {"IPC3SendsBeforePause", "IPC3ReadPauseInMs"}
            ' Only missing environment items are added, and the Finally removes just those, so
            ' existing settings are left untouched.
            If modMainProgram.AllDataservEnvironmentItems(name) Is Nothing Then added.Add(New DataservEnvironment.DataservEnvironmentItem With {.Name = name, .Value = 1})
        Next
        added.ForEach(Sub(i) modMainProgram.AllDataservEnvironmentItems.Add(i))
        Try
            ' A port name that does not exist, so both the Tetra event and the XMODEM download
            ' fail to open it.
            Dim port = "/dev/ttyT10-none"
            modEngineCustomizations.DoCustomTetraCommEvent(Nothing, New CommEventRequestedEventArgs(CommEventRequestedEventArgs.TetraMode.IPC3) With {.PortName = port, .IPC3File = "IPC3_Members.xml"})
            Assert.True(Logged($"The port {port} failed to open, this cycle may fail."))

            ' XMODEM: the download ends unsent, with the reason.
            Dim download = modEngineCustomizations.PerformXMODEMDownload({1, 2, 3}, 5, {}, port).Result
            Assert.False(download.Result)
            Assert.Contains("Download failed", download.Logger.ToString)
        Finally
            added.ForEach(Sub(i) modMainProgram.AllDataservEnvironmentItems.Remove(i))
        End Try
    End Sub

    <Fact>
    Public Sub OptionCodesAndTheJdaatModelLookupRefuseWithoutTheirData()
        Dim response As String = ""
        ' Before OptionCodes is enabled the check returns 1. Once it is enabled, a model with no
        ' option data returns 0 with a message.
        Assert.Equal(1, modEngineCustomizations.CheckOptionCodes("VIN-1", "M1", Nothing, Nothing, response, Nothing))      ' not enabled
        ' The JDAAT connection string points at port 1 with a 2 s connect timeout, so the lookup
        ' fails within seconds.
        Customize("OptionCodes", "", "RallaRia - JDAAT - Model From VIN in Temp DB", "x|Server=127.0.0.1,1;Database=Fill;User Id=u;Password=p;Connect Timeout=2|x|FillTemp")
        Assert.Equal(0, modEngineCustomizations.CheckOptionCodes("VIN-1", "M1", Nothing, Nothing, response, Nothing))
        Assert.Equal("There is no Model for 'M1'.", response)
        ' The model is held in a variable so the call can change it. The failed lookup must leave
        ' it as "M1".
        Dim model = "M1"
        Assert.Equal(0, modEngineCustomizations.CheckJDAATModelFromVINCustomization("VIN-1", model, response))
        Assert.Contains("could not establish connection to the database", response)
        Assert.Equal("M1", model)
    End Sub

    <Fact>
    Public Sub MelremexBuildsTheModelFromTheLocalFcatFile()
        Dim folder = WriteFile("t10-fcat", Nothing)
        IO.File.WriteAllText(Path.Combine(folder, "M100.xml"), "<rows><row><FCAT>A1</FCAT><FCODE>XY </FCODE></row><row><FCAT>B2</FCAT><FCODE>07</FCODE></row></rows>")
        Dim model = "M100", response = ""
        ' The last field lists the FCAT keys in order. A1 maps to "XY " trimmed to XY, and B2 maps
        ' to 07, joined as XY07. The call returns 1.
        Customize("Melremex - FTP FCAT File for Model", $"NONE|0|ftp://127.0.0.1/|-|user|pass|{folder}|A1,B2")
        Assert.Equal(1, modEngineCustomizations.CheckMelremexFTPModelFromScannedModel("S-1", model, response))
        Assert.Equal("XY07", model)
        ' C3 is not in the file, so the call returns 104 and leaves the model as scanned.
        Customize("Melremex - FTP FCAT File for Model", $"NONE|0|ftp://127.0.0.1/|-|user|pass|{folder}|A1,C3")
        model = "M100"
        Assert.Equal(104, modEngineCustomizations.CheckMelremexFTPModelFromScannedModel("S-1", model, response))
        Assert.Equal("M100", model)
    End Sub

    <Fact>
    Public Sub OpenIpc3CommsWatchesTheInternalCommOpenFailTag()
        ' Every tag in the configuration points at Station's Step tag, so the check below depends
        ' only on the internal CommOpenFail tag.
        Customize("OPEN IPC3 COMMS", "TAGGROUP::Station::TAG::Step|99|TAGGROUP::Station::TAG::Step|TAGGROUP::Station::TAG::Step")
        ' The count is recorded so the Finally removes only the operations this call adds.
        Dim added = modMainProgram.AllDataservManualOperations.Count
        modEngineCustomizations.AddManualOperations_MelremexFendenoTetraCOMMS()
        Try
            ' The failure prompt's trigger is the configuration's internal tag; the operations are checked every 300 ms.
            Thread.Sleep(2000)
            ' The two-second wait spans several 300 ms checks. No complaint about a missing
            ' CommOpenFail tag may be logged in that time.
            Assert.False(Logged("CommOpenFail' in manual operation"))
        Finally
            Do While modMainProgram.AllDataservManualOperations.Count > added
                ' The added operations sit after the recorded index, so removing at that index
                ' repeatedly drops exactly them.
                modMainProgram.AllDataservManualOperations.RemoveAt(added)
            Loop
        End Try
    End Sub

    <Fact>
    Public Sub TheStepperValveItemFollowsTheBrinenexRecipeTest()
        ' Reads the menu item's Available on the UI thread, with the Admin drop-down opened before
        ' the read and closed after it.
        Dim shown = Function()
                        Dim visible As Boolean
                        _engine.OnUi(Sub()
                                         modMainProgram.DataservForm.mnuAdmin.ShowDropDown()
                                         visible = modMainProgram.DataservForm.mnuStepperValve.Available
                                         modMainProgram.DataservForm.mnuAdmin.HideDropDown()
                                     End Sub)
                        Return visible
                    End Function
        Using console As New ShownConsole(_engine)
            Assert.False(shown())
            ' Enabling BrinenexRecipeTest, even with empty data, is enough to make the item
            ' available.
            Customize("BrinenexRecipeTest", "")
            Assert.True(shown())
        End Using
    End Sub

    <Fact>
    Public Sub NoBuiltInEmployeeCodePassesTheRunTestCertification()
        ' The certification is looked up in the operator security database, which is not configured here.
        Customize("TETRA WINDOW ENABLE", "")
        ' The OPID goes to the start with TETRA WINDOW ENABLE on. The certification lookup fails,
        ' so the start is refused and no cycle runs.
        Dim answer = XDocument.Parse(_engine.Send("StartCycle?SerialNumber=SN-OPID&ModelNumber=SAMPLE-MODEL&OPID=cyretor"))
        Assert.Equal("User does not have operator permissions", answer...<ObjectData>.Value.Trim)
        Assert.Equal(0, modMainProgram.AllRunningCycles.Count)
    End Sub

    <Fact>
    Public Sub AnEnabledCustomizationAnswersACommandItDoesNotHave()
        Customize("OptionCodes", "")
        ' OptionCodes is enabled but has no such command, so the answer carries status "0" and
        ' names the command.
        Dim answer = XDocument.Parse(_engine.Send("PerformCustomization?CUSTOMIZATION=OptionCodes&COMMAND=NoSuchCommand"))
        Assert.Equal("0", answer...<ResponseStatus>.Value)
        Assert.Equal("Customization command 'NoSuchCommand' does not exist.", answer...<ObjectData>.Value)
    End Sub

End Class
