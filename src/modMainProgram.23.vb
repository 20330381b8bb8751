' Bridges circuit processing to printing and tag I/O. ProcessPrintLinks checks each circuit print
' link's conditions with ConditionsTrue. For each link that passes, it resolves the named link,
' layout and mapping from the shared collections and fills the layout variables from the mapping
' sources. It then stores the result through SavePrintedItemToDB and prints unless the link is
' save-only. The WriteSpecificTag overloads and WriteListOfTagsToPLC route tag values to the
' object parsed from the tag group's GroupSource: the Hypot writer, the in-memory tag, a PLC, a
' Gbip device, a flowmeter coil or register, or a Modbus register.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports DataservAutoDiscovery
Imports DataservCycle
Imports AlveZa.[Global]
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Communications.Client
Imports AlveZa.Components.Tags
Imports DataservData
Imports DataservGraphics
Imports DataservPlugin
Imports DataservSecurity
Imports DataservTranslation

Partial Public Module modMainProgram

    ''' <summary>
    ''' Exposes the AllDataservPrintMappings collection under this name, returning that same
    ''' collection instance; ProcessPrintLinks looks mappings up in it by the name a print link
    ''' gives.
    ''' </summary>
    Public ReadOnly Property AllBeltadorPrintMappings As DataservGraphics.DataservPrintMapping_Collection
        Get
            Return AllDataservPrintMappings
        End Get
    End Property
    ''' <summary>
    ''' Same alias pattern for the layout collection; layouts are looked up by the print link's
    ''' Layout name.
    ''' </summary>
    Public ReadOnly Property AllBeltadorPrintLayouts As DataservGraphics.DataservPrintLayout_Collection
        Get
            Return AllDataservPrintLayouts
        End Get
    End Property
    ''' <summary>
    ''' Same alias pattern for the print link collection; ProcessPrintLinks and ConditionsTrue look
    ''' links up by CircuitPrintLink.PrintLinkName.
    ''' </summary>
    Public ReadOnly Property AllBeltadorPrintLinks As DataservGraphics.DataservPrintLink_Collection
        Get
            Return AllDataservPrintLinks
        End Get
    End Property

    ''' <summary>
    ''' Process the associated print link for the provided object.
    ''' </summary>
    Public Sub ProcessPrintLinks(ByVal ThisCircuit As Circuit)

        ' Links are handled in the circuit's order, and each passing link produces its own saved
        ' record and print job.
        For Each tPrintLink As CircuitPrintLink In ThisCircuit.PrintLinks

            ' ConditionsTrue treats a link with an empty Conditions list as passing.
            If ConditionsTrue(tPrintLink) Then
                ' A name missing from any of the three lookups is logged and only that link is
                ' skipped; the other links still run.
                Dim myPrintLink As DataservPrintLink = Functions.Clone(AllBeltadorPrintLinks(tPrintLink.PrintLinkName))
                If myPrintLink Is Nothing Then
                    AllBeltadorLog.AddLogItem("Print Link '" & tPrintLink.PrintLinkName & "' not found, validate print configuration", LogItem.DataservEvents.LoadPrintLayoutsFailed, LogLevel.Error)
                    Continue For
                End If

                Dim myPrintLayout As DataservPrintLayout = Functions.Clone(AllBeltadorPrintLayouts(myPrintLink.Layout))
                If myPrintLayout Is Nothing Then
                    AllBeltadorLog.AddLogItem("Print Layout '" & myPrintLink.Layout & "' not found, validate print configuration", LogItem.DataservEvents.LoadPrintLayoutsFailed, LogLevel.Error)
                    Continue For
                End If

                Dim dsePM As DataservPrintMapping = Functions.Clone(AllBeltadorPrintMappings(myPrintLink.Mapping))
                If dsePM Is Nothing Then
                    AllBeltadorLog.AddLogItem("Print Mapping '" & myPrintLink.Mapping & "' not found, validate print configuration", LogItem.DataservEvents.LoadPrintLayoutsFailed, LogLevel.Error)
                    Continue For
                End If

                ' Each layout variable is filled from the mapping field with the same name, so
                ' every layout variable needs a matching mapping field. If the lookup or the parse
                ' throws, the catch rethrows, which stops this link and every link after it.
                For Each tPrintVar As DataservPrintVariable In myPrintLayout.Variables
                    Try
                        Dim source As String = dsePM.Fields(tPrintVar.Name).Source

                        AllBeltadorLog.AddLogItem("Processing print variable: '" & tPrintVar.Name & "' with source '" & dsePM.Fields(tPrintVar.Name).Source & "'", LogItem.DataservEvents.LoadPrintMappingsAttempted, LogLevel.Info)
                        ' ParseInserts expands the inserts in the source text first, and the
                        ' result is then evaluated by Parse. Parse can return a scan item, a tag
                        ' or plain text, which the branches below reduce to a string.
                        Dim obj As Object = RegularExpression.Parse(RegularExpression.ParseInserts(dsePM.Fields(tPrintVar.Name).Source), Nothing)

                        If TypeOf (obj) Is ScanItem Then
                            tPrintVar.Value = CType(obj, ScanItem).Value
                        ElseIf TypeOf (obj) Is Components.Tags.Tag Then
                            tPrintVar.Value = CType(obj, Components.Tags.Tag).Value.ToString
                        ElseIf TypeOf (obj) Is String Then
                            tPrintVar.Value = obj.ToString
                        Else
                            ' Types outside the three expected ones are logged with their class
                            ' name and stored using ToString.
                            AllBeltadorLog.AddLogItem("Class of " & obj.GetType.ToString, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                            tPrintVar.Value = obj.ToString
                        End If
                        AllBeltadorLog.AddLogItem("Print variable: '" & tPrintVar.Name & "' assigned value of '" & tPrintVar.Value & "'", LogItem.DataservEvents.LoadPrintMappingsSucceeded, LogLevel.Info)
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem($"Print variable: '{tPrintVar.Name}' failed.", LogItem.DataservEvents.LoadPrintMappingsFailed, LogLevel.Info)
                        Throw ex
                    End Try
                Next

                'Print the link.
                Try
                    'At elast save this to the DB.
                    SavePrintedItemToDB(New DatabasePrintedItem(myPrintLink, myPrintLayout, dsePM), "Circuit", ThisCircuit.CircuitID)

                    'If necessary print.
                    If myPrintLink.Printer <> "DSESaveOnly" Then
                        Dim pm As New DataservPrintManager(myPrintLink, myPrintLayout, dsePM)
                        pm.Print()
                    End If
                Catch ex As Exception
                    ' Reports which of the objects are Nothing, then rethrows, so a failed save or
                    ' print also ends processing of the remaining links.
                    AllBeltadorLog.AddLogItem($"Print mapping save failed: Null check; myPrintLinke:{myPrintLink Is Nothing} myPrintLayout:{myPrintLayout Is Nothing} myPrintLinke:{dsePM Is Nothing} ThisCircuit:{ThisCircuit Is Nothing}", LogItem.DataservEvents.LoadPrintMappingsFailed, LogLevel.Info)
                    Throw ex
                End Try

            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the serialized, compressed item as Base64 text with the current database date, the
    ''' source kind and its ID. Failure is detected only through QuickQuery returning Nothing; it is
    ''' logged and no exception reaches the caller.
    ''' </summary>
    Private Sub SavePrintedItemToDB(piItem As DatabasePrintedItem, sType As String, iThisID As Integer)
        ' Base64 output uses only letters, digits, '+', '/' and '=', so it contains no single
        ' quote that could end the SQL literal.
        Dim sData As String = Convert.ToBase64String(Functions.Compress(Functions.SerializeToMemoryStream(piItem), False))
        ' Single quotes in sType are doubled, so a value like "O'Brien" becomes 'O''Brien' inside
        ' the literal; the ID is an Integer and goes in as digits.
        Dim sSQL As String = "INSERT INTO PrintedItem (PrintedDate,Source,Source_ID,SourceData) " & _
                " VALUES (GetDate(),'" & Replace(sType, "'", "''") & "'," & iThisID.ToString & ",'" & sData & "') " & _
                " SELECT @@IDENTITY"

        Dim ds As DataSet = BeltadorSystemDatabase.QuickQuery(sSQL)
        If ds Is Nothing Then
            AllBeltadorLog.AddLogItem("Failed to save Printed Item of type '" & sType & "', ID=" & iThisID.ToString & ".", LogItem.DataservEvents.PrintItemSaveFailed, LogLevel.Info)
        End If
    End Sub

    ''' <summary>
    ''' Check to see if all of the provided conditions are true.
    ''' </summary>
    ''' <param name="obj">The object to check the conditions of.</param>
    ''' <returns>Boolean of whether or not the provided conditions are true.</returns>
    Private Function ConditionsTrue(ByVal obj As Object) As Object
        ' Conditions are combined as OR across list entries and AND within each entry. For
        ' example, ["A AND B", "C"] with A true, B false and C true fails the first entry and
        ' passes on the second.
        Dim bReturnValue As Boolean = False

        Dim myConditions As List(Of String)

        ' Only CircuitPrintLink and CircuitFileTemplate supply Conditions; any other type throws,
        ' and a Nothing argument fails at obj.GetType.
        If TypeOf (obj) Is CircuitPrintLink Then
            myConditions = CType(obj, CircuitPrintLink).Conditions
        ElseIf TypeOf (obj) Is CircuitFileTemplate Then
            myConditions = CType(obj, CircuitFileTemplate).Conditions
        Else
            Throw New NotImplementedException("Conditions for objecty type '" & obj.GetType.ToString & "' have not been implemented.")
        End If

        If myConditions.Count = 0 Then
            'If there are no conditions then there is nothing to mark as false.
            bReturnValue = True
        Else

            Dim aThisConditionAND() As String = Nothing
            Dim bThisConditionTrue As Boolean = False

            For i As Integer = 0 To myConditions.Count - 1

                bThisConditionTrue = True 'If one and statement fails this is set to false.
                ' Split cuts on the exact text " AND " with spaces, so lowercase "and" or an AND
                ' without surrounding spaces stays part of one test.
                aThisConditionAND = Split(myConditions(i), " AND ")

                For t As Integer = 0 To aThisConditionAND.Length - 1
                    Dim sThisTest As String = aThisConditionAND(t)

                    'If we link to a print link parse it for red keys.
                    If TypeOf (obj) Is CircuitPrintLink Then
                        ' The named print link is fetched again for every AND test so
                        ' ParsePrintConditionInserts can replace that link's inserts in the test
                        ' text.
                        Dim LinkedLink As DataservPrintLink = AllBeltadorPrintLinks(CType(obj, CircuitPrintLink).PrintLinkName)
                        sThisTest = ParsePrintConditionInserts(aThisConditionAND(t), LinkedLink)
                    End If

                    ' Each test is wrapped in an IIF so the parser returns a literal True or False
                    ' string, which CBool then converts.
                    Dim sThisCondition As String = "IIF(" & sThisTest & ",LITERAL::True,LITERAL::False)"
                    Dim bReply As String = RegularExpression.Parse(sThisCondition, False)
                    ' A Nothing reply ends the whole evaluation as False at once, even if a later
                    ' OR entry would have passed.
                    If bReply Is Nothing Then
                        AllBeltadorLog.AddLogItem("Print Conditions Error: '" & sThisCondition & "' returned nothing.", LogItem.DataservEvents.PrintConfigurationError, LogLevel.Info)
                        Return False
                    End If
                    If Not CBool(bReply) Then
                        bThisConditionTrue = False
                        ' The first false test stops checking the rest of this entry's AND tests.
                        Exit For
                    End If
                Next t

                If bThisConditionTrue Then
                    'The current and statement has evaluated as true, we are done.
                    bReturnValue = True
                    ' The first entry whose tests all pass makes the result True, and later
                    ' entries are not evaluated.
                    Exit For
                Else
                    'This condition is false keep checking.
                End If

            Next

        End If

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Parses the tag expression, takes a copy through Functions.Clone and assigns the text value.
    ''' If the assignment raises InvalidCastException, the failure is logged and the write still
    ''' goes ahead with whatever value the tag already held.
    ''' </summary>
    Public Function WriteSpecificTag(sTag As String, sValue As String) As Integer
        Dim thisTag As Components.Tags.Tag = Nothing
        thisTag = Functions.Clone(RegularExpression.Parse(sTag, Nothing))

        Try
            thisTag.Value = sValue
        Catch ex As System.InvalidCastException
            AllBeltadorLog.AddLogItem("Failed to write value '" & sValue & "' to tag '" & sTag & "'", LogItem.DataservEvents.PLCWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return WriteSpecificTag(thisTag)
    End Function

    ''' <summary>Writes a single specific tag value to the PLC.</summary>
    ''' <param name="tag">The <see cref="AlveZa.Components.Tags.Tag">Tag</see> to write.</param>
    Public Function WriteSpecificTag(ByVal tag As AlveZa.Components.Tags.Tag) As Integer

        ' The return value stays 0 unless the PLC or Gbip branch sets it from the device's own
        ' result.
        Dim igRet As Integer = 0
        Dim PLColl As New BeltadorPLC.PLCCollection
        Dim tgc As New AlveZa.Components.Tags.TagGroupCollection
        Dim tg As AlveZa.Components.Tags.TagGroup = Nothing

        'Get the source that provided this tag.
        Dim tgRef As AlveZa.Components.Tags.TagGroup = AllBeltadorTaglist.TagGroups(tag.GroupName)

        'Determine the source type.
        Dim oSource As Object = RegularExpression.Parse(tgRef.GroupSource, Nothing)

        'Handle HYPOT tag writes.
        If Hypot IsNot Nothing Then
            If tag IsNot Nothing Then
                ' This check ignores case. The write through Hypot does not prevent the If chain
                ' below from also handling the tag according to oSource.
                If tag.GroupName.ToUpper = "HYPOT" Then

                    'Write the tag to hypot.
                    Hypot.WriteTag(tag)
                    AllBeltadorLog.AddLogItem("Writing Tag " & tag.FullName, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                    'Assume all went well.
                    igRet = 0
                End If
            End If
        End If

        ' Writes straight to the live tag that Parse resolves from the tag's full name, with no
        ' device involved.
        If tag.GroupName = "DATASERVTAGS" Then
            Dim odst As Object = RegularExpression.Parse(tag.FullName, Nothing)
            If TypeOf (odst) Is AlveZa.Components.Tags.Tag Then
                CType(odst, AlveZa.Components.Tags.Tag).Value = tag.Value
            End If

        ElseIf TypeOf (oSource) Is BeltadorPLC.PLC Then
            Dim myPLC As BeltadorPLC.PLC = oSource
            PLColl.Add(myPLC)
            ' Wraps the single tag in a temporary group named "Temp" plus the PLC name, with
            ' source "PLC::" plus that name, so the PLC's group write can carry it.
            Dim idx As Integer = tgc.Add(New AlveZa.Components.Tags.TagGroup("Temp" & myPLC.Name, "PLC::" & myPLC.Name, 0L, ""))

            tg = tgc.Item(idx)
            tg.Tags.Add(tag)
            igRet = PLColl(0).SetTagGroup(tgc(0))

        ElseIf TypeOf (oSource) Is BeltadorPLC.Device.AbstractGbipDevice Then
            Dim device As BeltadorPLC.Device.AbstractGbipDevice = CType(oSource, BeltadorPLC.Device.AbstractGbipDevice)
            igRet = device.WriteTag(tag)

            'Lets not just assume we get a coil/register we may after some parsing.
        ElseIf TypeOf (oSource) Is BeltadorPLC.Transport.Flowmeter Then

            'Get the flowmeter being addressed.
            Dim myFLM As BeltadorPLC.Transport.Flowmeter = CType(oSource, BeltadorPLC.Transport.Flowmeter)

            'Get the tag name with its fleemeters prefix removed.
            Dim sTag As String = Replace(tag.Name, myFLM.TagPrefix, "").ToUpper

            'Attempt to locate the same register and coil.
            Dim myCoil As BeltadorPLC.Transport.FlowmeterCoil = Nothing
            Dim myReg As BeltadorPLC.Transport.FlowmeterRegister = Nothing

            For Each fmCoil As BeltadorPLC.Transport.FlowmeterCoil In myFLM.Coils
                If fmCoil.Display.ToUpper = sTag Then
                    myCoil = fmCoil
                    Exit For
                End If
            Next

            For Each fmReg As BeltadorPLC.Transport.FlowmeterRegister In myFLM.Registers
                If fmReg.Display.ToUpper = sTag Then
                    myReg = fmReg
                    Exit For
                End If
            Next

            'Find out if we found where the tag is being sourced from.
            If Not myCoil Is Nothing Then
                ' The loop polls AwatingWrite with no delay or timeout, so the thread is held
                ' until the pending write clears, and a new write is queued only after that.
                Do While myCoil.AwatingWrite
                    'SPIN WHILE WE WAIT TO SEE IF THE COIL IS PENDING.
                Loop
                myCoil.QueueWrite(CBool(tag.Value))
            End If
            If Not myReg Is Nothing Then
                Do While myReg.AwatingWrite
                    'SPIN WHILE WE WAIT TO SEE IF THE REGISTER IS PENDING.
                Loop
                myReg.QueueWrite(tag.Value)
            End If

        ElseIf TypeOf (oSource) Is BeltadorPLC.Transport.Modbus.ModbusDevice Then
            Dim oMbdev As BeltadorPLC.Transport.Modbus.ModbusDevice = CType(oSource, BeltadorPLC.Transport.Modbus.ModbusDevice)
            ' Unlike the flowmeter branch, the prefix is removed without changing case, and a name
            ' with no matching register is skipped silently.
            Dim sTag As String = Replace(tag.Name, oMbdev.Prefix, "")
            Dim oMbdevReg As BeltadorPLC.Transport.Modbus.ModbusRegister = oMbdev.GetRegister(sTag)
            If Not oMbdevReg Is Nothing Then
                oMbdevReg.Write(oMbdev.Connection, tag.Value)
            End If
        ElseIf oSource Is Nothing Then
            ' When the group source does not parse to an object, this falls back to assigning the
            ' live tag as in DATASERVTAGS, and any failure is logged rather than thrown.
            Try
                Dim odst As Object = RegularExpression.Parse(tag.FullName, Nothing)
                If TypeOf (odst) Is AlveZa.Components.Tags.Tag Then
                    CType(odst, AlveZa.Components.Tags.Tag).Value = tag.Value
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem($"Could not write specific tag, source was nothing '{tag.FullName}'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End If

        Return igRet
    End Function

    ''' <summary>Reads a specific tag value from the PLC.</summary>
    Public Function ReadSpecificTag(ByVal Tag As AlveZa.Components.Tags.Tag) As AlveZa.Components.Tags.Tag

        ' Assumes the tag's group source parses to a PLC. The whole group is re-read, and the tag
        ' is then returned from the global tag list by full name, so the caller gets that
        ' refreshed instance rather than the one passed in.
        Dim tgc As AlveZa.Components.Tags.TagGroup = AllBeltadorTaglist.TagGroups(Tag.GroupName)

        Dim myPLC As BeltadorPLC.PLC = RegularExpression.Parse(tgc.GroupSource, Nothing)

        myPLC.ReadTagGroup(Tag.GroupName, False)

        Return AllBeltadorTaglist.Tag(Tag.FullName)

    End Function

    ''' <summary>
    ''' Routes every tag by the first tag's group only, so the list is expected to hold one group.
    ''' Any exception, including ArgumentOutOfRangeException from tags(0) on an empty list, makes
    ''' the method return 1 after logging.
    ''' </summary>
    Public Function WriteListOfTagsToPLC(tags As List(Of Components.Tags.Tag)) As Integer

        Dim igRet As Integer = 0

        Try
            Dim PLColl As New BeltadorPLC.PLCCollection
            Dim tgc As New AlveZa.Components.Tags.TagGroupCollection
            Dim tg As AlveZa.Components.Tags.TagGroup = Nothing

            'Get the source that provided this tag.
            Dim tgRef As AlveZa.Components.Tags.TagGroup = AllBeltadorTaglist.TagGroups(tags(0).GroupName)

            'Determine the source type.
            Dim oSource As Object = RegularExpression.Parse(tgRef.GroupSource, Nothing)

            'Handle HYPOT tag writes.
            If Hypot IsNot Nothing Then
                For Each tag In tags
                    ' Here the group name must equal "HYPOT" exactly, unlike the single-tag
                    ' overload, which ignores case.
                    If tag IsNot Nothing AndAlso tgRef.GroupName = "HYPOT" Then
                        'Write the tag to hypot.
                        Hypot.WriteTag(tag)
                        AllBeltadorLog.AddLogItem("Writing Tag " & tag.FullName, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                        'Assume all went well.
                        igRet = 0
                    End If
                Next
            End If

            ' The DATASERVTAGS check ignores case here, but the single-tag overload requires an
            ' exact match.
            If tgRef.GroupName.ToUpper = "DATASERVTAGS" Then
                For Each tag In tags
                    Dim odst As Object = RegularExpression.Parse(tag.FullName, Nothing)
                    If TypeOf (odst) Is AlveZa.Components.Tags.Tag Then
                        CType(odst, AlveZa.Components.Tags.Tag).Value = tag.Value
                    End If
                Next

            ElseIf TypeOf (oSource) Is BeltadorPLC.PLC Then
                Dim myPLC As BeltadorPLC.PLC = oSource
                PLColl.Add(myPLC)
                ' All tags go into one temporary group and reach the PLC in a single SetTagGroup
                ' call, so the result code covers the whole batch.
                Dim idx As Integer = tgc.Add(New AlveZa.Components.Tags.TagGroup("Temp" & myPLC.Name, "PLC::" & myPLC.Name, 0L, ""))

                tg = tgc.Item(idx)
                For Each tag In tags
                    tg.Tags.Add(tag)
                Next
                igRet = PLColl(0).SetTagGroup(tgc(0))

            ElseIf TypeOf (oSource) Is BeltadorPLC.Device.AbstractGbipDevice Then
                For Each tag In tags
                    Dim device As BeltadorPLC.Device.AbstractGbipDevice = CType(oSource, BeltadorPLC.Device.AbstractGbipDevice)
                    ' Each tag is written separately, and igRet keeps only the last tag's result.
                    igRet = device.WriteTag(tag)
                Next

            ElseIf TypeOf oSource Is BeltadorPLC.Transport.Flowmeter Then
                For Each tag In tags
                    'Get the flowmeter being addressed.
                    Dim myFLM As BeltadorPLC.Transport.Flowmeter = CType(oSource, BeltadorPLC.Transport.Flowmeter)

                    'Get the tag name with its fleemeters prefix removed.
                    Dim sTag As String = Replace(tag.Name, myFLM.TagPrefix, "").ToUpper

                    'Attempt to locate the same register and coil.
                    Dim myCoil As BeltadorPLC.Transport.FlowmeterCoil = Nothing
                    Dim myReg As BeltadorPLC.Transport.FlowmeterRegister = Nothing

                    For Each fmCoil As BeltadorPLC.Transport.FlowmeterCoil In myFLM.Coils
                        If fmCoil.Display.ToUpper = sTag Then
                            myCoil = fmCoil
                            Exit For
                        End If
                    Next

                    For Each fmReg As BeltadorPLC.Transport.FlowmeterRegister In myFLM.Registers
                        If fmReg.Display.ToUpper = sTag Then
                            myReg = fmReg
                            Exit For
                        End If
                    Next

                    'Find out if we found where the tag is being sourced from.
                    If Not myCoil Is Nothing Then
                        ' Same unbounded wait as the single-tag path, repeated once for each tag
                        ' in the list.
                        Do While myCoil.AwatingWrite
                            'SPIN WHILE WE WAIT TO SEE IF THE COIL IS PENDING.
                        Loop
                        myCoil.QueueWrite(CBool(tag.Value))
                    End If
                    If Not myReg Is Nothing Then
                        Do While myReg.AwatingWrite
                            'SPIN WHILE WE WAIT TO SEE IF THE REGISTER IS PENDING.
                        Loop
                        myReg.QueueWrite(tag.Value)
                    End If
                Next

            ElseIf TypeOf oSource Is BeltadorPLC.Transport.Modbus.ModbusDevice Then
                For Each tag In tags
                    Dim oMbdev As BeltadorPLC.Transport.Modbus.ModbusDevice = CType(oSource, BeltadorPLC.Transport.Modbus.ModbusDevice)
                    Dim sTag As String = Replace(tag.Name, oMbdev.Prefix, "")
                    Dim oMbdevReg As BeltadorPLC.Transport.Modbus.ModbusRegister = oMbdev.GetRegister(sTag)
                    If Not oMbdevReg Is Nothing Then
                        oMbdevReg.Write(oMbdev.Connection, tag.Value)
                    End If
                Next

            ElseIf oSource Is Nothing Then
                For Each tag In tags
                    Try
                        Dim odst As Object = RegularExpression.Parse(tag.FullName, Nothing)
                        If TypeOf (odst) Is AlveZa.Components.Tags.Tag Then
                            CType(odst, AlveZa.Components.Tags.Tag).Value = tag.Value
                        End If
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem($"Could not write specific tag, source was nothing '{tag.FullName}'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    End Try
                Next
            End If
        Catch ex As Exception
            igRet = 1
            AllBeltadorLog.AddLogItem("Failed to Write As Group.", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        Return igRet
    End Function

    Private Sub PreventSystemSleep()
        ' Passing ES_CONTINUOUS with ES_SYSTEM_REQUIRED asks Windows to keep the system from
        ' sleeping while this thread's execution state stays in effect.
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_SYSTEM_REQUIRED)
    End Sub

End Module
