Imports AlveZa
Imports DataservSecurity

''' <summary>A new user of the security library who holds the permission, signed in; Dispose signs out and removes the user.</summary>
Friend NotInheritable Class SignedInUser
    Implements IDisposable

    ''' <summary>
    ''' A fresh name per instance, so users from different tests or failed runs never collide.
    ''' </summary>
    Public ReadOnly Name As String = "test-" & Guid.NewGuid.ToString("N")

    ''' <summary>
    ''' Calling New SignedInUser(Nothing) makes permissions Nothing, and the If fallback then gives
    ''' an empty array, so the user is created with no permissions.
    ''' </summary>
    Public Sub New(ParamArray permissions As String())
        Dim security = SecurityManager.getInstance()
        Assert.Equal("Success", security.CreateNewUser(Name, "secret", False, ""))
        For Each permission In If(permissions, New String() {})
            Assert.Equal("Success", security.ChangeUserPermission(Name, permission, True))
        Next
        ' The user must be signed in here, because the menu actions tested check the current
        ' user's permissions.
        Assert.True(security.BlockingAttemptStaticLogin(Name, "secret"))
    End Sub

    ''' <summary>
    ''' The current user is cleared before the user is removed, so no later test runs as a user that
    ''' no longer exists.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SecurityManager.getInstance().CurrentUser = Nothing
        SecurityManager.getInstance().RemoveUser(Name)
    End Sub

End Class

''' <summary>Shows the console (the buttons of its windows click only while it is shown); Dispose hides it again.</summary>
Friend NotInheritable Class ShownConsole
    Implements IDisposable

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
        ' Buttons in the console's windows only respond to clicks while the console is shown, as
        ' noted above.
        _engine.OnUi(Sub() DataservForm.ToggleVisibility(True))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The console is hidden only if it is currently visible.
        _engine.OnUi(Sub() If DataservForm.Visible Then DataservForm.ToggleVisibility(False))
    End Sub

End Class

Friend Module ConsoleWindows

    ''' <summary>Clicks later on the console's UI thread, for a click that opens a modal window.</summary>
    Sub ClickLater(click As Action)
        ' BeginInvoke queues the click and returns at once. A call that waited for the click would
        ' not return while the modal window it opens stays open, and then the test thread could
        ' never answer that window.
        DataservForm.BeginInvoke(click)
    End Sub

    ''' <summary>Waits for an open window with the title (a dialog that a click opened) and answers it on the UI thread.</summary>
    Sub Answer(engine As EngineFixture, title As String, answerIt As Action(Of Form))
        Dim found As Form = Nothing
        ' Each poll looks through OpenForms on the UI thread. The window found is kept in found,
        ' so the answer acts on that exact window.
        Assert.True(EngineFixture.WaitFor(Function()
                                              engine.OnUi(Sub() found = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = title))
                                              Return found IsNot Nothing
                                          End Function), "No window '" & title & "' opened.")
        engine.OnUi(Sub() answerIt(found))
    End Sub

End Module

<Collection("Engine")>
Public Class ConsoleMenuTests

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    ''' <summary>
    ''' Without ViewOptions, the click opens a sign-in window. Closing it must log a refusal that
    ''' names this user and the missing permission. With ViewOptions, exactly one Tag designer
    ''' opens, and it must be on the engine's configuration folder.
    ''' </summary>
    <Fact>
    Public Sub ADesignerOpensWithViewOptionsAndIsRefusedWithout()
        Using user As New SignedInUser(Nothing)
            ' The click goes through ClickLater because the sign-in window it opens is modal.
            ClickLater(AddressOf DataservForm.mnuDesigner_Tag.PerformClick)
            Answer(_engine, "Sign In", Sub(login) login.Close())
            Assert.True(EngineFixture.WaitFor(Function() AllDataservLog.Items.Any(
                Function(i) i.Message = "Opening the Tag designer was refused." AndAlso i.Details.Contains("'" & user.Name & "' does not hold the permission 'ViewOptions'"))))
        End Using

        Using user As New SignedInUser("ViewOptions")
            Dim designers As DataservAdministration.AdministrationTag() = Nothing
            _engine.OnUi(Sub()
                             DataservForm.mnuDesigner_Tag.PerformClick()
                             ' The designer opens within the click, so it is collected and closed
                             ' in the same UI call, leaving no window behind for later tests.
                             designers = DataservForm.MdiChildren.OfType(Of DataservAdministration.AdministrationTag).ToArray
                             Array.ForEach(designers, Sub(d) d.Close())
                         End Sub)
            Assert.Equal(_engine.DataPath, Assert.Single(designers).DataPath)
        End Using
    End Sub

    ''' <summary>Clicks the console's menu item and returns the window it opened among the console's MDI children.</summary>
    Private Function Opened(item As ToolStripMenuItem) As DataservAdministration.AdministrationDataForm
        ' The MDI children are captured before the click, so designers that were already open are
        ' excluded from the result.
        Dim before As Form() = Nothing
        _engine.OnUi(Sub()
                         before = DataservForm.MdiChildren
                         item.PerformClick()
                     End Sub)
        Dim designer As Form = Nothing
        ' The window may appear only after the click has returned, so the new child is polled for.
        Assert.True(EngineFixture.WaitFor(Function()
                                              _engine.OnUi(Sub() designer = DataservForm.MdiChildren.Except(before).FirstOrDefault)
                                              Return designer IsNot Nothing
                                          End Function), item.Text & " opened no window.")
        ' The test fails unless the new window is an AdministrationDataForm.
        Return Assert.IsAssignableFrom(Of DataservAdministration.AdministrationDataForm)(designer)
    End Function

    ''' <summary>The tables the designer's grids show.</summary>
    Private Shared Function Tables(designer As Form) As DataTable()
        ' Only grids placed on the tab pages of a TabControl directly on the designer are found,
        ' and each must be bound to a DataTable.
        Return designer.Controls.OfType(Of TabControl).SelectMany(Function(tabs) tabs.TabPages.Cast(Of TabPage)).
            SelectMany(Function(page) page.Controls.OfType(Of DataGridView)).Select(Function(grid) DirectCast(grid.DataSource, DataTable)).ToArray
    End Function

    ''' <summary>Opens the designer of the menu item and returns the values of the column in the rows it shows, then closes it.</summary>
    Private Function Shown(item As ToolStripMenuItem, column As String) As String()
        Dim designer = Opened(item)
        Dim values As String() = Nothing
        _engine.OnUi(Sub()
                         ' Rows are gathered from every table that has the column, in grid order,
                         ' and the values are read before the designer closes.
                         values = Tables(designer).Where(Function(t) t.Columns.Contains(column)).SelectMany(Function(t) t.Rows.Cast(Of DataRow)).Select(Function(r) CStr(r(column))).ToArray
                         designer.Close()
                     End Sub)
        ' Each designer must edit the engine's own configuration folder, not some other path.
        Assert.Equal(_engine.DataPath, designer.DataPath)
        Return values
    End Function

    ''' <summary>Writes TagRewrites.xml in the configuration with a rewrite per pair of source and destination tags.</summary>
    Private Sub WriteTagRewrites(ParamArray pairs As String())
        ' Arguments are paired in order as source and destination. Four strings give 4 \ 2 = 2
        ' rewrites, while five give 2 as well, so an odd last string is ignored.
        File.WriteAllText(Path.Combine(_engine.DataPath, "TagRewrites.xml"), "<TAGREWRITES>" & String.Concat(Enumerable.Range(0, pairs.Length \ 2).Select(
            Function(i) $"<TAGREWRITE><SourceTag>{pairs(2 * i)}</SourceTag><DestinationTag>{pairs(2 * i + 1)}</DestinationTag></TAGREWRITE>")) & "</TAGREWRITES>")
    End Sub

    <Fact>
    Public Sub TheDesignersOpenOnTheConfigurationTheirLoadersRead()
        ' Each of these permissions unlocks one of the designers opened below.
        Using user As New SignedInUser("ViewOptions", "AdministerPrintLayout", "AdministerPrintMappings", "AdministerPrintLinks",
                                       "AdministerWatchdog", "AdministerSisterSystems", "AdministerKeyComponent"), console As New ShownConsole(_engine)
            ' Watchdog rules and tag rewrites, two each.
            Dim watchdog = Path.Combine(_engine.DataPath, "Watchdog.xml")
            File.WriteAllText(watchdog, "<WATCHDOG><RULE><Name>RuleA</Name></RULE><RULE><Name>RuleB</Name></RULE></WATCHDOG>")
            WriteTagRewrites("TAGGROUP::Station::TAG::A", "TAGGROUP::Station::TAG::B", "TAGGROUP::Station::TAG::C", "TAGGROUP::Station::TAG::D")
            Try
                ' Assert.Equal compares the arrays in order, so the rows must appear in the same
                ' order as in the file.
                Assert.Equal({"RuleA", "RuleB"}, Shown(DataservForm.WatchdogToolStripMenuItem, "Name"))
                Assert.Equal({"TAGGROUP::Station::TAG::A", "TAGGROUP::Station::TAG::C"}, Shown(DataservForm.TagRewritesToolStripMenuItem, "SourceTag"))
            Finally
                ' Both files are removed even on failure, so later tests see no watchdog rules or
                ' rewrites.
                File.Delete(watchdog)
                File.Delete(Path.Combine(_engine.DataPath, "TagRewrites.xml"))
            End Try
            ' What a test runs: recipes, cycles, circuits.
            Assert.Contains("SampleRecipe", Shown(DataservForm.mnuRecipe, "Name"))
            Assert.Contains("SampleCycle", Shown(DataservForm.mnuCycles, "Name"))
            Assert.Contains("SampleCircuit", Shown(DataservForm.mnuCircuits, "Name"))
            ' What the engine reads and writes around it.
            Assert.Contains("RENSANORSerial", Shown(DataservForm.mnuDesignerEnvironment, "Name"))
            Assert.Contains("SampleResult", Shown(DataservForm.mnuOutputMappings, "Name"))
            Assert.Contains("SerialNumber", Shown(DataservForm.mnuScanItems, "Name"))
            Assert.Contains("SampleStream", Shown(DataservForm.StreamSamplingsToolStripMenuItem, "Name"))
            Assert.Contains("SampleReport", Shown(DataservForm.FileTemplatesToolStripMenuItem, "Description"))
            ' The sample holds none of these: each opens on the configuration folder with no rows.
            For Each item In {DataservForm.mnuIdLookup, DataservForm.mnuGenericSerialDevices, DataservForm.PrintLayoutsToolStripMenuItem,
                              DataservForm.PrintMappingsToolStripMenuItem, DataservForm.PrintLinksToolStripMenuItem,
                              DataservForm.SisterSystemsToolStripMenuItem, DataservForm.KeyComponentToolStripMenuItem}
                ' Each of these designers must open on the configuration folder and show no rows
                ' at all.
                Assert.Empty(Shown(item, "Name"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsKeptWhenItsDesignerOpens()
        ' Each pair is a configuration file and the menu item of the designer that reads it.
        ' Appending "<" makes the XML unreadable.
        For Each designed In {("Circuit.xml", DataservForm.mnuCircuits), ("Table.xml", DataservForm.mnuDesigner_Table)}
            Dim file = Path.Combine(_engine.DataPath, designed.Item1)
            Dim original = IO.File.ReadAllText(file)
            Dim unreadable = original & "<"
            Try
                IO.File.WriteAllText(file, unreadable)
                Using user As New SignedInUser("ViewOptions"), shown As New ShownConsole(_engine)
                    Dim designer = Opened(designed.Item2)
                    _engine.OnUi(Sub() designer.Close())
                End Using
                ' The designer opened and closed without overwriting the file it could not read.
                Assert.Equal(unreadable, IO.File.ReadAllText(file))
            Finally
                ' The original text is written back even if opening the designer failed.
                IO.File.WriteAllText(file, original)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub SavingInTheEnvironmentDesignerReloadsTheEnvironment()
        Try
            Using user As New SignedInUser("ViewOptions"), shown As New ShownConsole(_engine)
                Dim designer = Opened(DataservForm.mnuDesignerEnvironment)
                _engine.OnUi(Sub()
                                 ' Exactly one environment row is named RENSANORSerial, and Single
                                 ' fails otherwise.
                                 Tables(designer).Single.Select("Name = 'RENSANORSerial'").Single()("Value") = "SAVED-0002"
                                 ' The Save button is found inside the designer's FlowLayoutPanel.
                                 designer.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = "Save").PerformClick()
                                 designer.Close()
                             End Sub)
            End Using
            ' The new value shows in the environment tag group only if saving made the engine
            ' reload the environment.
            Assert.Equal("SAVED-0002", CStr(AllDataservTaglist.Tag("Dataserv Environment Items", "RENSANORSerial").Value))
        Finally
            ' The sample value is restored through the engine, because other tests compare against
            ' SAMPLE-0001.
            _engine.Send("UpdateEnvironmentItem?ITEMNAME=RENSANORSerial&ITEMVALUE=SAMPLE-0001")
        End Try
    End Sub

    <Fact>
    Public Sub SavingInTheTagRewritesDesignerReloadsTheRewrites()
        Dim pressure = "TAGGROUP::Press::TAG::Pressure", setPressure = "TAGGROUP::Station::TAG::SetPressure"
        WriteTagRewrites("TAGGROUP::Station::TAG::A", "TAGGROUP::Station::TAG::B")
        Try
            Using user As New SignedInUser("ViewOptions"), shown As New ShownConsole(_engine)
                Dim designer = Opened(DataservForm.TagRewritesToolStripMenuItem)
                _engine.OnUi(Sub()
                                 ' The values go in column order, source first and destination
                                 ' second.
                                 Tables(designer).Single.Rows.Add(pressure, setPressure)
                                 ' A blank row must not stop the save or the reload of the valid
                                 ' rows.
                                 Tables(designer).Single.Rows.Add() ' a row left blank
                                 designer.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = "Save").PerformClick()
                                 designer.Close()
                             End Sub)
            End Using
            ' A write to Pressure is copied by the new rewrite into SetPressure, which then holds
            ' 31.5 as a Single.
            Assert.Contains("Success", _engine.Send("Write?WRITESTYLE=KEYPAIR&" & pressure & "=31.5"))
            Assert.Equal(31.5F, AllDataservTaglist.Tag(setPressure).Value)
        Finally
            ' The file is deleted and the rewrites are reloaded, so no rewrite outlives this test.
            File.Delete(Path.Combine(_engine.DataPath, "TagRewrites.xml"))
            TagRewriteManager.Load()
        End Try
    End Sub

    <Fact>
    Public Sub TheParseTestItemOpensItsWindowAndRunsTheTest()
        Dim result As String = Nothing
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             DataservForm.ParseTestToolStripMenuItem2.PerformClick()
                             Dim test = DataservForm.MdiChildren.OfType(Of frmEngineParseTest).Single()
                             ' This compares the environment item with the sample value that other
                             ' tests restore after changing it, so it evaluates to "True".
                             test.ParseTestStatementTB.Text = "EQUALS(ENVIRONMENT::RENSANORSerial,LITERAL::SAMPLE-0001)"
                             test.ParseTestButton.PerformClick()
                             result = test.ParseTestResultTB.Text
                             test.Close()
                         End Sub)
        End Using
        Assert.Equal("True", result)
    End Sub

    <Fact>
    Public Sub IgnoreAllUpdatesSavesTheSettingAndHidesTheUpdateMenu()
        ' The previous value is kept so it can be restored, and it is escaped for use in the
        ' request's query string.
        Dim before = CStr(AllDataservEnvironmentItems("IgnoreUpdates").Value)
        Try
            Using user As New SignedInUser("UpdateSoftware")
                _engine.OnUi(Sub()
                                 ' The menu is made visible first, so that it being hidden
                                 ' afterwards is the effect of the click.
                                 DataservForm.mnuUpdateDS.Visible = True
                                 DataservForm.mnuIgnoreAllUpdates.PerformClick()
                             End Sub)
                Answer(_engine, "Update Ignored", Sub(box) box.Close())
            End Using
            Assert.Equal("All", CStr(AllDataservEnvironmentItems("IgnoreUpdates").Value))
            Assert.Contains("<Value>All</Value>", File.ReadAllText(Path.Combine(_engine.DataPath, "Environment.xml")))
            Dim menuShown As Boolean = True
            ' The menu's Available state is read on the UI thread and polled until it turns false.
            Assert.True(EngineFixture.WaitFor(Function()
                                                  _engine.OnUi(Sub() menuShown = DataservForm.mnuUpdateDS.Available)
                                                  Return Not menuShown
                                              End Function))
        Finally
            _engine.Send("UpdateEnvironmentItem?ITEMNAME=IgnoreUpdates&ITEMVALUE=" & Uri.EscapeDataString(before))
        End Try
    End Sub

End Class
