Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports AlveZa
Imports AlveZa.Components.Tags
Imports AlveZa.Global
Imports AlveZa.Global.Models
Imports DataservPLC.Device.GenericSerial

''' <summary>
''' The modules Main starts after the configuration: periodic backups, file upload monitors,
''' generic serial devices and the software update check.
''' </summary>
<Collection("Engine")>
Public Class BackgroundModuleTests

    ''' <summary>
    ''' This is the engine shared by the Engine collection. Its DataPath is the configuration folder
    ''' the running modules read, so the XML files these tests write there reach the live engine.
    ''' </summary>
    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    <Fact>
    Public Sub APeriodicBackupKeepsItsNumberOfZipsRunsOncePerPeriodAndExtractsBack()
        ' A fresh folder for each run, so zips left by an earlier run cannot satisfy the count
        ' checks below.
        Dim storage = Path.Combine(Path.GetTempPath(), "alveza-backups-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(storage)
        Dim older = Path.Combine(storage, "Nightly_old.zip")
        File.WriteAllText(older, "")
        ' The older zip is dated 30 days back, well past the 7-day period. With NUMBER_TO_KEEP 1,
        ' one new zip plus this one makes 2, so the older one must be removed to bring the count
        ' back to 1.
        File.SetLastWriteTime(older, Now.AddDays(-30))
        File.WriteAllText(Path.Combine(_engine.DataPath, "PeriodicSystemBackups.xml"),
            $"<PERIODICSYSTEMBACKUPS><Backup><BACKUP_GUID>{Guid.NewGuid}</BACKUP_GUID><BACKUP_NAME>Nightly</BACKUP_NAME><BACKUP_STORAGE_PATH>{storage}</BACKUP_STORAGE_PATH><PERIOD_DAYS>7</PERIOD_DAYS><NUMBER_TO_KEEP>1</NUMBER_TO_KEEP></Backup></PERIODICSYSTEMBACKUPS>")
        ' Switching backups on (as Main does) runs the check of every configured backup.
        modPeriodicBackups.Enabled = False
        modPeriodicBackups.Enabled = True
        ' Both conditions must hold together: the new zip is made and the old one is pruned,
        ' leaving exactly one Nightly_ zip.
        Assert.True(EngineFixture.WaitFor(Function() Not File.Exists(older) AndAlso Directory.GetFiles(storage, "Nightly_*.zip").Length = 1))
        Dim zip = Directory.GetFiles(storage, "Nightly_*.zip").Single

        ' Within its period the backup is not made again.
        File.Delete(zip)
        ' The toggle runs the check again, but the last run is still inside its 7 days. The
        ' two-second sleep gives any wrongly started backup time to write, so the empty folder
        ' proves none was made.
        modPeriodicBackups.Enabled = False
        modPeriodicBackups.Enabled = True
        Threading.Thread.Sleep(2000)
        Assert.Empty(Directory.GetFiles(storage))
        ' The single file in BackupExecutions is the record of the last run, and Single fails if
        ' there is more than one. Deleting it makes the backup look as if it never ran, so the
        ' next toggle must make a zip and write a new record under the same name.
        Dim log = Directory.GetFiles(Path.Combine(_engine.DataPath, "BackupExecutions")).Single
        File.Delete(log)
        modPeriodicBackups.Enabled = False
        modPeriodicBackups.Enabled = True
        Assert.True(EngineFixture.WaitFor(Function() Directory.GetFiles(storage, "Nightly_*.zip").Length = 1 AndAlso File.Exists(log)))
        zip = Directory.GetFiles(storage, "Nightly_*.zip").Single

        ' Utilities > Extract Backup brings the configuration files back.
        Dim target = Path.Combine(storage, "restored")
        ' The status is filled inside the UI action and read only after OnUi has returned.
        Dim status As String = Nothing
        _engine.OnUi(Sub()
                         DataservForm.ExtractBackupToolStripMenuItem.PerformClick()
                         Dim handler = Application.OpenForms.OfType(Of BackupZipHandler).Single
                         ' The boxes are taken in control order: the first receives the zip to
                         ' read and the second the folder to extract into.
                         Dim boxes = handler.Controls.OfType(Of TextBox).ToArray
                         boxes(0).Text = zip
                         boxes(1).Text = target
                         handler.Controls.OfType(Of Button).Single(Function(b) b.Text = "Extract").PerformClick()
                         ' The last label on the handler holds the result message that Extract
                         ' writes.
                         status = handler.Controls.OfType(Of Label).Last.Text
                         handler.Close()
                     End Sub)
        Assert.EndsWith(" file(s) extracted to " & target & ".", status)
        ' The extracted copy sits under a Config subfolder, and it must match the live
        ' Environment.xml byte for byte as text.
        Assert.Equal(File.ReadAllText(Path.Combine(_engine.DataPath, "Environment.xml")), File.ReadAllText(Path.Combine(target, "Config", "Environment.xml")))
    End Sub

    <Fact>
    Public Sub AFileUploadTriggerAsksTheHMIForItsFiles()
        ' The trigger tag starts at "0", so it is set to "1" only later, once an HMI is connected.
        AllDataservTaglist.AddOrUpdateIfNew(New Tag("Trigger", "Uploads", "", Tag.Tag_Type.STR, 0, "", "0"))
        ' Uploads fire when Trigger equals the literal 1. The request's Key comes from Station's
        ' SerialNumber and its RootPath is "uploads".
        File.WriteAllText(Path.Combine(_engine.DataPath, "FileUploadConfig.xml"),
            "<FILEUPLOADCONFIGURATIONS><FileUploadConfig><Name>Charges</Name><TriggerTag>TAGGROUP::Uploads::TAG::Trigger</TriggerTag><TriggerValue>LITERAL::1</TriggerValue>" &
            "<TriggerKeyStatement>TAGGROUP::Station::TAG::SerialNumber</TriggerKeyStatement><RootPath>uploads</RootPath></FileUploadConfig></FILEUPLOADCONFIGURATIONS>")
        ' Load is called explicitly so the file just written is read now rather than at some later
        ' reload.
        modFileUpload.Load()
        Using hmi As New TcpClient("127.0.0.1", modMainProgram.iListenPort)
            ' A client that sends bare request lines is an HMI.
            Dim stream = hmi.GetStream
            ' Only a bare line ending in LF is sent, with no HTTP headers. This is what makes the
            ' engine class the connection as an HMI.
            Dim hello = Encoding.UTF8.GetBytes("GET /Hello" & vbLf)
            stream.Write(hello, 0, hello.Length)
            ' The trigger is set only after the engine lists an HMI client, so the upload request
            ' is not raised before this connection counts as one.
            Assert.True(EngineFixture.WaitFor(Function() AllDataservClients.Cast(Of Components.Communications.Client).Any(Function(c) c.Type = Components.Communications.Client.ClientType.HMI)))
            ' The serial number is read before triggering, because it is the key the request must
            ' carry.
            Dim serial = CStr(AllDataservTaglist.Tag("Station", "SerialNumber").Value)
            AllDataservTaglist.Tag("Uploads", "Trigger").Value = "1"

            Dim received As New StringBuilder
            ' An upper bound of 65535 gives a 65536-byte buffer for each read.
            Dim buffer(65535) As Byte
            ' If nothing arrives within 15 seconds, the read throws instead of blocking, so the
            ' test fails rather than hangs.
            stream.ReadTimeout = 15000
            ' Reads are appended until a FileUploadRequest followed by the closing response tag
            ' has arrived. Singleline lets the pattern span newlines, so a reply split across
            ' several reads is still matched once it is whole.
            Do Until Regex.IsMatch(received.ToString, "FileUploadRequest.*</DataServ_Response>", RegexOptions.Singleline)
                received.Append(Encoding.UTF8.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length)))
            Loop
            ' The lazy match takes the first ObjectData after the FileUploadRequest class tag,
            ' which is the Base64 payload of that request.
            Dim data = Regex.Match(received.ToString, "FileUploadRequest</ObjectClass>.*?<ObjectData>(.*?)</ObjectData>", RegexOptions.Singleline).Groups(1).Value
            Dim request = DirectCast(Functions.DeserializeFromBase64(data), FileUploadRequest)
            Assert.Equal(serial, request.Key)
            Assert.Equal("uploads", request.RootPath)
        End Using
    End Sub

    <Fact>
    Public Sub SerialDevicesLoadFromTheirConfigurationReportNoDeviceAndWipeOnTheWipeValue()
        ' The wipe tag starts at "0". Only the configured WipeValue 7 should clear the device's
        ' tags.
        AllDataservTaglist.AddOrUpdateIfNew(New Tag("Wipe", "SerialTest", "", Tag.Tag_Type.STR, 0, "", "0"))
        ' Both devices share the same port settings and differ only in name and type.
        Const port = "<PortName>/dev/ttyS9</PortName><BaudRate>9600</BaudRate><Parity>0</Parity><DataBits>8</DataBits><StopBits>1</StopBits>"
        File.WriteAllText(Path.Combine(_engine.DataPath, "GenericSerialDevices.xml"),
            $"<GENERICSERIALDEVICES><GenericSerialDevice><DeviceName>Scale</DeviceName>{port}<WipeTag>TAGGROUP::SerialTest::TAG::Wipe</WipeTag><WipeValue>7</WipeValue></GenericSerialDevice>" &
            $"<ASCIISerialDevice><DeviceName>Reader</DeviceName>{port}<RegexValidator><TagName>Barcode</TagName><Regex>^BC(\d+)</Regex></RegexValidator></ASCIISerialDevice></GENERICSERIALDEVICES>")
        ' The manager rereads its configuration while the engine runs.
        Assert.True(EngineFixture.WaitFor(Function() AllBeltadorGenericSerialDevices.ContainsKey("Scale") AndAlso AllBeltadorGenericSerialDevices.ContainsKey("Reader")))
        Dim reader = Assert.IsType(Of ASCIISerialDevice)(AllBeltadorGenericSerialDevices("Reader"))
        ' The validator returns its tag name and the first capture group. For example, "BC42"
        ' against ^BC(\d+) gives ("Barcode", "42").
        Assert.Equal(Tuple.Create("Barcode", "42"), reader.ProcessRegexValidators("BC42"))
        ' The tag may not exist yet, so ?. yields Nothing, which the interpolation turns into ""
        ' and makes Contains simply false until the device reports.
        Assert.True(EngineFixture.WaitFor(Function() $"{AllDataservTaglist.Tag("Scale", "SerialError")?.Value}".Contains("not available")))

        ' A device's tags are wiped when its wipe tag takes the wipe value, not on any change.
        AllDataservTaglist.Tag("SerialTest", "Wipe").Value = "5"
        ' 5 is not the wipe value 7, so after half a second the error must still be there.
        Threading.Thread.Sleep(500)
        Assert.Contains("not available", CStr(AllDataservTaglist.Tag("Scale", "SerialError").Value))
        AllDataservTaglist.Tag("SerialTest", "Wipe").Value = "7"
        ' Setting the wipe value clears the device's tags, which shows here as SerialError
        ' becoming "".
        Assert.True(EngineFixture.WaitFor(Function() CStr(AllDataservTaglist.Tag("Scale", "SerialError").Value) = ""))
    End Sub

    <Fact>
    Public Sub AnUpdateOfferedByTheUpdateServerIsSeenIgnoredAndApplied()
        ' The fake server answers with the entry named by the last segment of the requested URL;
        ' version.txt offers 9.8.7.6.
        Dim files = New Dictionary(Of String, String) From {{"version.txt", "9.8.7.6"}, {"AlveZa.exe", "new engine"}, {"DataservHMI.exe", "new hmi"}}
        Dim program = AppDomain.CurrentDomain.BaseDirectory
        ' The order matters: index 0 is the staged engine, 1 the staged HMI and 3 the update
        ' script, and all four are deleted in Finally.
        Dim written = {"+AlveZa.exe", "+DataservHMI.exe", ".version", "update_script.bat"}.Select(Function(f) Path.Combine(program, f)).ToArray
        ' CheckForUpdate is Private Shared, so it is reached by reflection and invoked with no
        ' instance and no arguments.
        Dim checkForUpdate = GetType(modDataservUpdate).GetMethod("CheckForUpdate", BindingFlags.NonPublic Or BindingFlags.Static)
        Using server As New HttpListener
            ' HttpListener requires each prefix to end with "/", and the fixed port must be free
            ' on the test host.
            server.Prefixes.Add("http://127.0.0.1:19441/updates/")
            server.Start()
            ' The serve loop runs on a pool thread so the test thread stays free to drive the
            ' engine while requests are answered.
            Task.Run(Sub()
                         While server.IsListening
                             Dim context = server.GetContext()
                             Dim body = Encoding.UTF8.GetBytes(files(Path.GetFileName(context.Request.Url.AbsolutePath)))
                             context.Response.OutputStream.Write(body, 0, body.Length)
                             context.Response.Close()
                         End While
                     End Sub)
            ' This points the engine's update check at the local server for the rest of this test
            ' only.
            Args.Mappings("UPDATESERVER") = "http://127.0.0.1:19441/updates/"
            Try
                ' The update timer's check sees the offered version.
                checkForUpdate.Invoke(Nothing, Nothing)
                Assert.True(modDataservUpdate.HasDSUpdate)
                Assert.True(DataservForm.mnuUpdateDS.Available)
                ' The ignore and apply menu actions need a signed-in user holding UpdateSoftware.
                Using user As New SignedInUser("UpdateSoftware")
                    _engine.OnUi(AddressOf DataservForm.mnuIgnoreCurrentUpdate.PerformClick)
                    Answer(_engine, "Update Ignored", Sub(box) box.Close())
                    ' Ignoring the update records the offered version, so a later check of that
                    ' same version reports no update.
                    Assert.Equal("9.8.7.6", CStr(AllDataservEnvironmentItems("IgnoreUpdates").Value))
                    checkForUpdate.Invoke(Nothing, Nothing)
                    Assert.False(modDataservUpdate.HasDSUpdate)
                    Assert.False(DataservForm.mnuUpdateDS.Available)

                    ' Applying downloads the new build beside the program and writes the script that swaps it in.
                    _engine.OnUi(AddressOf DataservForm.mnuApplyUpdate.PerformClick)
                    Answer(_engine, "Confirm Update", Sub(box) box.DialogResult = DialogResult.Yes)
                    Answer(_engine, "Update process started!", Sub(box) box.Close())
                    ' The script is the last file awaited. Once it exists, the staged copies are
                    ' checked below.
                    Assert.True(EngineFixture.WaitFor(Function() File.Exists(written(3))))
                End Using
                Assert.Equal("new engine", File.ReadAllText(written(0)))
                Assert.Equal("new hmi", File.ReadAllText(written(1)))
                ' The script may still be in the middle of being written, so its swap line is
                ' awaited rather than read once.
                Assert.True(EngineFixture.WaitFor(Function() File.ReadAllText(written(3)).Contains("ren ""%staged%"" AlveZa.exe")))
                ' Applying an update clears the stored ignored version.
                Assert.Equal("", CStr(AllDataservEnvironmentItems("IgnoreUpdates").Value))
            Finally
                ' This restores the update server, the ignore setting and the files, even if an
                ' assertion above failed. File.Delete does not throw for a file that was never
                ' written.
                Args.Mappings.Remove("UPDATESERVER")
                _engine.Send("UpdateEnvironmentItem?ITEMNAME=IgnoreUpdates&ITEMVALUE=")
                Array.ForEach(written, AddressOf File.Delete)
            End Try
        End Using
    End Sub

End Class
