Imports System.Reflection
Imports AlveZa
Imports AlveZa.Components.Tags

''' <summary>
''' The background work on the sample configuration: cycles started by requests, autostarts and
''' timers, stepped by the Station tags (a group with no PLC) and the Press tags (served by SamplePLC), set here as the PLC would.
''' </summary>
<Collection("Engine")>
Public Class CycleTests
    Implements IDisposable

    ''' <summary>
    ''' The fixture is shared by the whole "Engine" collection. xUnit runs that collection's tests
    ''' one at a time against this same engine. That is why Dispose must undo the cycles and tags
    ''' each test leaves behind.
    ''' </summary>
    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    ''' <summary>A tag of the Station group, or of the PLC-served Press group (the circuit's step and final-data tags).</summary>
    Private Shared Function Station(name As String) As Tag
        ' The Station group is looked up first. The Press group is used only when that lookup
        ' gives Nothing, so a name present in both groups resolves to the Station tag.
        Return If(modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Station::TAG::" & name), modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Press::TAG::" & name))
    End Function

    ''' <summary>Writes a Press tag through the listener, as a client writes it to the PLC.</summary>
    Private Sub Write(name As String, value As Integer)
        ' The write goes through the listener rather than setting Value directly, so it takes the
        ' same path as a client's write. The assertion fails the test at once unless the listener
        ' reports success.
        Assert.Equal("Tag by Tag Write Successful.", XDocument.Parse(_engine.Send("Write?WRITESTYLE=KEYPAIR&TAGGROUP::Press::TAG::" & name & "=" & value))...<ObjectData>.Value)
    End Sub

    Private Function StartCycle(serial As String, model As String) As XDocument
        ' Serial and model are put into the query string as given, so they must not contain '&' or
        ' '='. The tests use plain values.
        Return XDocument.Parse(_engine.Send("StartCycle?SerialNumber=" & serial & "&ModelNumber=" & model))
    End Function

    Private Shared Function Query(table As String, sql As String) As DataTable
        Dim result = modMainProgram.AllDataservTables(table).Database.QuickQuery(sql)
        ' A query that yields Nothing becomes an empty table. Polling callers then see a row count
        ' of zero, not a null reference, while the row is still being written.
        Return If(result Is Nothing, New DataTable, result.Tables(0))
    End Function

    Private Shared Function Running() As DataservCycle.Cycle
        ' The tests rely on this being Nothing when no cycle of that name is running, for example
        ' after a cycle has ended and left the list.
        Return modMainProgram.AllRunningCycles("SampleCycle")
    End Function

    ''' <summary>Removes the cycles a test started and puts the tags it moved back.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The running list is emptied before the tags are reset. The next test therefore starts
        ' with no cycle, whatever this one left behind.
        modMainProgram.AllRunningCycles.Clear()
        For Each name In {"Step", "CycleComplete", "AutoStart", "Sampling", "SampleIndex", "SetPressure", "CircuitID"}
            ' Numeric tags go back to 0. Otherwise a tag such as AutoStart left at 1 would still
            ' be on when the next test runs.
            Station(name).Value = 0
        Next
        Station("SerialNumber").Value = ""
    End Sub

    <Fact>
    Public Sub AStartedCycleRunsItsCircuitAndWritesItsResult()
        Dim report = _engine.DataPath & "SampleReport.xml"
        ' The report is deleted first, so the later File.Exists wait can only pass on a report
        ' written by this cycle.
        File.Delete(report)
        Dim answer = StartCycle("SN-CYCLE", "SAMPLE-MODEL")
        Assert.Equal("Cycle Started Successfully!", answer...<ObjectData>.Value)
        Dim cycle = Running()
        Dim circuit = cycle.Circuits(0)
        ' The start itself has already pushed the recipe's set pressure and the circuit's id into
        ' the tags, before any step changes.
        Assert.Equal(125.0F, Station("SetPressure").Value)
        Assert.Equal(circuit.CircuitID, CLng(Station("CircuitID").Value))

        ' Step 1 starts the circuit. Step 2 together with CycleComplete 1 has its final data
        ' written. Step 0 ends it, and the cycle leaves the running list. Each wait is needed
        ' because the engine reacts on its own threads.
        Write("Step", 1)
        Assert.True(EngineFixture.WaitFor(Function() circuit.Started))
        Write("Step", 2)
        Write("CycleComplete", 1)
        Assert.True(EngineFixture.WaitFor(Function() circuit.FinalDataWritten))
        Write("Step", 0)
        Assert.True(EngineFixture.WaitFor(Function() Running() Is Nothing))

        ' The result row, the report, the watchdog row and the Cycle row's CloseDate are all
        ' checked only after Running() has become Nothing. The result row and the report are
        ' polled rather than read once.
        Dim sql = "SELECT CircuitID, TestPressure FROM SampleResults WHERE Serial = 'SN-CYCLE'"
        Assert.True(EngineFixture.WaitFor(Function() Query("SampleResults", sql).Rows.Count > 0))
        Dim result = Query("SampleResults", sql).Rows.Cast(Of DataRow).Single
        Assert.Equal(circuit.CircuitID, CLng(result("CircuitID")))
        Assert.Equal(125.0, CDbl(result("TestPressure")))
        Assert.True(EngineFixture.WaitFor(Function() File.Exists(report)))
        ' The sample cycle's watchdog rule recorded its result, which the start gave the cycle's id.
        Assert.Equal(cycle.CycleID, CLng(modMainProgram.DataservSystemDatabase.QuickQuery("SELECT Cycle_ID FROM WatchdogResults WHERE Cycle_GUID = '" & cycle.GUID & "'").Tables(0).Rows(0)(0)))
        Dim cycleRow = modMainProgram.DataservSystemDatabase.QuickQuery("SELECT CloseDate FROM Cycle WHERE Cycle_ID = " & cycle.CycleID).Tables(0).Rows(0)
        Assert.False(IsDBNull(cycleRow("CloseDate")))
    End Sub

    <Fact>
    Public Sub TheRunningCyclesSavedToTheStateFileAreRecoveredAfterARestart()
        ' The time is taken before the start, so only a state file written after this point
        ' satisfies the wait below.
        Dim started = Now
        Assert.Equal("Cycle Started Successfully!", StartCycle("SN-STATE", "SAMPLE-MODEL")...<ObjectData>.Value)
        ' Step is set directly, without the listener, so the saved state is taken while the
        ' circuit is mid-step.
        Station("Step").Value = 1
        Dim cycleId = Running().CycleID
        Dim stateFile = _engine.DataPath & "CycleState.bin"
        Assert.True(EngineFixture.WaitFor(Function() File.Exists(stateFile) AndAlso File.GetLastWriteTime(stateFile) > started))

        ' A restart starts with no running cycles and recovers them from the state file while the
        ' PLC still reports the circuit's id.
        modMainProgram.AllRunningCycles.Clear()
        ' The recovery routine is private, so it is reached by reflection. If it is renamed,
        ' GetMethod returns Nothing and Invoke throws a NullReferenceException.
        GetType(modMainProgram).GetMethod("RecoverFromCycleState", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)

        Assert.Equal(cycleId, Running().CycleID)
        Assert.Equal("SN-STATE", Running().ScanItems("Serial").Value)
    End Sub

    <Fact>
    Public Sub AnAutoStartStartsTheCycleWhenItsTriggerTagTurnsOn()
        ' The serial is set before the trigger, so the autostart finds SN-AUTO when it fires.
        Station("SerialNumber").Value = "SN-AUTO"
        Station("AutoStart").Value = 1
        ' The autostart timer begins 30 s after the engine's start.
        Assert.True(EngineFixture.WaitFor(Function() Running() IsNot Nothing, 60))
        Assert.Equal("SN-AUTO", Running().ScanItems("Serial").Value)
    End Sub

    <Fact>
    Public Sub ACircuitThatEndsWithoutFinalDataNotifiesTheOperator()
        Assert.Equal("Cycle Started Successfully!", StartCycle("SN-ABORT", "SAMPLE-MODEL")...<ObjectData>.Value)
        ' Steps 1 then 2 without CycleComplete leave the circuit expecting output. Dropping Step
        ' to 0 then ends it with no final data, which raises the notification checked below.
        Station("Step").Value = 1
        Station("Step").Value = 2
        Assert.True(EngineFixture.WaitFor(Function() Running().Circuits(0).ExpectingOutput))
        Station("Step").Value = 0
        Assert.True(EngineFixture.WaitFor(Function() Running() Is Nothing))

        ' The notification timer shows one notification at a time; earlier ones are acknowledged.
        Dim message = modMainProgram.AllDataservTaglist.Tag("TAGGROUP::NOTIFICATION::TAG::Notification Message")
        Dim active = modMainProgram.AllDataservTaglist.Tag("TAGGROUP::NOTIFICATION::TAG::Notification Active")
        Dim acknowledged = modMainProgram.AllDataservTaglist.Tag("TAGGROUP::NOTIFICATION::TAG::Notification Acknowledged")
        ' Each pass acknowledges whatever other notification is active. Notifications queued by
        ' earlier tests therefore give way until this one's message appears, within 60 s.
        Assert.True(EngineFixture.WaitFor(Function()
                                              If CStr(message.Value).StartsWith("Final Data Was Not Written for 'SampleCircuit'") Then Return True
                                              If CInt(active.Value) = 1 Then acknowledged.Value = 1
                                              Return False
                                          End Function, 60))
        Assert.Equal(1, CInt(active.Value))
        ' Acknowledging the notification makes the timer clear Active and empty the message.
        acknowledged.Value = 1
        Assert.True(EngineFixture.WaitFor(Function() CInt(active.Value) = 0))
        Assert.Equal("", CStr(message.Value))
    End Sub

    <Fact>
    Public Sub AStreamSamplingRecordsEachNewIndexWhileItsTriggerIsOn()
        ' The index is set before sampling turns on, so the first value recorded is "41". Changing
        ' it to 42 while sampling is on adds the second row.
        Station("SampleIndex").Value = 41
        Station("Sampling").Value = 1
        Assert.True(EngineFixture.WaitFor(Function() modMainProgram.AllDataservStreamSamplings("SampleStream").LastValue = "41"))
        Station("SampleIndex").Value = 42
        Assert.True(EngineFixture.WaitFor(Function() Query("SampleReadings", "SELECT ID FROM SampleReadings WHERE SampleIndex IN (41, 42)").Rows.Count = 2))
    End Sub

    <Fact>
    Public Sub TheFileTemplateTestFillsTheXmlTemplate()
        Dim report = _engine.DataPath & "SampleReport.xml"
        File.Delete(report)
        ' The click is run on the UI thread through the fixture, the way a user's click would run.
        _engine.OnUi(Sub() modMainProgram.DataservForm.FileTemplateTestToolStripMenuItem.PerformClick())
        Assert.True(EngineFixture.WaitFor(Function() File.Exists(report)))
        Dim unit = XDocument.Load(report)...<Unit>.Single
        Assert.Equal("SAMPLE-MODEL", unit.<Model>.Value)
        ' The expected pressure is the SetPressure tag's current value, compared as text.
        Assert.Equal(Station("SetPressure").Value.ToString, unit.<Pressure>.Value)

        ' A template that cannot be read is reported in the log.
        Dim template = _engine.DataPath & "SampleTemplate.xml"
        Dim original = File.ReadAllText(template)
        Try
            ' The trailing '<' makes the template invalid XML. The Finally writes the original
            ' text back whatever the assertions do.
            File.WriteAllText(template, original & "<")
            _engine.OnUi(Sub() modMainProgram.DataservForm.FileTemplateTestToolStripMenuItem.PerformClick())
            Assert.True(EngineFixture.WaitFor(Function() modMainProgram.AllDataservLog.Items.Any(Function(i) i.Message = "Failed to write the XML template output '" & report & "'")))
        Finally
            File.WriteAllText(template, original)
        End Try
    End Sub

    <Fact>
    Public Sub TheScheduledTaskWritesItsTagWhenItFires()
        ' The task sets TaskResult to 1 on its own schedule, so the test only waits. Station falls
        ' back to the Press group if the tag is not in Station.
        Assert.True(EngineFixture.WaitFor(Function() CInt(Station("TaskResult").Value) = 1))
    End Sub

    <Fact>
    Public Sub AScanOfAModelWithNoRecipeStartsNoCycle()
        Dim answer = StartCycle("SN-NONE", "NO-SUCH-MODEL")
        ' A model with no recipe entry gives ResponseStatus "0" and adds nothing to the running
        ' list.
        Assert.Equal("0", answer...<ResponseStatus>.Value)
        Assert.Equal("Did Not Start SampleCycle - No entry found for model 'NO-SUCH-MODEL'", answer...<ObjectData>.Value)
        Assert.Equal(0, modMainProgram.AllRunningCycles.Count)
    End Sub

    <Fact>
    Public Sub NoCycleStartsWhileTheSystemDatabaseCannotConnect()
        Dim systemDatabase = modMainProgram.DataservSystemDatabase
        ' The system database is pointed at a file inside a folder that does not exist, so the
        ' start cannot connect.
        modMainProgram.DataservSystemDatabase = New DataservData.DataservSQLiteInterface("Data Source=" & _engine.DataPath & "Missing/DataServ.sqlite")
        Try
            StartCycle("SN-NODB", "SAMPLE-MODEL")
        Finally
            ' The real database is restored before the assertions, so a failing assertion cannot
            ' leave later tests without it.
            modMainProgram.DataservSystemDatabase = systemDatabase
        End Try
        Assert.Equal(0, modMainProgram.AllRunningCycles.Count)
        Assert.Contains(modMainProgram.AllDataservNotifications.Cast(Of DataservCycle.Notification), Function(n) n.Message.StartsWith("Could not start cycle 'SampleCycle'"))
    End Sub

End Class
