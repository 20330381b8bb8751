Imports System.Net.Sockets
Imports AlveZa
Imports AlveZa.Components.Tags

Public Class LicenceAndExitTests

    ''' <summary>Starts the program (or the test host) under Mono with its standard input and output redirected.</summary>
    Friend Shared Function StartProcess(exe As String, arguments As String) As Process
        ' The program runs through mono, using the quoted full path of the executable in the
        ' test's base directory followed by the raw arguments. UseShellExecute must be False for
        ' the standard input and output redirection to be allowed.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub WithoutALicenceTheProgramShowsItsWindowAndExitsWith12()
        ' The returned folder is later joined to file names by plain concatenation, so it must end
        ' with a path separator.
        Dim dataPath = EngineFixture.CopySampleConfiguration()
        ' Each process test listens on its own port (19438, 19437 and 19442), so a leftover
        ' process from one test cannot answer another test's requests.
        Using engine = StartProcess("AlveZa.exe", "/CONFIGURATIONDATAPATH:" & dataPath & " /NOLOCALUPDATE /NODEFAULTPAGE /LISTENPORT:19438")
            ' The licence window is modal; closing it lets Main go on to its exit.
            Dim closing As New ProcessStartInfo("xdotool", "search --sync --name ""Invalid License"" windowfocus --sync key Escape") With {.UseShellExecute = False}
            ' There are at most 30 rounds. Each round gives the window tool up to 10 s to find and
            ' dismiss the licence window, then gives the program 1 s to exit, so the test gives up
            ' after about 30 × 11 = 330 s.
            For attempt = 1 To 30
                Using xdotool = Process.Start(closing)
                    ' A tool run that never finds the window is killed, so the next round can
                    ' start a fresh search.
                    If Not xdotool.WaitForExit(10000) Then xdotool.Kill()
                End Using
                If engine.WaitForExit(1000) Then Exit For
            Next
            Assert.True(engine.HasExited)
            Assert.Equal(12, engine.ExitCode)
        End Using
        ' The exit without a licence must leave no CycleState.bin in the copied configuration
        ' folder.
        Assert.False(File.Exists(Path.Combine(dataPath, "CycleState.bin")))
    End Sub

    ''' <summary>
    ''' The theory runs once for each InlineData value, so the tray command and the File menu
    ''' command are both checked against a fresh engine.
    ''' </summary>
    <Theory>
    <InlineData("exit")>
    <InlineData("file-exit")>
    Public Sub TrayExitAndFileExitEndTheEngine(command As String)
        Dim dataPath = EngineFixture.CopySampleConfiguration()
        Using engine = StartProcess("EngineHost.exe", "/CONFIGURATIONDATAPATH:" & dataPath & " /NOLOCALUPDATE /NODEFAULTPAGE /LISTENPORT:19437")
            ' ReadLine blocks until the host writes its first line. STARTED must be that line, and
            ' the HTTP request is only sent after it.
            Assert.Equal("STARTED", engine.StandardOutput.ReadLine())
            Using client As New Net.WebClient
                ' This request starts an HMI process. That process is why the pkill and the port
                ' check follow the engine's exit.
                Assert.Contains("Attempted to launch HMI instance", client.DownloadString("http://127.0.0.1:19437/LaunchHMI?"))
            End Using
            ' The command goes to the host through its redirected standard input, and the host
            ' must then exit by itself with code 0 within 30 s.
            engine.StandardInput.WriteLine(command)
            Assert.True(engine.WaitForExit(30000))
            Assert.Equal(0, engine.ExitCode)
        End Using
        ' The HMI that the engine started outlives it.
        Process.Start("pkill", "-f ""DataservHMI.exe /PORT:19437""").WaitForExit()
        ' The port must be closed after the exit. A refused connection makes the TcpClient
        ' constructor throw SocketException. If the connection succeeded, no exception would be
        ' thrown and the assertion would fail.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", 19437).Dispose())
    End Sub

    <Fact>
    Public Sub TheConfiguredFlowmetersAndUnreadableFilesAreKeptAtTheStart()
        Dim dataPath = EngineFixture.CopySampleConfiguration()
        ' This is truncated XML with unclosed elements, so it cannot be parsed. Both files must
        ' still hold exactly this text after the engine has run.
        Dim unreadable = "<BELTADORAUTOSTART><AUTOSTARTSOURCE>"
        For Each name In {"AutoStart.xml", "PrintLink.xml"}
            File.WriteAllText(dataPath & name, unreadable)
        Next
        ' This XML literal builds one FLOWMETER element, putting the same name into both Display
        ' and TagPrefix.
        Dim meter = Function(name As String) <FLOWMETER><Display><%= name %></Display><NodeAddress>1</NodeAddress><CommPort>9</CommPort><BaudRate>9600</BaudRate>
                                                 <StopBits>1</StopBits><DataBits>8</DataBits><Parity>0</Parity><TagPrefix><%= name %></TagPrefix></FLOWMETER>
        ' Saving here overwrites any Flowmeter.xml in the copied folder, so the configuration then
        ' holds exactly MeterA and MeterB.
        Call New XElement("FLOWMETERS", meter("MeterA"), meter("MeterB")).Save(dataPath & "Flowmeter.xml")
        Using engine = StartProcess("EngineHost.exe", "/CONFIGURATIONDATAPATH:" & dataPath & " /NOLOCALUPDATE /NODEFAULTPAGE /LISTENPORT:19442")
            Assert.Equal("STARTED", engine.StandardOutput.ReadLine())
            Using client As New Net.WebClient
                ' %20 encodes the space in the coil name "Reset Totals". The write targets MeterB,
                ' the second meter in the file.
                Assert.Contains("Flowmeter Write Request Submitted", client.DownloadString("http://127.0.0.1:19442/WriteFlowmeterCoil?FLOWMETER=MeterB&COIL=Reset%20Totals&VALUE=True"))
            End Using
            engine.StandardInput.WriteLine("exit")
            Assert.True(engine.WaitForExit(30000))
        End Using
        ' The descendant axis collects every Display element in document order. Both meters must
        ' therefore still be in the file, in their original order, after the engine has started
        ' and exited.
        Assert.Equal({"MeterA", "MeterB"}, XDocument.Load(dataPath & "Flowmeter.xml")...<Display>.Select(Function(d) d.Value))
        Assert.Equal(unreadable, File.ReadAllText(dataPath & "AutoStart.xml"))
        Assert.Equal(unreadable, File.ReadAllText(dataPath & "PrintLink.xml"))
    End Sub

End Class

<Collection("Engine")>
Public Class StartTests

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    <Fact>
    Public Sub TheConfigurationLoadsAndTheConsoleStartsHidden()
        ' These assertions read the program's shared module state directly, inside the test
        ' process.
        Assert.Equal("SAMPLE-0001", CStr(modMainProgram.AllDataservEnvironmentItems("RENSANORSerial").Value))
        Assert.NotNull(modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Station::TAG::SetPressure"))
        Assert.NotNull(modMainProgram.AllDataservRecipes("SampleRecipe"))
        Assert.NotNull(modMainProgram.AllDataservTables("SampleRecipes"))
        Dim visible As Boolean = True
        ' Visible is read inside OnUi and copied to a local, and the assertion runs on that copy
        ' afterwards.
        _engine.OnUi(Sub() visible = modMainProgram.DataservForm.Visible)
        Assert.False(visible)
    End Sub

    <Fact>
    Public Sub TrayShowShowsTheConsole()
        ' The same menu item toggles the console. The second click at the end hides it again,
        ' matching the hidden state that TheConfigurationLoadsAndTheConsoleStartsHidden asserts.
        _engine.OnUi(Sub() modMainProgram.myNotifier.ContextMenu.MenuItems("mnuShowHide").PerformClick())
        Dim visible As Boolean = False
        _engine.OnUi(Sub() visible = modMainProgram.DataservForm.Visible)
        Assert.True(visible)
        _engine.OnUi(Sub() modMainProgram.myNotifier.ContextMenu.MenuItems("mnuShowHide").PerformClick())
    End Sub

    <Fact>
    Public Sub LaunchHMIStartsTheHmiAndHideAndShowEndsAndStartsItAgain()
        ' Send returns the listener's reply as text, which is parsed as XML. The reply echoes the
        ' request line in OriginalRequest.
        Dim answer = XDocument.Parse(_engine.Send("LaunchHMI?"))
        Assert.Equal("1", answer...<ResponseStatus>.Value)
        Assert.Equal("GET /LaunchHMI?", answer...<OriginalRequest>.Value)
        ' The lambda is re-evaluated on every call, so it reflects HMI processes that have exited
        ' or been started since the last check.
        Dim running = Function() modMainProgram.pHMI.Where(Function(h) Not h.Process.HasExited).Select(Function(h) h.Process).ToArray
        Try
            Assert.True(EngineFixture.WaitFor(Function() running().Length = 1))
            Dim first = running().Single
            ' The HMI is given the listen port and /USEDIFF:2. For example, port 19437 gives
            ' "/PORT:19437 /USEDIFF:2".
            Assert.Equal("/PORT:" & modMainProgram.iListenPort & " /USEDIFF:2", first.StartInfo.Arguments)
            ' The first click must end the running HMI within 15 s. The second click must start a
            ' new process, which the IsNot first check tells apart from the old one.
            _engine.OnUi(AddressOf modMainProgram.DataservForm.HideAndShowHMIToolStripMenuItem.PerformClick)
            Assert.True(first.WaitForExit(15000))
            _engine.OnUi(AddressOf modMainProgram.DataservForm.HideAndShowHMIToolStripMenuItem.PerformClick)
            Assert.True(EngineFixture.WaitFor(Function() running().Length = 1 AndAlso running().Single IsNot first))
        Finally
            ' Any HMI still running is killed even when an assertion failed, so that it does not
            ' outlive the test.
            Array.ForEach(running(), Sub(p) p.Kill())
        End Try
    End Sub

    <Fact>
    Public Sub TheTagTimerRunsTheTagPass()
        Dim passDone = Function()
                           Dim status = modMainProgram.AllDataservTaglist.Tag("TAGGROUP::SpecialStreams::TAG::Monitor_ParseBeltadorTags_Status")
                           ' The pass counts as done once the status tag exists and its value
                           ' equals the TimerStarted member of MonitorValueParseDataserv.
                           Return status IsNot Nothing AndAlso CInt(status.Value) = modMainProgram.MonitorValueParseDataserv.TimerStarted
                       End Function
        Assert.True(EngineFixture.WaitFor(passDone))
    End Sub

End Class

Public Class CoreTests

    <Fact>
    Public Sub SettingATagsValueRaisesValueChanged()
        Dim tag As New Tag("Pressure", "Line", "N/A", Tag.Tag_Type.Real, -1, "", 0)
        Dim seen As TagEventArgs = Nothing
        ' The handler keeps only events whose Tag is this instance, so changes to any other tag
        ' are ignored.
        Dim handler As EventHandler = Sub(sender, e) If CType(e, TagEventArgs).Tag Is tag Then seen = CType(e, TagEventArgs)
        AddHandler Tag.ValueChanged, handler
        Try
            ' The value is assigned as a string, but the assertion expects it to read back as the
            ' Single 12.5 for this Real tag.
            tag.Value = "12.5"
        Finally
            ' The handler is removed in Finally, so it does not stay attached if the assignment
            ' throws.
            RemoveHandler Tag.ValueChanged, handler
        End Try
        Assert.NotNull(seen)
        Assert.Equal(12.5F, tag.Value)
    End Sub

End Class

<Collection("Engine")>
Public Class ParseTests

    ''' <summary>
    ''' The fixture parameter is never stored. Requesting it still ties the class to the Engine
    ''' collection, whose fixture exists before these tests run.
    ''' </summary>
    Public Sub New(engine As EngineFixture)
    End Sub

    <Fact>
    Public Sub ParseReadsEnvironmentItemsAndRejectsAComparisonWithNothing()
        Assert.Equal(True, RegularExpression.Parse("EQUALS(ENVIRONMENT::RENSANORSerial,LITERAL::SAMPLE-0001)"))
        Assert.Equal("S/N SAMPLE-0001", RegularExpression.ParseInserts("S/N %%ENVIRONMENT::RENSANORSerial%%"))
        Assert.Equal(True, RegularExpression.Parse("and(LITERAL::True,LITERAL::True)"))
        ' Comparing with an environment item that does not exist fails with a
        ' NullReferenceException, and its message names the missing operand.
        Dim ex = Assert.Throws(Of NullReferenceException)(Sub() RegularExpression.Parse("EQUALS(ENVIRONMENT::NoSuchItem,LITERAL::1)"))
        Assert.Contains("ENVIRONMENT::NoSuchItem", ex.Message)
    End Sub

End Class
