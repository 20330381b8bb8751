Imports AlveZa
Imports AlveZa.Components.Tags
Imports AlveZa.Global
Imports DataservSecurity

''' <summary>
''' Client requests sent to the engine's listener reach their handlers (modResponse*) and answer
''' with what the handler computes from the request and the sample configuration.
''' </summary>
<Collection("Engine")>
Public Class RequestTests

    ''' <summary>
    ''' One engine is shared by every test of the Engine collection, so rows, tags and settings a
    ''' test changes stay changed for the others; the tests delete or restore what they alter.
    ''' </summary>
    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    ''' <summary>The Response rows of the answer: status, object class and object data.</summary>
    Private Function Ask(request As String) As List(Of (Status As String, ObjectClass As String, Data As String))
        ' The whole answer is parsed as XML and each Response element becomes its three values in
        ' order; answers that are not XML (a schema, a file, a bitmap) are read with Send instead.
        Return XDocument.Parse(_engine.Send(request)).Root.Elements("Response").
            Select(Function(r) (r.<ResponseStatus>.Value, r.<ObjectClass>.Value, r.<ObjectData>.Value)).ToList
    End Function

    ''' <summary>A one-row answer as "status:data".</summary>
    Private Function Say(request As String) As String
        ' Single throws unless the answer holds exactly one Response row, so Say also checks the
        ' row count.
        Dim answer = Ask(request).Single
        ' Status 1 marks success and 0 failure in most answers, e.g. "1:Data Written
        ' Successfully".
        Return answer.Status & ":" & answer.Data
    End Function

    ''' <summary>The object a row of the answer carries.</summary>
    Private Function Obj(Of T)(request As String, Optional row As Integer = 0) As T
        ' ObjectData holds the object serialized to base64; row picks the Response element, e.g.
        ' row 1 of AllRecipeComponents is the recipe table and row 2 the Recipe.
        Return CType(Functions.DeserializeFromBase64(Ask(request)(row).Data), T)
    End Function

    Private Shared Function Q(value As Object) As String
        ' A string goes as it is and any other value is serialized to base64 first; escaping keeps
        ' +, / and = and path characters such as \ and : intact in the query, e.g. "a+b" becomes
        ' "a%2Bb".
        Return Uri.EscapeDataString(If(TypeOf value Is String, CStr(value), Functions.SerializeToBase64(value)))
    End Function

    ''' <summary>The SampleRecipes rows, as AllRecipeComponents sends them.</summary>
    Private Function RecipeRows(model As String) As DataRow()
        ' The model is put in quotes unescaped, so it must hold no single quote; an unknown model
        ' gives an empty array, which Assert.Empty relies on.
        Return Obj(Of DataTable)("AllRecipeComponents?RECIPENAME=SampleRecipe", 1).Select("ModelNumber='" & model & "'")
    End Function

    <Fact>
    Public Sub DataRequestsReadWriteSyncAndDeleteRows()
        Assert.NotNull(Obj(Of DataservData.TableCollection)("AllTables?")("SampleRecipes"))

        ' The _NEW fields carry the values of the inserted row.
        Assert.Equal("1:Data Written Successfully", Say("SetData?Table=SampleRecipes&Insert=True&ModelNumber_NEW=T8-DATA&TestPressure_NEW=42"))
        ' Single also proves the insert made one row; row is kept for its ID, used by the delete
        ' below.
        Dim row = RecipeRows("T8-DATA").Single
        Assert.Equal(42.0, CDbl(row("TestPressure")))

        ' SyncData replaces the table's rows with the ones sent (here: the same, one value changed).
        Dim rows = Obj(Of DataTable)("AllRecipeComponents?RECIPENAME=SampleRecipe", 1)
        ' Only the local copy changes here; the engine holds 44 only after the sync.
        rows.Select("ModelNumber='T8-DATA'")(0)("TestPressure") = 44
        Dim data As New DataSet
        ' The deserialized table belongs to no DataSet yet, so it can be added to this one.
        data.Tables.Add(rows)
        ' The DataSet is serialized, compressed and base64-encoded; being a string, it is only
        ' escaped by Q, not serialized again.
        Dim packed = Convert.ToBase64String(Functions.SerializeToMemoryStream(data).Compress(True))
        ' The DataservTable object is taken straight from the engine running in this process and
        ' serialized by Q.
        Assert.Equal("1:Table Synced Successfully.", Say("SyncData?DataservTable=" & Q(modMainProgram.AllDataservTables("SampleRecipes")) & "&Dataset=" & Q(packed)))
        Assert.Equal(44.0, CDbl(RecipeRows("T8-DATA").Single()("TestPressure")))
        ' SAMPLE-MODEL still appears once, so the sync neither lost nor duplicated the rows it
        ' replaced.
        Assert.Single(RecipeRows("SAMPLE-MODEL"))
        ' ChildRowsAndDetails answers with a DataSet whose SampleRecipes table holds the rows of
        ' the given model.
        Assert.Equal(44.0, CDbl(Obj(Of DataSet)("ChildRowsAndDetails?TABLE=SampleRecipes&ModelNumber=T8-DATA").Tables("SampleRecipes").Rows.Cast(Of DataRow).Single()("TestPressure")))

        ' The _OLD fields pick the row to delete, here by the ID read back after the insert plus
        ' the model.
        Assert.Equal("1:Data Deleted Successfully", Say("DeleteData?Table=SampleRecipes&ID_OLD=" & CStr(row("ID")) & "&ModelNumber_OLD=T8-DATA"))
        Assert.Empty(RecipeRows("T8-DATA"))
        ' A row is deleted by a Double field's value too, as it is read back (with every digit it
        ' was written with); a value that is no number is refused.
        Assert.Equal("1:Data Written Successfully", Say("SetData?Table=SampleRecipes&Insert=True&ModelNumber_NEW=T21-DOUBLE&TestPressure_NEW=150.3"))
        ' The key is the value as the engine stores it, not the text that was sent.
        Dim key = CDbl(Obj(Of DataSet)("ChildRowsAndDetails?TABLE=SampleRecipes&ModelNumber=T21-DOUBLE").Tables("SampleRecipes").Rows(0)("TestPressure"))
        Assert.Equal(150.3, key)
        ' The value is converted to the column's type before any row is looked up, and the failure
        ' comes back with status 0.
        Assert.Equal("0:Failed to Write Data: Could not convert 'abc' to type System.Double, 'TestPressure'", Say("DeleteData?Table=SampleRecipes&TestPressure_OLD=abc"))
        ' The "R" format gives text that parses back to the same Double, e.g. 150.3 gives "150.3",
        ' so the match against the stored value is exact.
        Assert.Equal("1:Data Deleted Successfully", Say("DeleteData?Table=SampleRecipes&TestPressure_OLD=" & key.ToString("R")))
        Assert.Empty(RecipeRows("T21-DOUBLE"))

        ' No sister systems are configured: replication has nobody to send to.
        Assert.Equal("1:Success", Say("ReplicateTableData?TableToSync=SampleRecipes"))
        Assert.Equal("0:Table 'Nope' does not exist.", Say("ReplicateTableData?TableToSync=Nope"))
        ' CommandToSend is itself a base64-serialized string; Q, given a string, only escapes it.
        Assert.Equal("1:Success", Say("ReplicateCommand?CommandToSend=" & Q(Functions.SerializeToBase64("GET /AllTables?"))))
    End Sub

    <Fact>
    Public Sub ReplicateTableDataSyncsTheTableOnASisterSystem()
        ' A one-row SYSTEM table describes the sister engine by display name, IP and listen port.
        Dim systems As New DataTable("SYSTEM")
        systems.Columns.AddRange({New DataColumn("Display"), New DataColumn("IP"), New DataColumn("ListenPort")})
        Dim sister As New DataservNeighborhood.DataservSystem(systems.Rows.Add("Sister", "127.0.0.1", "19440"), False)
        ' EngineHost runs a second engine in its own process, on its own copy of the sample
        ' configuration and on 19440, apart from the fixture's 19439.
        Using engine = LicenceAndExitTests.StartProcess("EngineHost.exe", "/CONFIGURATIONDATAPATH:" & EngineFixture.CopySampleConfiguration() & " /NOLOCALUPDATE /NODEFAULTPAGE /LISTENPORT:19440")
            ' Host prints STARTED only after StartEngine returns, so this read waits until the
            ' sister is up.
            Assert.Equal("STARTED", engine.StandardOutput.ReadLine())
            ' The sister is added only once it is up, and removed in Finally so the shared engine
            ' has no sister for the other tests.
            modMainProgram.AllDataservSisterSystems.Add(sister)
            Try
                Assert.Equal("1:Data Written Successfully", Say("SetData?Table=SampleRecipes&Insert=True&ModelNumber_NEW=T20-SISTER&TestPressure_NEW=150.3"))
                ' The fixture engine pushes its SampleRecipes table, with the new row, to the
                ' sister.
                Assert.Equal("1:Success", Say("ReplicateTableData?TableToSync=SampleRecipes"))
                ' The sister is asked directly on its own port; Say would ask the fixture engine.
                Dim answer = XDocument.Parse(New Net.WebClient().DownloadString("http://127.0.0.1:19440/AllRecipeComponents?RECIPENAME=SampleRecipe"))
                Dim theirs = CType(Functions.DeserializeFromBase64(answer.Root.Elements("Response")(1).<ObjectData>.Value), DataTable)
                Assert.Equal(150.3, CDbl(theirs.Select("ModelNumber='T20-SISTER'").Single()("TestPressure")))
            Finally
                modMainProgram.AllDataservSisterSystems.Remove(sister)
                ' The test row is removed from the fixture engine whatever the assertions did.
                Say("DeleteData?Table=SampleRecipes&ModelNumber_OLD=T20-SISTER")
                ' Host clicks the tray menu's second item on "exit"; the test waits up to 30 s for
                ' the process to end.
                engine.StandardInput.WriteLine("exit")
                engine.WaitForExit(30000)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RecipeRequestsDescribeAndUpdateModels()
        Assert.NotNull(Obj(Of DataservCycle.RecipeCollection)("AllRecipes?")("SampleRecipe"))
        ' Every list of IDLookups.xml, also those with no source (the engine's default lists have none).
        Assert.Equal(XDocument.Load(_engine.DataPath & "IDLookups.xml").Root.Elements("LOOKUPLIST").Count, Obj(Of DataservData.LookupListCollection)("IDLookups?").Count)
        Assert.Equal("SampleRecipe", Obj(Of DataservCycle.Recipe)("AllRecipeComponents?RECIPENAME=SampleRecipe", 2).Name)
        ' Only the class names of the rows are checked; a CycleCollection must be among them.
        Assert.Contains("DataservCycle.CycleCollection", Ask("RunThisModelComponents?").Select(Function(a) a.ObjectClass))

        ' The sample model's value is saved so the global preset below can put it back.
        Dim sampleValue = CDbl(RecipeRows("SAMPLE-MODEL").Single()("TestPressure"))
        Assert.Equal("1:Data Written Successfully", Say("SetData?Table=SampleRecipes&Insert=True&ModelNumber_NEW=T8-RECIPE&TestPressure_NEW=1"))
        ' MODELLIST names the models in quotes, and the other field, here TestPressure, is set on
        ' each of them.
        Assert.Equal("1:UpdateMultipleRows Successful", Say("UpdateMultipleModels?RECIPENAME=SampleRecipe&MODELLIST='T8-RECIPE'&TestPressure=2"))
        Assert.Equal(2.0, CDbl(RecipeRows("T8-RECIPE").Single()("TestPressure")))
        ' A global preset sets the field in every row; the sample model is given its own value.
        Assert.Equal("1:All Records Updated", Say("SetGlobalPreset?RECIPENAME=SampleRecipe&RECIPEFIELD=TestPressure&NEWVALUE=" & sampleValue))
        ' T8-RECIPE took the preset value too, since the preset touches every row.
        Assert.Equal(sampleValue, CDbl(RecipeRows("T8-RECIPE").Single()("TestPressure")))
        ' An unknown field fails the whole preset with status 0.
        Assert.Equal("0:Failed to update records, see log for details.", Say("SetGlobalPreset?RECIPENAME=SampleRecipe&RECIPEFIELD=NoSuchField&NEWVALUE=1"))
        Assert.Equal("1:Data Deleted Successfully", Say("DeleteData?Table=SampleRecipes&ModelNumber_OLD=T8-RECIPE"))

        Assert.Equal("0:CYCLE is currently not a supported GETXAML object type.", Say("XAML?OBJECTTYPE=CYCLE&OBJECTNAME=SampleCycle"))
        ' The sample cycle names no scanner-enabled and numeric-mode tags, so it cannot be run.
        Assert.StartsWith("0:Cycle 'SampleCycle' has an invalid", Say("RunThisModel?CYCLE=SampleCycle&SCANITEMS=" & Q(modMainProgram.LoadScanItems())))
    End Sub

    <Fact>
    Public Sub ConfigurationRequestsReadAndUpdateTheConfiguration()
        ' Row 1 of AllEnvironmentComponents is a table with Name and Value columns.
        Dim items = Obj(Of DataTable)("AllEnvironmentComponents?", 1)
        Assert.Equal("SAMPLE-0001", items.Select("Name='RENSANORSerial'")(0)("Value"))
        ' CurrentLanguage is set back to 0 in Finally so the shared engine keeps the sample value
        ' for the other tests.
        Try
            Assert.Equal("1:Environment Updated Successfully.", Say("UpdateEnvironmentItem?ITEMNAME=CurrentLanguage&ITEMVALUE=1"))
            ' The engine's in-memory item holds the new value as soon as the answer arrives.
            Assert.Equal(1, modMainProgram.AllDataservEnvironmentItems("CurrentLanguage").Value)
            ' The table served afterwards shows it as the string "1".
            Assert.Equal("1", Obj(Of DataTable)("AllEnvironmentComponents?", 1).Select("Name='CurrentLanguage'")(0)("Value"))
        Finally
            Say("UpdateEnvironmentItem?ITEMNAME=CurrentLanguage&ITEMVALUE=0")
        End Try
        Assert.Equal("0:Environment Item 'Nope' Not Found", Say("UpdateEnvironmentItem?ITEMNAME=Nope&ITEMVALUE=1"))

        Assert.Contains("DataservData.RelationCollection", Ask("AllOutputComponents?").Select(Function(a) a.ObjectClass))
        ' Schema answers with the constant's text itself, not a Response row, so it is compared
        ' through Send.
        Assert.Equal(AlveZa.[Global].Constants.MODBUS, _engine.Send("Schema?SCHEMA=MODBUS"))
        ' An unknown constant comes back as a Response row with status 0.
        Assert.Equal("0:Constant 'NOPE' does not exist.", Say("Schema?SCHEMA=NOPE"))
        ' The engine's own mail configuration, sent back to it, is applied again.
        Dim mail As New DataServFile(_engine.DataPath & "MailConfiguration.encrypted")
        ' Q serializes the DataServFile read from the fixture's copy of the mail configuration.
        Assert.Equal("1:Updated Mail Configuration Applied Successfully and Previous Version Backed Up.", Say("UpdateMailConfiguration?File=" & Q(mail)))
        ' One row is expected; only the end of its class name is checked.
        Assert.EndsWith("CriticalConfigurationCollection", Ask("CriticalConfigurationIssues?").Single.ObjectClass)
    End Sub

    <Fact>
    Public Sub TagRequestsReadTagsAndWriteThroughThePlc()
        ' Tags are named as TAGGROUP::group::TAG::tag.
        Assert.Equal("SetPressure", Obj(Of Tag)("Read?TAGSCOPE=TAG&TAGNAME=TAGGROUP::Station::TAG::SetPressure").Name)
        ' Press has 5 tags, matching the five values written to it below.
        Assert.Equal(5, Obj(Of TagGroup)("Read?TAGSCOPE=TAGGROUP&GROUPNAME=Press").Tags.Count)
        Assert.NotNull(Obj(Of TagList)("Read?TAGSCOPE=TAGLIST").Tag("TAGGROUP::Press::TAG::Valves"))

        ' The Press group is served by SamplePLC, simulated in memory: what is written is read back.
        Dim press = Function(name As String) Obj(Of Tag)("Read?TAGSCOPE=TAG&TAGNAME=TAGGROUP::Press::TAG::" & name).Value
        ' KEYPAIR takes each full tag name as a query key, with its value.
        Assert.Equal("1:Tag by Tag Write Successful.", Say("Write?WRITESTYLE=KEYPAIR&TAGGROUP::Press::TAG::Pressure=12.5"))
        ' Pressure is a Real tag and reads back as a Single.
        Assert.Equal(12.5F, press("Pressure"))
        ' A value that does not convert to the tag's type fails with status 0 and names the tag.
        Assert.Equal("0:Tag by Tag Write Failed.  Failed to assign value 'abc' to tag 'TAGGROUP::Press::TAG::Pressure'", Say("Write?WRITESTYLE=KEYPAIR&TAGGROUP::Press::TAG::Pressure=abc"))
        Assert.Equal("0:Tag by Tag Write Failed.  Invalid Tag Supplied 'TAGGROUP::Press::TAG::Nope'", Say("WriteSpecificTags?TAGGROUP::Press::TAG::Nope=5"))
        ' VALUES follow the group's tag order; the third value, 5, is the one Pressure reads back.
        Assert.Equal("1:Taggroup 'Press' Written Successfully", Say("WriteTagGroup?GROUPNAME=Press&VALUES=1,False,5,0,0"))
        Assert.Equal(5.0F, press("Pressure"))
        ' CSV needs one value per tag of the group: 1 value against 5 tags is refused.
        Assert.Equal("0:Tag/Value Length Mismatch: 1 values, 5 tags.", Say("Write?WRITESTYLE=CSV&GROUPNAME=Press&VALUES=1"))
        ' Bit 0 of Horn is set, and Horn reads back True.
        Assert.Equal("1:Tag Written Successfully", Say("WriteBit?TAG=TAGGROUP::Press::TAG::Horn&BITPOS=0&VALUE=True"))
        Assert.Equal(True, press("Horn"))
        ' MOMENTARY names its tag in TOGGLETAG; Horn still reads True once the answer arrives.
        Assert.Equal("1:Tag Write Success", Say("Write?WRITESTYLE=MOMENTARY&TOGGLETAG=TAGGROUP::Press::TAG::Horn"))
        Assert.Equal(True, press("Horn"))
        ' Valves held 1 from the group write above; setting bit 2 adds 4, so it reads 5. This
        ' answer is plain text, so it is compared through Send.
        Assert.Equal("Tag Written Successfully", _engine.Send("WriteBit?TAG=TAGGROUP::Press::TAG::Valves&BITPOS=2&VALUE=1"))
        Assert.Equal(5S, press("Valves"))
        Assert.Equal("0:Invalid Write Style Supplied", Say("Write?WRITESTYLE=OTHER"))
        ' Bit writes are refused by the tag's type, here Real.
        Assert.Equal("0:The Type 'Real' Cannot be Written by Bit.", Say("WriteBit?TAG=TAGGROUP::Press::TAG::Pressure&BITPOS=2&VALUE=1"))
        Assert.Equal("0:Could not locate Coil", Say("WriteFlowmeterCoil?FLOWMETER=Main&COIL=Valve&VALUE=True"))

        ' The answer includes the trailing separator that CopySampleConfiguration appends to the
        ' path.
        Assert.Equal("1:" & _engine.DataPath, Say("SpecialTag?SPECIALTAG=ConfigurationDataPath"))
        ' The barcode comes as a bitmap, and the engine ends the connection after it.
        Dim bitmap = Task.Run(Function() _engine.Send("GetBarcode?SYMBOLOGY=1&BARCODETEXT=T8&LABELTEXT=T8&BARHEIGHT=40&UNITPIXELSIZE=2&FONTFAMILY=Arial&FONTSIZE=8&FONTSTYLE=0&FORECOLOR=-16777216&BACKCOLOR=-1&TEXTFORECOLOR=-16777216&TEXTBACKCOLOR=-1&TEXTLOCATION=0&CHECKDIGIT=False"))
        Assert.True(bitmap.Wait(30000))
        ' "BM" opens every BMP file, so the answer is the bitmap's bytes read as text.
        Assert.StartsWith("BM", bitmap.Result)
    End Sub

    <Fact>
    Public Sub AnInternalTagKeepsWhatAManualOperationWrites()
        ' The request names a manual operation, run as the sequence MessageSequence.
        Assert.Equal("1:Sequence of Operations 'MessageSequence' Completed Successfully", Say("SetOperatorMessage?Message=Hello"))
        ' The pass over the internal tags runs several times a second; a STR tag with no source keeps what was written.
        Threading.Thread.Sleep(3000)
        ' After three seconds of passes the tag still holds Hello.
        Assert.Equal("Hello", Obj(Of Tag)("Read?TAGSCOPE=TAG&TAGNAME=TAGGROUP::DATASERVTAGS::TAG::OperatorMessage").Value)
        ' Each log entry is searched with its message and details joined by a space.
        Assert.DoesNotContain(modMainProgram.AllDataservLog.Items, Function(i) $"{i.Message} {i.Details}".Contains("HAS NOT BEEN IMPLEMENTED"))
    End Sub

    <Fact>
    Public Sub FileRequestsStoreSendListAndRemoveFiles()
        ' A folder under the fixture's copy, ending in a separator so file names can be appended.
        Dim folder = _engine.DataPath & "t8files" & IO.Path.DirectorySeparatorChar
        Dim note As New DataServFile With {.Name = "note.txt", .FileBytes = Text.Encoding.UTF8.GetBytes("hello")}
        Assert.Equal("1:File note.txt saved to '" & folder & "'", Say("PutFile?Path=" & Q(folder) & "&File=" & Q(note)))
        Assert.Equal("hello", Text.Encoding.UTF8.GetString(Obj(Of DataServFile)("File?PATH=" & Q(folder & "note.txt")).FileBytes))
        ' The folder holds just this file, so Single succeeds.
        Assert.Equal("note.txt", Obj(Of DataservFileCollection)("Directory?PATH=" & Q(folder)).Single.Name)
        Assert.Equal({"note.txt"}, Obj(Of DataservDirectoryInfo)("DirectoryInfo?PATH=" & Q(folder)).Files)
        ' A request that is only an escaped path is answered with the file's raw content, not a
        ' Response row.
        Assert.Equal("hello", _engine.Send(Q(folder & "note.txt")))
        ' A name may hold a folder that does not exist yet.
        Dim inFolder As New DataServFile With {.Name = "t21\note.txt", .FileBytes = note.FileBytes}
        Assert.Equal("1:File t21\note.txt saved to '" & folder & "'", Say("PutFile?Path=" & Q(folder) & "&File=" & Q(inFolder)))
        ' The file is read straight from disk in t21, the folder its name created.
        Assert.Equal("hello", File.ReadAllText(Path.Combine(folder, "t21", "note.txt")))
        ' PERMANENT=TRUE removes the file; the next File request then fails with status 0.
        Assert.Equal("1:File " & folder & "note.txt Removed.", Say("RemoveFile?PERMANENT=TRUE&PATH=" & Q(folder & "note.txt")))
        Assert.Equal("0:File '" & folder & "note.txt' does not exist.", Say("File?PATH=" & Q(folder & "note.txt")))

        ' The screen request's file is stored under ScreenRequests\Main in the data path, for the
        ' original request Screens\Main.
        Assert.Equal("1:File shot.png saved to '" & IO.Path.Combine(_engine.DataPath, "ScreenRequests", "Main") & "'",
                     Say("RequestRespondScreenRequest?OriginalRequest=" & Q("Screens\Main") & "&File=" & Q(New DataServFile With {.Name = "shot.png"})))
        Assert.Equal("1", Ask("GetDrives?").Single.Status)
        Dim backup = Obj(Of DataServFile)("GetBackup?")
        Assert.StartsWith("ConfigurationBackup_", backup.Name)
        ' A zip stores entry names uncompressed, so the name is found in the bytes read as ASCII
        ' without opening the archive.
        Assert.Contains("Config/Tag.xml", Text.Encoding.ASCII.GetString(backup.FileBytes))
        Using zip As New IO.Compression.ZipArchive(New MemoryStream(Obj(Of DataServFile)("GetBackup?SYSTEMDB=TRUE").FileBytes))
            ' SYSTEMDB=TRUE adds a non-empty database backup; zip names use /, turned into \
            ' before comparing.
            Assert.Contains(zip.Entries, Function(e) e.FullName.Replace("/", "\") = "dbBackup\DataservDatabase.Bak" AndAlso e.Length > 0)
        End Using

        Assert.Equal("1:Event added to log succesfully", Say("AddToLog?MESSAGE=t8-note"))
        Assert.Contains(modMainProgram.AllDataservLog.Items.ToArray, Function(i) i.Message.StartsWith("t8-note Remote From '127.0.0.1:"))
        ' The console starts hidden: the first toggle shows it, the second hides it again.
        Dim visible = Function()
                          Dim shown As Boolean
                          ' Visible is read on the console's UI thread; Invoke waits, so shown is
                          ' set before it is returned.
                          _engine.OnUi(Sub() shown = modMainProgram.DataservForm.Visible)
                          Return shown
                      End Function
        ' WaitFor polls up to 15 s for the form to change after each toggle.
        Assert.Equal("1:Visibility Toggled", Say("ToggleVisibility?"))
        Assert.True(EngineFixture.WaitFor(visible))
        Assert.Equal("1:Visibility Toggled", Say("ToggleVisibility?"))
        Assert.True(EngineFixture.WaitFor(Function() Not visible()))
    End Sub

    <Fact>
    Public Sub UpdateRequestsIgnoreAndCancelUpdates()
        ' The current value is kept to be written back in Finally.
        Dim ignored = CStr(modMainProgram.AllDataservEnvironmentItems("IgnoreUpdates").Value)
        Try
            Assert.Equal("1:All Version Updates Ignored", Say("IgnoreDSVersionUpdate?Version=All"))
            Assert.Equal("All", CStr(modMainProgram.AllDataservEnvironmentItems("IgnoreUpdates").Value))
        Finally
            ' The saved value is a string, so Q only escapes it for the query.
            Say("UpdateEnvironmentItem?ITEMNAME=IgnoreUpdates&ITEMVALUE=" & Q(ignored))
        End Try
        ' Without Version the answer carries an error message, still with status 1.
        Assert.Equal("1:Error Ignoring Update", Say("IgnoreDSVersionUpdate?"))
        ' The flag is set directly in this process so the cancel has an update to clear.
        modDataservUpdate.HasDSUpdate = True
        Assert.Equal("1:OK", Say("CancelDSUpdateTimer?"))
        Assert.False(modDataservUpdate.HasDSUpdate)
    End Sub

    <Fact>
    Public Sub CycleRequestsStartResetAndRunOperations()
        ' StartCycle answers with one row carrying a String, which must hold no exception text.
        Dim start = Ask("StartCycle?").Single
        Assert.Equal("System.String", start.ObjectClass)
        Assert.DoesNotContain("Exception", start.Data)
        ' Step is set to 5 so the reset below has something to clear.
        Assert.Contains("Success", _engine.Send("Write?WRITESTYLE=KEYPAIR&TAGGROUP::Press::TAG::Step=5"))
        Assert.Equal("1:Cycles Wiped", Say("ResetAllCycles?"))
        ' Step is polled until it reads 0 after the reset.
        Assert.True(EngineFixture.WaitFor(Function() CInt(modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Press::TAG::Step").Value) = 0))

        ' Manual operations are requested by name (ManualOperation.xml, PressSequence).
        Assert.Equal("1:Sequence of Operations 'PressSequence' Completed Successfully", Say("PressurizeLine?Pressure=55.5"))
        ' Pressure is a Real tag and holds the value passed to PressurizeLine, read back as a
        ' Single.
        Assert.Equal(55.5F, modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Press::TAG::Pressure").Value)
        Assert.Equal("1:Sequence of Operations 'SampleSequence' Completed Successfully", Say("WritePressure?SetPressure=3"))
        ' SampleSequence writes the Station group, not Press.
        Assert.Equal(3.0F, modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Station::TAG::SetPressure").Value)
        Assert.Equal("1:Sequence of Operations 'PressSequence' Completed Successfully", Say("SettleDelay?"))
        ' A failing step answers with status 0, naming the sequence, the step and the internal
        ' error.
        Assert.Equal("0:Sequence of Operations 'PressSequence' failed at step 'ReadRecipeDatabase'.  Internal Error: Database Reads not yet Implemented", Say("ReadRecipeDatabase?"))

        Assert.Equal("0:Customization - 'Nope' is not enabled, command cannot be performed.", Say("PerformCustomization?CUSTOMIZATION=Nope&COMMAND=Any"))
        Assert.Equal("0:Annotation Request Failed. See log for details.", Say("RequestTableAnnotationRun?AnnotationName=Nope"))
    End Sub

    <Fact>
    Public Sub SecurityRequestsSignInAndAdministerUsers()
        ' Clients send passwords encrypted with the security library's cipher.
        Dim encrypted = Function(plain As String)
                            ' Encrypt is a non-public static method taking an input and an output
                            ' stream; the result goes out as escaped base64.
                            Dim cipher As New IO.MemoryStream
                            GetType(SecurityManager).GetMethod("Encrypt", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).
                                Invoke(Nothing, {New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(plain)), cipher})
                            Return Q(Convert.ToBase64String(cipher.ToArray))
                        End Function
        Dim password = encrypted("t8-secret")
        ' A new user name each run, so earlier leftovers cannot collide; the group is named after
        ' it.
        Dim user = "t8-" & Guid.NewGuid.ToString("N"), group = user & "-group"

        ' Without SESSIONKEY the request is refused with a message, under status 1.
        Assert.Equal("1:The supplied session key is not valid.", Say("SecurityGetUserList?"))
        ' NONPERSISTENT=1 opens a session without credentials.
        Dim open = Say("StartSession?NONPERSISTENT=1")
        Assert.StartsWith("1:VALID:", open)
        ' "1:VALID:" is 8 characters, so Substring(8) leaves just the key.
        Dim key = "SESSIONKEY=" & open.Substring(8)

        Assert.Equal("1:Success", Say("SecurityCreateUser?" & key & "&USERNAME=" & user & "&ISADMIN=True&PASSWORD=" & password))
        Assert.StartsWith("1:VALID:", Say("StartSession?USERNAME=" & user & "&PASSWORD=" & password))
        ' A wrong password also answers with status 1; only the text says INVALID.
        Assert.Equal("1:INVALID: Session can not be started, username or password are incorrect.",
                     Say("StartSession?USERNAME=" & user & "&PASSWORD=" & encrypted("wrong")))

        Assert.Equal("1:Success", Say("SecurityCreateNewGroup?" & key & "&GROUPNAME=" & group))
        Assert.Equal("1:Success", Say("SecurityAddUserToGroup?" & key & "&USERNAME=" & user & "&GROUPNAME=" & group))
        Assert.Equal({group}, Obj(Of List(Of String))("SecurityGetGroupsForUser?" & key & "&USERNAME=" & user))
        Assert.Equal("1:Success", Say("SecurityUpdateGroupPermissions?" & key & "&GROUPNAME=" & group & "&PERMISSION=CanRunT8&ALLOWED=True"))
        ' A permission granted to a group shows in the permissions of its member.
        Assert.True(Obj(Of PermissionLevels)("SecurityGetPermissionsForUser?" & key & "&USERNAME=" & user).Permissions("CanRunT8"))
        Assert.Contains(user, Obj(Of List(Of DataservUser))("SecurityGetUserList?" & key).Select(Function(u) u.Name))

        Assert.Equal("1:Success", Say("SecurityRemoveGroup?" & key & "&GROUPNAME=" & group))
        Assert.Equal("1:Success", Say("SecurityRemoveUser?" & key & "&USERNAME=" & user))
        ' A second removal of the same user fails and names the user.
        Assert.Equal("1:Failed: user '" & user & "' does not exist.", Say("SecurityRemoveUser?" & key & "&USERNAME=" & user))
    End Sub

    <Fact>
    Public Sub MobileServiceModeRequestsAreConfirmedOnlyWhenThePlcEntersServiceMode()
        Const Answer = "1:MobileServiceModeResponse?"
        Assert.Equal(Answer & "State:Idle", Say("MobileServiceMode?Type=status"))
        Dim pending = Say("MobileServiceMode?Type=request")
        ' The answer is split on &: piece 1 is "Guid:<id>", so dropping the prefix leaves the id.
        Dim guid = pending.Split("&"c)(1).Substring("Guid:".Length)
        ' The QR code names the PLC (SamplePLC's address) and the session.
        Assert.StartsWith(Answer & "State:Pending&Guid:" & guid & "&QrPayload:127.0.0.1:" & guid & "&ExpiresAt:", pending)
        ' The pending state and its Guid persist between requests from this client.
        Assert.StartsWith(Answer & "State:Pending&Guid:" & guid, Say("MobileServiceMode?Type=status"))
        ' Another client (here from 127.0.0.2) is told the state, not the session it could act on.
        Using other As New Net.Sockets.TcpClient(New Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.2"), 0))
            other.Connect(Net.IPAddress.Loopback, modMainProgram.iListenPort)
            ' The request is written by hand over the bound socket.
            Dim status = Text.Encoding.ASCII.GetBytes("GET /MobileServiceMode?Type=status HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            other.GetStream.Write(status, 0, status.Length)
            ' ReadToEnd returns once the engine closes the connection.
            Dim otherAnswer = New StreamReader(other.GetStream).ReadToEnd
            ' The raw answer is unparsed XML, so & appears as &amp;.
            Assert.Contains("State:Pending&amp;Allowed:True&amp;ExpiresAt:", otherAnswer)
            Assert.DoesNotContain(guid, otherAnswer)
        End Using
        ' No HMI settings name a run-mode tag, so the PLC never reports service mode.
        Assert.Equal(Answer & "Allowed:False&PlcTransitionOk:False&State:Error&Error:PLC did not transition to service mode.",
                     Say("MobileServiceMode?Type=confirm&Guid=" & guid))
        ' A failed confirm puts the state back to Idle.
        Assert.Equal(Answer & "State:Idle", Say("MobileServiceMode?Type=status"))
        ' Without Type the request is refused with status 0.
        Assert.Equal("0:Missing required query parameter 'Type'.", Say("MobileServiceMode?"))
    End Sub

    <Fact>
    Public Sub ARequestNamingNoHandlerGetsABadCommandAnswer()
        ' Parsed here rather than through Ask, which keeps only three values and not
        ' OriginalRequest.
        Dim answer = XDocument.Parse(_engine.Send("NoSuchCommand?A=1"))
        ' The ... axis finds each element at any depth in the answer.
        Assert.Equal("0", answer...<ResponseStatus>.Value)
        ' OriginalRequest echoes the request line's method and path.
        Assert.Equal("GET /NoSuchCommand?A=1", answer...<OriginalRequest>.Value)
        Assert.Equal("Unrecognized command 'NoSuchCommand'", answer...<ObjectData>.Value)
    End Sub

End Class
