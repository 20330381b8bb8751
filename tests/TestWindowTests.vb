Imports System.ComponentModel
Imports System.Reflection
Imports AlveZa
Imports AlveZa.Forms.Utility
Imports DataservCycle
Imports DataservData

''' <summary>
''' The tool and test windows of the console's Utilities menus, each opened from its menu item and
''' run on what is typed or stored for it.
''' </summary>
<Collection("Engine")>
Public Class TestWindowTests
    Implements IDisposable

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    ''' <summary>Enables exactly these customizations and has the handler read them.</summary>
    Private Sub Customize(ParamArray names As String())
        ' The file is written into the fixture's data folder, replacing the customizations of any
        ' earlier call.
        Dim file = Path.Combine(_engine.DataPath, "Customizations.xml")
        ' Each name gets Enabled set to true and an empty CustomData. Names that are not passed
        ' are not listed at all, so calling this with no names writes an empty CUSTOMIZATIONS
        ' root.
        Dim root As New XElement("CUSTOMIZATIONS", names.Select(Function(n) New XElement("CUSTOMIZATION", New XElement("Name", n), New XElement("Enabled", "true"), New XElement("CustomData", ""))))
        root.Save(file)
        DataservCustomizations.CustomizationHandler.GetInstance.FilePath = file
    End Sub

    ''' <summary>Inserts one row through the table's database and reads it back by its first value.</summary>
    Private Shared Function Insert(tableName As String, ParamArray nameAndValue As Object()) As DataRow
        Dim t = AllDataservTables(tableName)
        Dim dt As New DataTable(tableName)
        ' The arguments alternate between a column name and a value. For example, ("GUID", g,
        ' "CycleName", "SampleCycle") gives two columns typed from their values. An odd count
        ' fails on nameAndValue(i + 1), and a Nothing value fails on GetType.
        For i = 0 To nameAndValue.Length - 1 Step 2
            dt.Columns.Add(CStr(nameAndValue(i)), nameAndValue(i + 1).GetType)
        Next
        ' The row takes the odd-indexed items in order: with 6 arguments, i runs over 0 to 2 and
        ' picks indexes 1, 3 and 5.
        dt.Rows.Add(Enumerable.Range(0, nameAndValue.Length \ 2).Select(Function(i) nameAndValue(2 * i + 1)).ToArray)
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Dim result As String = Nothing
        ' The database's result text becomes the assertion message, so a refused insert shows its
        ' reason.
        Assert.True(t.Database.InsertOutputRow(ds, t, result), result)
        ' The row is read back by the first name and value pair, so that value must identify
        ' exactly one row. Single throws when there are none or several.
        Return Read(tableName, CStr(nameAndValue(0)), nameAndValue(1))
    End Function

    Private Shared Function Read(tableName As String, field As String, value As Object) As DataRow
        Dim t = AllDataservTables(tableName)
        Dim criteria As New CriterionCollection From {New Criterion(t.Fields(field), Criterion.CompareType.Equal, value)}
        ' Rows are filtered with a single equality criterion on the given field. An empty sort
        ' field is passed, so only Single's check matters.
        Return t.Database.GetData(t, criteria, "", ListSortDirection.Ascending).Rows.Cast(Of DataRow).Single()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit creates a new instance for each test and disposes it afterwards. Calling Customize
        ' with no names therefore clears the customizations that the test enabled before the next
        ' test runs.
        Customize()
    End Sub

    <Fact>
    Public Sub RepairHistoryRewritesAResultsScanItemColumnFromItsCycle()
        ' This is the serial that the repair is expected to copy from the cycle into the results
        ' row.
        Dim scan As New ScanItemCollection From {New ScanItem With {.Name = "Serial", .Value = "SN-REPAIRED"}}
        Dim cycleGuid = Guid.NewGuid.ToString
        ' The three inserts are chained by the generated IDs they read back: the Cycle_ID goes
        ' into the Circuit row, and the Circuit_ID goes into the SampleResults row.
        Dim cycleId = Insert("Cycle", "GUID", cycleGuid, "CycleName", "SampleCycle", "ScanItems", [Global].Functions.SerializeToBase64(scan))("Cycle_ID")
        ' The GUID makes the circuit name unique, so reading the row back by CircuitName finds
        ' exactly one row.
        Dim circuitId = Insert("Circuit", "CircuitName", "Repair-" & cycleGuid, "Cycle_ID", cycleId, "Recipe", "")("Circuit_ID")
        ' SN-WRONG is the value that the repair must overwrite.
        Insert("SampleResults", "CircuitID", circuitId, "Serial", "SN-WRONG")

        Using shown As New ShownConsole(_engine)
            Dim repair As frmFixHistoryFromScanItems = Nothing
            _engine.OnUi(Sub()
                             DataservForm.RepairHistoryFromScanItemsToolStripMenuItem.PerformClick()
                             repair = DataservForm.MdiChildren.OfType(Of frmFixHistoryFromScanItems).Single()
                             repair.RunButton.PerformClick()
                         End Sub)
            ' The wait ends on either outcome once the Run button is enabled again. The stricter
            ' Done pattern below then shows a Failure message in its assertion output.
            Assert.True(EngineFixture.WaitFor(Function() repair.RunButtonEnable AndAlso {"Done", "Failure"}.Any(AddressOf repair.Message.StartsWith)))
            _engine.OnUi(AddressOf repair.Close)
            ' The status the window's label is bound to (Mono's binding does not follow PropertyChanged).
            Assert.Matches("^Done\. Rows Updated: [1-9]", repair.Message)
        End Using
        ' The row is read from the database again, so the assertion checks the stored value rather
        ' than the window's copy.
        Assert.Equal("SN-REPAIRED", Read("SampleResults", "CircuitID", circuitId)("Serial"))
    End Sub

    <Fact>
    Public Sub TheOracleTestsReportTheRefusedOperatorCheckAndTheMissingMapping()
        ' This customization is what makes the tests menu item available. Dispose clears it after
        ' the test.
        Customize("TETRA WINDOW ENABLE")
        ' The added connection string names an unreachable data source, so both checks can only
        ' fail. It is removed in Finally, so later tests do not see it.
        AllDataservEnvironmentItems.Add(New DataservEnvironment.DataservEnvironmentItem With {.Name = "OperatorSecurityConnectionString", .Value = "Data Source=plant-b;User Id=tester"})
        Try
            Dim tests As FendenoOracleTests = Nothing
            Using shown As New ShownConsole(_engine)
                _engine.OnUi(Sub()
                                 DataservForm.mnuAdmin.ShowDropDown()
                                 DataservForm.UtilitiesToolStripMenuItem.ShowDropDown()
                                 Assert.True(DataservForm.mnuOracleTests.Available)
                                 DataservForm.mnuOracleTests.PerformClick()
                                 DataservForm.mnuAdmin.HideDropDown()
                                 tests = DataservForm.MdiChildren.OfType(Of FendenoOracleTests).Single()
                                 ' The operator check must fail, which is asserted through the
                                 ' result label and a log entry whose details name the unreachable
                                 ' source.
                                 tests.txtOperator.Text = "100000001"
                                 tests.Button1.PerformClick()
                             End Sub)
                Assert.Equal("Failed", tests.lblResult.Text)
                Assert.Contains(AllDataservLog.Items, Function(i) i.Message = "Failed to open connection to Oracle database for Operator Security Check" AndAlso i.Details.Contains("Cannot connect to Oracle data source 'plant-b'"))

                ' This click opens a modal box, so it goes through ClickLater, and the box titled
                ' "Configuration Error" is then closed through Answer.
                ClickLater(AddressOf tests.cmdTestOutputData.PerformClick)
                Answer(_engine, "Configuration Error", Sub(box) box.Close())
                _engine.OnUi(AddressOf tests.Close)
            End Using
        Finally
            AllDataservEnvironmentItems.Remove(AllDataservEnvironmentItems("OperatorSecurityConnectionString"))
        End Try
    End Sub

    <Fact>
    Public Sub TheBrirariaTestShowsNoChargeWhenTheDatabaseRefuses()
        Customize("BRIRARIA DB INTERFACE")
        ' Only the menu reference is taken here; all changes to it are made on the UI side below.
        Dim menu = DataservForm.CustomizationUtilitiesToolStripMenuItem
        Dim charge As String = Nothing
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             ' The console adds the customization's item when it is first shown (at start).
                             Dim wasVisible = menu.Visible
                             ' The protected Form.OnShown is invoked by reflection, so the console
                             ' runs its Shown handling again and adds the customization's menu
                             ' item. The item is then removed and the menu's visibility restored,
                             ' undoing that second run.
                             GetType(Form).GetMethod("OnShown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(DataservForm, {EventArgs.Empty})
                             ' Single requires exactly one item with this text, which would fail
                             ' if the Shown handling had added it twice.
                             Dim item = menu.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = "BRIRARIA DB INTERFACE")
                             item.PerformClick()
                             menu.DropDownItems.Remove(item)
                             menu.Visible = wasVisible
                             Dim test = Application.OpenForms.OfType(Of frmDeleteMeBrirariaTest).Single()
                             test.TextBox1.Text = "SN-CHARGE"
                             test.Button1.PerformClick()
                             charge = test.TextBox6.Text
                             test.Close()
                         End Sub)
        End Using
        ' When the database refuses the connection, the charge box shows "0 0" and a notification
        ' reports the failed connection.
        Assert.Equal("0 0", charge)
        Assert.Contains(AllDataservNotifications.Cast(Of Notification), Function(n) n.Message.StartsWith("Melremex Database - Failed to open connection - Cannot connect to Oracle data source"))
    End Sub

    <Fact>
    Public Sub TheRequestMonitorCountsAndListsARequestSentToTheListener()
        Dim monitor As RequestMonitor = Nothing
        _engine.OnUi(Sub()
                         DataservForm.RequestMonitorToolStripMenuItem.PerformClick()
                         monitor = Application.OpenForms.OfType(Of RequestMonitor).Single()
                     End Sub)
        Try
            ' A polling read stays pending until its next poll, so the monitor's timer sees it.
            _engine.Send("Read?TAGSCOPE=TAGLIST&AUTOPOLL=1000")
            Dim listed As Boolean = False
            Assert.True(EngineFixture.WaitFor(Function()
                                                  ' The list is read on the UI side on every poll of
                                                  ' the wait. The row must show the full request line,
                                                  ' with "1" in its third column.
                                                  _engine.OnUi(Sub() listed = monitor.ListView1.Items.Cast(Of ListViewItem).Any(Function(i) i.Text = "GET /Read?TAGSCOPE=TAGLIST&AUTOPOLL=1000" AndAlso i.SubItems(2).Text = "1"))
                                                  Return listed
                                              End Function))
            Dim total As String = Nothing
            _engine.OnUi(Sub() total = monitor.Label2.Text)
            ' The pattern accepts any positive count without a leading zero, for example
            ' "Accumulated Total Request Count: 3".
            Assert.Matches("^Accumulated Total Request Count: [1-9]\d*$", total)
        Finally
            ' The monitor is closed in Finally, so a failed wait does not leave it open for later
            ' tests.
            _engine.OnUi(AddressOf monitor.Close)
        End Try
    End Sub

End Class
