' Fills the shared tag list with display tags for the running cycles. These are the last ten
' completion records per circuit from history tables, ten history slots per scan item, key
' component result tags, and refreshed flowmeter readings. Most tags live in the "SpecialStreams"
' group. Values are usually written through RegularExpression.Parse with a path of the form
' "TAGGROUP::<group>::TAG::<name>", so each tag must already be in the list when its value is set.
' Completion tags are looked up by full name and reused, while key component tags are deleted and
' rebuilt on each call.
Imports DataservData
Imports System.Collections.ObjectModel
Imports System.ServiceProcess
Imports DataservCycle
Imports AlveZa.Components.Graphics
Imports AlveZa.Components.Tags
Imports DataservImport
Imports DataservKeyComponent
Imports BeltadorManualOperations
Imports DataservOptionCodes
Imports DataservPLC
Imports DataservPLC.Transport
Imports DataservScheduledTasks
Imports DataservTranslation
Imports DataservWatchdog
Imports IPAddressUtility
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO

Partial Public Module modMainProgram

    ''' <summary>
    ''' A collection of references to scan items. It cannot be added to. It is just a list of pointers to other collections
    ''' </summary>
    Public ReadOnly Property AllBeltadorScanItems_Reference As DataservCycle.ScanItemCollection
        Get
            ' Hands back the same shared AllDataservScanItems_Reference collection on every read,
            ' so callers see whatever that collection holds at the time.
            Return AllDataservScanItems_Reference
        End Get
    End Property

    ''' <summary>
    ''' For every cycle, circuit and output mapping whose destination table has a code field, reads
    ''' the ten newest history rows and publishes each row as tags numbered 1 to 10. Each slot gets
    ''' a numeric code, lookup text, fore and back colours, serial and model, plus a circuit number
    ''' when the table has one. Slots with no usable row get placeholder values, so all ten slots
    ''' exist even when the table holds fewer rows.
    ''' </summary>
    Private Sub AddCompletionStatusTagsToTaglist()
        AllBeltadorLog.AddLogItem("Adding Completion Status Tags", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Dim grp1 As TagGroup = AllBeltadorTaglist.TagGroups("SpecialStreams")
        ' Without the SpecialStreams group nothing is built and the closing checkpoint is not
        ' logged.
        If grp1 Is Nothing Then Exit Sub
        For Each c1 As Cycle In AllBeltadorCycles
            For Each circ1 As Circuit In c1.Circuits
                For Each oM1 As DataservData.OutputMapping In circ1.OutputMappings
                    ' A mapping with no destination table is logged and skipped; the other
                    ' mappings are still processed.
                    If oM1.DestinationTable Is Nothing Then
                        AllBeltadorLog.AddLogItem("OutputMapping '" & oM1.Name & "' from Circuit '" & circ1.Name & "'.", LogItem.DataservEvents.OutputMappingMalformed, LogLevel.Info)
                    Else
                        If oM1.DestinationTable.CodeField <> "" Then
                            Dim dT1 As DataservData.Table = oM1.DestinationTable
                            ' The lookup list is found by a key built from the table and code
                            ' field names, e.g. "TABLE::Hist::FIELD::Code", and turns a stored
                            ' code into display text and colours.
                            Dim lck1 As LookupList = GetLookupStateForField("TABLE::" & dT1.Name & "::FIELD::" & dT1.CodeField)
                            Dim err As String = ""
                            ' The conditions are short-circuited, so CanConnect runs only when a
                            ' lookup list and a database exist. The err string passed to it is
                            ' what the else branch logs when the connection fails.
                            If lck1 IsNot Nothing AndAlso dT1.Database IsNot Nothing AndAlso dT1.Database.CanConnect(err) Then
                                Dim raw_data As DataSet = Nothing
                                Try
                                    ' Asks for CircuitNumber only when the table configuration
                                    ' lists that field, so the query does not name a column the
                                    ' table may lack.
                                    Dim hasCircuitNumber As Boolean = dT1.Fields.Cast(Of DataservData.Field).FirstOrDefault(Function(field) field.Name = "CircuitNumber") IsNot Nothing
                                    Dim optionalCircuitNumber = IIf(hasCircuitNumber, ",[CircuitNumber]", "")

                                    ' Column order matters because rows are later read by index: 0
                                    ' is serial, 1 is code, 2 is model, and 3 is the optional
                                    ' CircuitNumber. With fields Serial, Code, Model, table Hist
                                    ' and date field Stamp, this runs SELECT TOP 10
                                    ' [Serial],[Code],[Model] from dbo.Hist ORDER BY [Stamp] DESC.
                                    raw_data = dT1.Database.QuickQuery(String.Format("SELECT TOP 10 [{0}],[{1}],[{2}]{3} from dbo.{4}" & vbCrLf & "                                             ORDER BY [{5}] DESC",
                                                                                     dT1.SerialField, dT1.CodeField, dT1.ModelField, optionalCircuitNumber, dT1.DatabaseName, dT1.DateField))

                                    ' A missing CircuitNumber column is only an informational log
                                    ' entry; the other tags are still built without it.
                                    If Not hasCircuitNumber Then
                                        AllBeltadorLog.AddLogItem(String.Format("Column 'CircuitNumber' (Single) not present in Table: {0}", dT1.Name), LogItem.DataservEvents.ListenerStartAttempted, LogLevel.Info)
                                    End If
                                Catch ex As Exception
                                    ' On a query failure raw_data stays Nothing, so the check
                                    ' below skips this mapping instead of stopping the whole
                                    ' method.
                                    AllBeltadorLog.AddLogItem("LastTen could not generate.", LogItem.DataservEvents.OutputMappingMalformed, ex.Message, ex.StackTrace, LogLevel.Error)
                                End Try

                                ' Continue For moves on to the next output mapping of the same
                                ' circuit.
                                If raw_data Is Nothing OrElse raw_data.Tables.Count = 0 Then Continue For
                                Dim Cont As Boolean = True
                                ' Always walks slots 1 to 10 whatever the row count, so slots
                                ' beyond the returned rows are overwritten with placeholders
                                ' rather than keeping older values.
                                For Sequence As Integer = 1 To 10
                                    ' A slot is usable only if its row exists and serial, code and
                                    ' model are all non-null. If 3 rows come back, Sequence 4 to
                                    ' 10 gives Cont False and those slots show 0, "N/A", black on
                                    ' light grey.
                                    Cont = (Sequence - 1 < raw_data.Tables(0).Rows.Count)
                                    If Cont AndAlso
                                        IsDBNull(raw_data.Tables(0).Rows(Sequence - 1)(0)) = False AndAlso
                                        IsDBNull(raw_data.Tables(0).Rows(Sequence - 1)(1)) = False Then
                                    Else
                                        Cont = False
                                    End If
                                    If Cont AndAlso IsDBNull(raw_data.Tables(0).Rows(Sequence - 1)(2)) = True Then
                                        Cont = False
                                    End If

                                    ' The lookup state is resolved only for usable rows. For the
                                    ' others lvl1 stays Nothing, and the If(Cont, ...) expressions
                                    ' below never touch it.
                                    Dim lvl1 As LookupState = If(Not Cont, Nothing, lck1.CurrentState(raw_data.Tables(0).Rows(Sequence - 1)(1)))
                                    ' Serial Code
                                    Dim _Stmp As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".Numeric_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.Int, -1)
                                    ' The same find-or-create pattern repeats for every slot tag.
                                    ' An existing tag with this full name is reused so repeated
                                    ' runs update its value, and a new one is first registered in
                                    ' the group named by its GroupName.
                                    If AllBeltadorTaglist.Tag(_Stmp.FullName) Is Nothing Then
                                        If AllBeltadorTaglist.TagGroups(_Stmp.GroupName) IsNot Nothing Then
                                            AllBeltadorTaglist.TagGroups(_Stmp.GroupName).Tags.Add(_Stmp)
                                        End If
                                    Else
                                        _Stmp = AllBeltadorTaglist.Tag(_Stmp.FullName)
                                    End If
                                    ' The raw code value from column 1 goes into the numeric tag,
                                    ' with 0 as the placeholder.
                                    _Stmp.Value = If(Cont, raw_data.Tables(0).Rows(Sequence - 1)(1), 0)
                                    grp1.Tags.Add(_Stmp)
                                    ' BaseText
                                    Dim _Text As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".Text_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.STR, -1)
                                    If AllBeltadorTaglist.Tag(_Text.FullName) Is Nothing Then
                                        If AllBeltadorTaglist.TagGroups(_Text.GroupName) IsNot Nothing Then
                                            AllBeltadorTaglist.TagGroups(_Text.GroupName).Tags.Add(_Text)
                                        End If
                                    Else
                                        _Text = AllBeltadorTaglist.Tag(_Text.FullName)
                                    End If
                                    ' The display text comes from the lookup state that matches
                                    ' the row's code.
                                    _Text.Value = If(Cont, lvl1.BaseText, "N/A")
                                    grp1.Tags.Add(_Text)
                                    ' ForeColor
                                    Dim _FC As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".ForeColor_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.Raw, -1)
                                    If AllBeltadorTaglist.Tag(_FC.FullName) Is Nothing Then
                                        If AllBeltadorTaglist.TagGroups(_FC.GroupName) IsNot Nothing Then
                                            AllBeltadorTaglist.TagGroups(_FC.GroupName).Tags.Add(_FC)
                                        End If
                                    Else
                                        _FC = AllBeltadorTaglist.Tag(_FC.FullName)
                                    End If
                                    ' The default foreground is black when the slot has no usable
                                    ' row.
                                    _FC.Value = If(Cont, lvl1.ForegroundColor, Color.Black)
                                    grp1.Tags.Add(_FC)
                                    ' BackColor
                                    Dim _BC As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".BackColor_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.Raw, -1)
                                    If AllBeltadorTaglist.Tag(_BC.FullName) Is Nothing Then
                                        If AllBeltadorTaglist.TagGroups(_BC.GroupName) IsNot Nothing Then
                                            AllBeltadorTaglist.TagGroups(_BC.GroupName).Tags.Add(_BC)
                                        End If
                                    Else
                                        _BC = AllBeltadorTaglist.Tag(_BC.FullName)
                                    End If
                                    ' The default background is an opaque light grey given as ARGB
                                    ' 255, 236, 240, 241.
                                    _BC.Value = If(Cont, lvl1.BackgroundColor, Color.FromArgb(255, 236, 240, 241))
                                    grp1.Tags.Add(_BC)
                                    ' Serial
                                    Dim _Se As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".Serial_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.STR, -1)
                                    If AllBeltadorTaglist.Tag(_Se.FullName) Is Nothing Then
                                        If AllBeltadorTaglist.TagGroups(_Se.GroupName) IsNot Nothing Then
                                            AllBeltadorTaglist.TagGroups(_Se.GroupName).Tags.Add(_Se)
                                        End If
                                    Else
                                        _Se = AllBeltadorTaglist.Tag(_Se.FullName)
                                    End If
                                    ' The serial from column 0 is stored as text.
                                    _Se.Value = If(Cont, raw_data.Tables(0).Rows(Sequence - 1)(0).ToString, "N/A")
                                    grp1.Tags.Add(_Se)
                                    ' Model
                                    Dim _Mo As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".Model_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.STR, -1)
                                    If AllBeltadorTaglist.Tag(_Mo.FullName) Is Nothing Then
                                        If AllBeltadorTaglist.TagGroups(_Mo.GroupName) IsNot Nothing Then
                                            AllBeltadorTaglist.TagGroups(_Mo.GroupName).Tags.Add(_Mo)
                                        End If
                                    Else
                                        _Mo = AllBeltadorTaglist.Tag(_Mo.FullName)
                                    End If
                                    _Mo.Value = If(Cont, raw_data.Tables(0).Rows(Sequence - 1)(2).ToString, "N/A")
                                    grp1.Tags.Add(_Mo)

                                    ' CircuitNumber
                                    If raw_data.Tables(0).Columns.Contains("CircuitNumber") Then
                                        Dim _Ci As New Tag("RunningCircuit." & circ1.Name & ".CompletionCode." & dT1.Name & ".CircuitNumber_" & Sequence.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.STR, -1)
                                        If AllBeltadorTaglist.Tag(_Ci.FullName) Is Nothing Then
                                            If AllBeltadorTaglist.TagGroups(_Ci.GroupName) IsNot Nothing Then
                                                AllBeltadorTaglist.TagGroups(_Ci.GroupName).Tags.Add(_Ci)
                                            End If
                                        Else
                                            _Ci = AllBeltadorTaglist.Tag(_Ci.FullName)
                                        End If
                                        ' CircuitNumber is not part of the Cont test, so a null in
                                        ' that column alone gives "N/A" here while the other tags
                                        ' of the slot keep real values.
                                        _Ci.Value = If(Cont AndAlso Not IsDBNull(raw_data.Tables(0).Rows(Sequence - 1)("CircuitNumber")), raw_data.Tables(0).Rows(Sequence - 1)("CircuitNumber").ToString(), "N/A")
                                        grp1.Tags.Add(_Ci)
                                    End If
                                Next
                            Else
                                ' Explains which precondition failed: no lookup list for the code
                                ' field, or no reachable database.
                                If lck1 Is Nothing Then
                                    If String.IsNullOrEmpty(dT1.CodeField) Then
                                        AllBeltadorLog.AddLogItem(String.Format("Could not add cycle completion tags. History Table '{0}' does not have a configured Code Field.", dT1.Name), LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
                                    Else
                                        AllBeltadorLog.AddLogItem(String.Format("Could not add cycle completion tags. History Table '{0}' Code field is not mapped to an IDLookup list.", dT1.Name), LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
                                    End If
                                Else
                                    ' Logs the message that CanConnect placed in err.
                                    AllBeltadorLog.AddLogItem(String.Format("Could not add cycle completion tags. Database connection cannot be established. Message: `{0}`.", err), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next
        AllBeltadorLog.AddLogItem("Done Adding Completion Status Tags", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
    End Sub
    ''' <summary>
    ''' For each cycle and scan item, creates ten Special tags and sets each to "N/A". For cycle C1
    ''' and item Temp the names run from RunningCycle.C1.SCANITEM.Temp_1 to Temp_10. Unlike the
    ''' completion tags, nothing checks for an existing tag of the same name before adding.
    ''' </summary>
    Private Sub AddScanItemHistoryTagstoTaglist()
        Dim grp1 As TagGroup = AllBeltadorTaglist.TagGroups("SpecialStreams")
        If grp1 IsNot Nothing Then
            For Each c1 As Cycle In AllBeltadorCycles
                For Each si1 As ScanItem In AllBeltadorScanItems_Reference
                    For i As Integer = 1 To 10
                        grp1.Tags.Add(New Tag("RunningCycle." & c1.Name & ".SCANITEM." & si1.Name & "_" & i.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.Special, -1))
                        ' The value is set through the parsed path, so the tag just added must be
                        ' resolvable there; otherwise the CType or the property access throws.
                        CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCycle." & c1.Name & ".SCANITEM." & si1.Name & "_" & i.ToString, Nothing), Tag).Value = "N/A"
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Has an event handler signature, with sender taken as the FlowmeterCollection that changed.
    ''' It copies each register's display value and each coil's and input's value into the tag in
    ''' the group named by the flowmeter's Display, with a name made of TagPrefix plus the item's
    ''' Display.
    ''' </summary>
    Private Sub AddFlowMeterTags(sender As Object, e As EventArgs)
        Try
            Dim newList As FlowmeterCollection = sender
            For Each fm1 As Flowmeter In newList
                For Each r1 As FlowmeterRegister In fm1.Registers
                    ' A tag that does not resolve makes this line throw, and the catch below then
                    ' abandons all remaining flowmeters for this event.
                    CType(RegularExpression.Parse("TAGGROUP::" & fm1.Display & "::TAG::" & fm1.TagPrefix & r1.Display, Nothing), Tag).Value = r1.DisplayValue
                Next
                For Each r1 As FlowmeterCoil In fm1.Coils
                    CType(RegularExpression.Parse("TAGGROUP::" & fm1.Display & "::TAG::" & fm1.TagPrefix & r1.Display, Nothing), Tag).Value = r1.Value
                Next
                For Each r1 As FlowmeterInput In fm1.Inputs
                    CType(RegularExpression.Parse("TAGGROUP::" & fm1.Display & "::TAG::" & fm1.TagPrefix & r1.Display, Nothing), Tag).Value = r1.Value
                Next
                ' Totalizer Unit is computed by the expression engine from the Mass Flow Unit tag.
                ' LEFT cuts the text at the position INDEXOF reports for the literal "/", so a
                ' unit written as kg/min is cut at its slash.
                CType(RegularExpression.Parse("TAGGROUP::" & fm1.Display & "::TAG::" & fm1.TagPrefix & "Totalizer Unit", Nothing), Tag).Value = (RegularExpression.Parse("LEFT(TAGGROUP::" & fm1.Display & "::TAG::" & fm1.TagPrefix & "Mass Flow Unit,INDEXOF(TAGGROUP::" & fm1.Display & "::TAG::" & fm1.TagPrefix & "Mass Flow Unit,LITERAL::/))", Nothing))
            Next
        Catch ex As Exception
            ' Any failure is logged at Info level and swallowed, so the event source never sees
            ' the exception.
            AllBeltadorLog.AddLogItem("FlowmeterProblem", LogItem.DataservEvents.ModbusReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds all key component result tags in grp. For each circuit belonging to a cycle and
    ''' each key component model matching that circuit's recipe, it adds 3 summary tags and 10
    ''' numbered slots of 3 tags each, so 33 tags. For cycle A, circuit B and recipe R, one slot tag
    ''' is A_B_R_KeyComponentResult_3_BackgroundColor.
    ''' </summary>
    Public Sub CreateKeyComponentTags(grp As TagGroup)

        '1) Delete all pre-existing keycomponent result tags
        DeleteKeyComponentTags(grp)

        For Each cyc As Cycle In AllBeltadorCycles
            For Each cir As Circuit In cyc.Circuits
                If cir.Cycle = cyc.Name Then 'We need this check because circuit is shared between all cycles.... we only want circuits that are related to this specific cycle

                    '1)Retrieve a list of unique Key Component models
                    Dim UniqueKeyComponentRecipes As New List(Of String)

                    ' The recipe list is created anew per circuit, so duplicates are suppressed
                    ' only within one circuit. Two models with the same recipe produce one tag set
                    ' per matching circuit.
                    For Each KCModel As KeyComponentModel In AllBeltadorKeyComponentModels

                        'If this model is not unique, skip
                        If UniqueKeyComponentRecipes.Contains(KCModel.Recipe) = True Then Continue For

                        'If this KCModel is not one that our circuit requires, skip
                        If Replace(cir.Recipe, "RECIPE::", "") <> KCModel.Recipe Then
                            ' The circuit's recipe reference can carry a "RECIPE::" prefix, which
                            ' is stripped before comparing it with the model's bare recipe name.
                            Continue For
                        End If

                        'if we got this far, we are unique
                        UniqueKeyComponentRecipes.Add(KCModel.Recipe)

                        '2) Create the TAG for the Key Component Results (Foreground, Background, big STR)
                        grp.Tags.Add(New Tag(cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_ForegroundColor", "SpecialStreams", "N/A", Tag.Tag_Type.Raw, 0))
                        ' Summary tags start as black text on grey with "N/A", the same defaults
                        ' the ten slot tags receive below.
                        CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_ForegroundColor", Nothing), Tag).Value = Color.Black

                        grp.Tags.Add(New Tag(cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_BackgroundColor", "SpecialStreams", "N/A", Tag.Tag_Type.Raw, 0))
                        CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_BackgroundColor", Nothing), Tag).Value = Color.Gray

                        grp.Tags.Add(New Tag(cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult", "SpecialStreams", "N/A", Tag.Tag_Type.STR, 0))
                        CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult", Nothing), Tag).Value = "N/A"

                        '3) Create the 10 small tags for each KeyComponent Result
                        For ii As Integer = 1 To 10
                            ' Ten numbered result slots follow, each with its own foreground,
                            ' background and text tag.
                            grp.Tags.Add(New Tag(cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_" & ii.ToString & "_ForegroundColor", "SpecialStreams", "N/A", Tag.Tag_Type.Raw, 0))
                            CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_" & ii.ToString & "_ForegroundColor", Nothing), Tag).Value = Color.Black

                            grp.Tags.Add(New Tag(cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_" & ii.ToString & "_BackgroundColor", "SpecialStreams", "N/A", Tag.Tag_Type.Raw, 0))
                            CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_" & ii.ToString & "_BackgroundColor", Nothing), Tag).Value = Color.Gray

                            grp.Tags.Add(New Tag(cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_" & ii.ToString, "SpecialStreams", "N/A", Tag.Tag_Type.STR, 0))
                            CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::" & cyc.Name & "_" & cir.Name & "_" & KCModel.Recipe & "_KeyComponentResult_" & ii.ToString, Nothing), Tag).Value = "N/A"
                        Next
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Deletes tags by a name match instead of tracking what was created, so any tag in grp whose
    ''' name contains "KeyComponentResult" is removed, whichever method created it.
    ''' </summary>
    Private Sub DeleteKeyComponentTags(ByVal grp As TagGroup)
        'Delete all pre-existing keycomponent result tags
        For ii As Integer = grp.Tags.Values.Count - 1 To 0 Step -1
            ' The loop runs from the last index down, so a removal does not shift entries that
            ' have not been checked yet.
            If grp.Tags(ii).Name.Contains("KeyComponentResult") = True Then
                grp.Tags.Remove(grp.Tags(ii).Name)
            End If
        Next

    End Sub

End Module
