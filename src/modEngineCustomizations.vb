' Holds site-specific engine customizations, each of which runs only when its named entry in the
' customization handler is enabled and takes its settings from that entry's pipe- or
' bracket-delimited CustomData. One check looks a scanned VIN up in a database temp table and
' returns the model named there. It caches the query result in a module field and gives a copy to
' the option-codes module. Two more checks fill recipe values before a cycle, either by delegating
' to the option-codes module or by matching a PLC program tag against a model lookup table and
' converting a PLC volume tag. A registration routine turns enabled valve and compressor
' customizations into single-step manual operation sequences, and the check functions return 1 on
' success or when disabled and 0 on failure, with the reason in the ByRef Response.
Imports System.IO
Imports DataservCommunications
Imports DataservCustomizations
Imports DataservGlobal
Imports DataservGraphics
Imports DataservPLC

Imports DataservTag
Imports DataservTranslation
Imports DataservData
Imports DataservKeyComponent
Imports System.Data.SqlClient
Imports System.Linq
Imports DataservOptionCodes

Partial Module modEngineCustomizations

    ''' <summary>
    ''' Last temp-table result loaded by the VIN check, kept across calls. It is reused only while
    ''' its single VIN row still matches the serial being checked; otherwise it is disposed and
    ''' reloaded. It stays Nothing until the first successful load.
    ''' </summary>
    Private CachedJDAATQueryResult As DataSet

    ''' <summary>
    ''' Each name is both the customization key tested during manual-operation registration and the
    ''' name and entry point of the sequence and operation built from it, so renaming one detaches
    ''' it from its customization entry.
    ''' </summary>
    Public Const VALVE_TO_ALL As String = "ValveToOpenAll"
    Public Const VALVE_TO_POSITION_ONE_CUSTOMIZATION_NAME As String = "ValveToPositionOne"
    Public Const VALVE_TO_POSITION_TWO_CUSTOMIZATION_NAME As String = "ValveToPositionTwo"
    Public Const VALVE_TO_POSITION_THREE_CUSTOMIZATION_NAME As String = "ValveToPositionThree"
    Public Const BUMP_COMPRESSOR_1_CUSTOMIZATION_NAME As String = "BumpCompressor1"
    Public Const BUMP_COMPRESSOR_2_CUSTOMIZATION_NAME As String = "BumpCompressor2"

    ''' <summary>
    ''' Returns 1 with Model set from the temp table's 'Base' row when the table's single VIN row
    ''' matches Serial. It also returns 1, leaving Model untouched, when the customization is
    ''' disabled. Every other outcome returns 0 with Response explaining why and Model unchanged.
    ''' </summary>
    Public Function CheckJDAATModelFromVINCustomization(ByVal Serial As String, ByRef Model As String, ByRef Response As String) As Integer
        'This Customization will allow Dataserv Engine 3.0 to look the vehicle up in a 
        'DataBase Determine what is must be filled with, and assign a Model based off
        'of that result
        Try
            If CustomizationHandler.GetInstance.IsEnabled("RallaRia - JDAAT - Model From VIN in Temp DB") Then
                Dim RallaRia__JDAAT__ModelFromVINCustomization As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("RallaRia - JDAAT - Model From VIN in Temp DB")
                ' CustomData must split on '|' into exactly four parts. For example,
                ' 'a|Server=s;Database=d|b|TempFill' yields the connection string from part 1 and
                ' the table name from part 3; parts 0 and 2 are not read by this function.
                Dim RallaRia__JDAAT__ModelFromVINCustomizationSplit() As String = RallaRia__JDAAT__ModelFromVINCustomization.CustomData.Split("|")
                ' Malformed data returns 0 before any cache or database work happens.
                If RallaRia__JDAAT__ModelFromVINCustomizationSplit.Count <> 4 Then
                    Response = "Customization Data for RallaRia - JDAAT - Model From VIN in Temp DB is malformed."
                    Return 0
                End If
                Dim JDAATInterfaceDBConnString As String = RallaRia__JDAAT__ModelFromVINCustomizationSplit(1)
                Dim JDAATInterfaceTempDBTableName As String = RallaRia__JDAAT__ModelFromVINCustomizationSplit(3)

                Dim JDAATInterfaceTableDS As DataSet = Nothing

                Log.GetInstance.AddLogItem($"JDAAT Checking VIN '{Serial}'", LogItem.DataservEvents.CyclesAndCircuitsProcessed, "", "", LogLevel.Debug)

                ' The cache is used only if it holds exactly one 'Fluid Fill'/'VIN' row whose
                ' value equals Serial, ignoring case and surrounding spaces. While the same VIN
                ' keeps arriving the database is not queried again, so later edits to the table
                ' are picked up only after a different VIN forces a reload.
                If CachedJDAATQueryResult IsNot Nothing Then
                    Log.GetInstance.AddLogItem($"JDAAT Have Cache - Checking against '{Serial}'", LogItem.DataservEvents.CyclesAndCircuitsProcessed, "", "", LogLevel.Debug)
                    Dim LoadJDAAT As Boolean = True

                    Dim CacheRows As DataRow() = CachedJDAATQueryResult.Tables(JDAATInterfaceTempDBTableName).Select("PrimaryValue='Fluid Fill' AND SecondaryValue='VIN'")
                    If CacheRows.Count <> 1 Then
                        LoadJDAAT = False
                    Else
                        Dim CacheVIN As String = CacheRows(0)("Value")
                        If CacheVIN.Trim.ToUpper <> Serial.Trim.ToUpper Then
                            LoadJDAAT = False
                        End If
                    End If

                    If LoadJDAAT Then
                        Log.GetInstance.AddLogItem($"JDAAT Using Cache for '{Serial}'", LogItem.DataservEvents.CyclesAndCircuitsProcessed, "", "", LogLevel.Trace)
                        ' A copy is used so that work on the returned set cannot alter the cached
                        ' one.
                        JDAATInterfaceTableDS = CachedJDAATQueryResult.Copy
                    Else
                        Log.GetInstance.AddLogItem($"JDAAT Bad Cache for Vin -  '{Serial}'", LogItem.DataservEvents.CyclesAndCircuitsProcessed, "", "", LogLevel.Error)
                        ' On any mismatch the cache is dropped and the load below runs, so each
                        ' new VIN costs one database query.
                        CachedJDAATQueryResult.Dispose()
                        CachedJDAATQueryResult = Nothing
                    End If

                Else
                    Log.GetInstance.AddLogItem($"JDAAT Cache Was 'Nothing' - '{Serial}'", LogItem.DataservEvents.CyclesAndCircuitsProcessed, "", "", LogLevel.Trace)
                End If

                If JDAATInterfaceTableDS Is Nothing Then

                    JDAATInterfaceTableDS = New DataSet
                    Using JDAATInterfaceDBConn As New SqlConnection(JDAATInterfaceDBConnString)
                        Try
                            Dim JDAATInterfaceDefaultDBName As String = ""
                            ' Extracts the Database value. For the segment 'Database=TempDb',
                            ' IndexOf gives 8; Mid is one-based, so Mid(s, 9) returns '=TempDb',
                            ' and the Replace removes the leftover '='. Any segment containing
                            ' 'database' in any case matches, and the last such segment wins.
                            For Each NextItemInConnectionString As String In Split(JDAATInterfaceDBConnString, ";", , CompareMethod.Text)
                                If NextItemInConnectionString.ToLower.Contains("database") Then
                                    JDAATInterfaceDefaultDBName = Mid(NextItemInConnectionString, NextItemInConnectionString.IndexOf("=") + 1).Trim
                                    JDAATInterfaceDefaultDBName = JDAATInterfaceDefaultDBName.Replace("=", "").Trim
                                End If
                            Next NextItemInConnectionString
                            Try
                                ' Returning from inside the Using still runs the Finally block and
                                ' disposes the connection.
                                JDAATInterfaceDBConn.Open()
                            Catch ex As Exception
                                Response = "Customization for RallaRia - JDAAT - Model From VIN in Temp DB could not establish connection to the database defined in the Connection String."
                                Return 0
                            End Try

                            ' Only 'Fluid Fill' rows are loaded, so the VIN and 'Base' selections
                            ' below always work on that subset.
                            Dim JDAATInterfaceTableSQLStr As String = "SELECT * FROM " & JDAATInterfaceTempDBTableName & " WHERE PrimaryValue='Fluid Fill';"
                            Dim JDAATInterfaceTableCommand As New SqlCommand(JDAATInterfaceTableSQLStr, JDAATInterfaceDBConn)
                            Dim JDAATInterfaceTableAdapter As New SqlDataAdapter(JDAATInterfaceTableCommand)

                            ' FillSchema gives the table the source's column types and key before
                            ' Fill runs. Rows.Clear makes the fill start from an empty table
                            ' rather than merging into old rows.
                            If Not JDAATInterfaceTableDS.Tables.Contains(JDAATInterfaceTempDBTableName) Then
                                Dim JDAATInterfaceTable As New DataTable(JDAATInterfaceTempDBTableName)
                                JDAATInterfaceTableAdapter.FillSchema(JDAATInterfaceTable, SchemaType.Source)
                                JDAATInterfaceTableDS.Tables.Add(JDAATInterfaceTable)
                            End If
                            JDAATInterfaceTableDS.Tables(JDAATInterfaceTempDBTableName).Rows.Clear()
                            JDAATInterfaceTableAdapter.Fill(JDAATInterfaceTableDS, JDAATInterfaceTempDBTableName)

                        Catch ex As Exception
                            ' A failure during schema read or data fill is reported with the same
                            ' connection message and returns 0, leaving the cache unchanged.
                            Response = "Customization for RallaRia - JDAAT - Model From VIN in Temp DB could not establish connection to the database defined in the Connection String."
                            Return 0
                        Finally
                            Try
                                JDAATInterfaceDBConn.Close()
                            Catch ex As Exception
                                'Eat It
                            End Try
                        End Try
                    End Using

                    ' Separate copies go to this module's cache and to the option-codes module's
                    ' cache field, so both modules hold the same data without sharing one DataSet
                    ' instance.
                    CachedJDAATQueryResult = JDAATInterfaceTableDS.Copy

                    DataservOptionCodes.DataservOptionCodes.modOptionCodes.CachedJDAATQueryResult = JDAATInterfaceTableDS.Copy
                End If

                'Now we should look to see if there are any info entires matching the passed VIN
                Dim InfoVinRows As DataRow() = JDAATInterfaceTableDS.Tables(JDAATInterfaceTempDBTableName).Select("PrimaryValue='Fluid Fill' AND SecondaryValue='VIN'")
                ' Exactly one VIN row is required; zero rows and several rows both fail. A
                ' differing VIN sends the operator to a supervisor instead of picking a model.
                If InfoVinRows.Count <> 1 Then
                    Response = "There are not the correct number of VIN rows in the tempDB: " & JDAATInterfaceTempDBTableName
                    Return 0
                Else
                    Dim InfoVinFound As String = InfoVinRows(0)("Value")
                    If InfoVinFound.Trim.ToUpper <> Serial.Trim.ToUpper Then
                        Response = "The Scanned VIN: " & Serial & " does not match the VIN row in the tempDB: " & JDAATInterfaceTempDBTableName & ". Please contact a supervisor to correct this issue."
                        Return 0
                    End If
                End If

                ' The model is the Value of the single 'Base' row, and it reaches the ByRef Model
                ' only after both row-count checks and the VIN match pass.
                Dim InfoModelRows As DataRow() = JDAATInterfaceTableDS.Tables(JDAATInterfaceTempDBTableName).Select("PrimaryValue='Fluid Fill' AND SecondaryValue='Base'")
                If InfoModelRows.Count <> 1 Then
                    Response = "There are not the correct number of Model rows in the tempDB: " & JDAATInterfaceTempDBTableName
                    Return 0
                Else
                    Log.GetInstance.AddLogItem("JDAAT successfully processed - Assigning Model to '" & InfoModelRows(0)("Value") & "'", LogItem.DataservEvents.CyclesAndCircuitsProcessed, "", "", LogLevel.Trace)
                    Model = InfoModelRows(0)("Value")
                End If

            End If
            Return 1
        Catch ex As Exception
            Response = "Processing JDAAT failed. Please check log for error message and stack trace."
            Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Error)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Acts as the gate for option-code recipe filling. When disabled it returns 1 without touching
    ''' the recipe, and a missing recipe returns 0. Otherwise it returns the option-codes module's
    ''' result as is, turning any exception into 0 with a logged error.
    ''' </summary>
    Public Function CheckOptionCodes(ByVal Serial As String, ByVal Model As String, ByRef ThisRecipe As DataservCycle.Recipe, ByRef myCircuit As DataservCycle.Circuit, ByRef Response As String, ByRef myRequest As Components.Communications.Request) As Integer
        'This Customization will allow Dataserv Engine 3.0 to look the vehicle up in a 
        'CPF table and dynamically populate the RecipeTableFields with the correct value 
        'based off of what was read in the log.
        Dim retVal = 1
        If CustomizationHandler.GetInstance.IsEnabled("OptionCodes") Then
            If ThisRecipe Is Nothing Then
                retVal = 0
                Response = "There is no Model for '" & Model & "'."
                Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, "", "", LogLevel.Error)
            Else
                Try
                    retVal = DataservOptionCodes.DataservOptionCodes.modOptionCodes.CheckOptionCodes(Serial, Model, ThisRecipe, myCircuit, Response, myRequest)
                Catch ex As Exception
                    retVal = 0
                    Response = "Processing JDAAT failed. Please check log for error message and stack trace."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Error)
                End Try
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' For each of the six customizations that is enabled, builds a one-operation manual sequence
    ''' that performs a custom action triggered by a PLC value. Each call appends to the global
    ''' manual-operation list, so calling it twice registers every sequence twice.
    ''' </summary>
    Private Sub AddManualOperations_BrineNexValveOperations()
        Dim ch As CustomizationHandler = CustomizationHandler.GetInstance
        If ch.IsEnabled(VALVE_TO_ALL) Then
            ' CustomData must have at least two '|' parts: the PLC tag name first and the value to
            ' apply second, for example 'ValveCmd|1'. With fewer parts, the index read throws.
            Dim custdata() As String = ch.GetCustomization(VALVE_TO_ALL).CustomData.Split("|")
            Dim seq As New Sequence(VALVE_TO_ALL)
            seq.EntryPoint = VALVE_TO_ALL
            Dim PLCTagNameCommandSet As String = custdata(0)
            Dim PLCTagValueCommandSet As String = custdata(1)
            Dim op As New Operation(VALVE_TO_ALL, Operation.OperationType.PerformCustomAction, "Execute Board Ping and Enter Manual Control",
                                    Operation.TriggerTypes.PLCValue, PLCTagNameCommandSet, PLCTagValueCommandSet, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(op)
            AllDataservManualOperations.Add(seq)
        End If

        If ch.IsEnabled(VALVE_TO_POSITION_ONE_CUSTOMIZATION_NAME) Then
            Dim custdata() As String = ch.GetCustomization(VALVE_TO_POSITION_ONE_CUSTOMIZATION_NAME).CustomData.Split("|")
            Dim seq As New Sequence(VALVE_TO_POSITION_ONE_CUSTOMIZATION_NAME)
            seq.EntryPoint = VALVE_TO_POSITION_ONE_CUSTOMIZATION_NAME
            Dim PLCTagNameCommandSet As String = custdata(0)
            Dim PLCTagValueCommandSet As String = custdata(1)
            Dim op As New Operation(VALVE_TO_POSITION_ONE_CUSTOMIZATION_NAME, Operation.OperationType.PerformCustomAction, "Move Valve to Position 1",
                                    Operation.TriggerTypes.PLCValue, PLCTagNameCommandSet, PLCTagValueCommandSet, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(op)
            AllDataservManualOperations.Add(seq)
        End If

        If ch.IsEnabled(VALVE_TO_POSITION_TWO_CUSTOMIZATION_NAME) Then
            Dim custdata() As String = ch.GetCustomization(VALVE_TO_POSITION_TWO_CUSTOMIZATION_NAME).CustomData.Split("|")
            Dim seq As New Sequence(VALVE_TO_POSITION_TWO_CUSTOMIZATION_NAME)
            seq.EntryPoint = VALVE_TO_POSITION_TWO_CUSTOMIZATION_NAME
            Dim PLCTagNameCommandSet As String = custdata(0)
            Dim PLCTagValueCommandSet As String = custdata(1)
            Dim op As New Operation(VALVE_TO_POSITION_TWO_CUSTOMIZATION_NAME, Operation.OperationType.PerformCustomAction, "Move Valve to Position 2",
                                    Operation.TriggerTypes.PLCValue, PLCTagNameCommandSet, PLCTagValueCommandSet, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(op)
            AllDataservManualOperations.Add(seq)
        End If

        If ch.IsEnabled(VALVE_TO_POSITION_THREE_CUSTOMIZATION_NAME) Then
            Dim custdata() As String = ch.GetCustomization(VALVE_TO_POSITION_THREE_CUSTOMIZATION_NAME).CustomData.Split("|")
            Dim seq As New Sequence(VALVE_TO_POSITION_THREE_CUSTOMIZATION_NAME)
            seq.EntryPoint = VALVE_TO_POSITION_THREE_CUSTOMIZATION_NAME
            Dim PLCTagNameCommandSet As String = custdata(0)
            Dim PLCTagValueCommandSet As String = custdata(1)
            Dim op As New Operation(VALVE_TO_POSITION_THREE_CUSTOMIZATION_NAME, Operation.OperationType.PerformCustomAction, "Move Valve to Position 3",
                                    Operation.TriggerTypes.PLCValue, PLCTagNameCommandSet, PLCTagValueCommandSet, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(op)
            AllDataservManualOperations.Add(seq)
        End If

        If ch.IsEnabled(BUMP_COMPRESSOR_1_CUSTOMIZATION_NAME) Then
            Dim custdata() As String = ch.GetCustomization(BUMP_COMPRESSOR_1_CUSTOMIZATION_NAME).CustomData.Split("|")
            Dim seq As New Sequence(BUMP_COMPRESSOR_1_CUSTOMIZATION_NAME)
            seq.EntryPoint = BUMP_COMPRESSOR_1_CUSTOMIZATION_NAME
            Dim PLCTagNameCommandSet As String = custdata(0)
            Dim PLCTagValueCommandSet As String = custdata(1)
            Dim op As New Operation(BUMP_COMPRESSOR_1_CUSTOMIZATION_NAME, Operation.OperationType.PerformCustomAction, "Bump Compressor 1",
                                    Operation.TriggerTypes.PLCValue, PLCTagNameCommandSet, PLCTagValueCommandSet, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(op)
            AllDataservManualOperations.Add(seq)
        End If

        If ch.IsEnabled(BUMP_COMPRESSOR_2_CUSTOMIZATION_NAME) Then
            Dim custdata() As String = ch.GetCustomization(BUMP_COMPRESSOR_2_CUSTOMIZATION_NAME).CustomData.Split("|")
            Dim seq As New Sequence(BUMP_COMPRESSOR_2_CUSTOMIZATION_NAME)
            seq.EntryPoint = BUMP_COMPRESSOR_2_CUSTOMIZATION_NAME
            Dim PLCTagNameCommandSet As String = custdata(0)
            Dim PLCTagValueCommandSet As String = custdata(1)
            Dim op As New Operation(BUMP_COMPRESSOR_2_CUSTOMIZATION_NAME, Operation.OperationType.PerformCustomAction, "Bump Compressor 2",
                                    Operation.TriggerTypes.PLCValue, PLCTagNameCommandSet, PLCTagValueCommandSet, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(op)
            AllDataservManualOperations.Add(seq)
        End If

    End Sub

    'Ellazo MP8 - Global Customizations
    Public Function CheckEllazo_ECS_AAS(ByVal Serial As String, ByVal Model As String, ByRef ThisRecipe As DataservCycle.Recipe, ByRef myCircuit As DataservCycle.Circuit, ByRef Response As String, ByRef myRequest As Components.Communications.Request) As Integer
        ' Runs only when the customization is enabled and the request's Client is the very same
        ' object as DummyClient, since Is compares references. Otherwise it returns 1 and leaves
        ' the recipe alone.
        Dim retVal = 1
        If CustomizationHandler.GetInstance.IsEnabled("Ellazo_ECS_AAS") AndAlso myRequest.Client Is DummyClient Then
            If ThisRecipe Is Nothing Then
                retVal = 0
                Response = "There is no Model for '" & Model & "'."
                Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, "", "", LogLevel.Error)
            Else
                ' The processing function rethrows after updating any status tag, so every failure
                ' lands in this Catch and returns 0 with Response set.
                Try
                    retVal = ProcessEllazo_ECS_AAS(Serial, ThisRecipe)
                Catch ex As Exception
                    retVal = 0
                    Response = "Processing Torronix/Ellazo Truck ECS AAS failed. Please check log for error message and stack trace."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Error)
                End Try
            End If
        End If
        Return retVal
    End Function


    ''' <summary>
    ''' Applies each bracketed entry of the customization data to the current recipe in order. It
    ''' stops at the first entry that throws and returns 1 only when all entries finish.
    ''' </summary>
    Private Function ProcessEllazo_ECS_AAS(ByVal serial As String, ByRef currentrecipe As DataservCycle.Recipe) As Integer
        Dim retval As Integer = 1
        Dim EllazoECSAASCustomizationItem As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("Ellazo_ECS_AAS")
        Dim EllazoECSAASData As String = EllazoECSAASCustomizationItem.CustomData.Trim
        ' The data is a series of entries such as
        ' '[Coolant,Status,ProgTag,PartTag,CoolProg,VolTag,CoolVol,LITERS/2]'. Splitting on both
        ' brackets drops empty pieces, so any text left between a ']' and the next '[' is also
        ' treated as an entry.
        Dim SplitEllazo As String() = EllazoECSAASData.Split({"["c, "]"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each Part In SplitEllazo
            Dim NewStatusTag As String = Nothing
            Dim OverwrittenStatusTag As Components.Tags.Tag = Nothing
            Try
                'Parses out the string in the order it was written
                Dim SplitPart() As String = Part.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim RecipeName As String = SplitPart(0)
                NewStatusTag = SplitPart(1)
                Dim PLCDropProgramTagName As String = SplitPart(2)
                Dim PLCFluidVolumeTagName As String = SplitPart(3)
                Dim FluidVolumeRecipeField As String = SplitPart(4)
                Dim FluidVolumeRecipeFieldUnit As String = SplitPart(5)
                Dim EnableRecipeFilter As String = SplitPart(6)

                ' Upper-cased and trimmed so the unit Select Case below matches regardless of case
                ' and spacing.
                Dim GalFluidVolumeRecField As String = SplitPart(7).ToUpper.Trim

                ' Gets the Program Number in the PLCDropProgramTag and stores it as a string
                Dim ProgramNumber As String = AllDataservTaglist.Tag(PLCDropProgramTagName).Value

                ' Creates the lookup tag to store the status in
                OverwrittenStatusTag = AllDataservTaglist.Tag(NewStatusTag)
                ' Gets the Model LookupTable
                Dim ModelLookupTable As DataservCycle.Recipe = AllDataservRecipes(RecipeName)
                ' Get the Model Look Up as a DataservDataTable
                Dim MdlLookUpTbl As DataservData.Table = AllDataservTables(ModelLookupTable.SourceTable)
                ' Loads the lookup recipe's source table sorted by its lookup field. The vehicle's
                ' row is the one whose lookup field matches the program number read from the PLC
                ' tag.
                Dim ModelDS As DataTable = MdlLookUpTbl.Database.GetData(MdlLookUpTbl, ModelLookupTable.LookupField, System.ComponentModel.ListSortDirection.Ascending)
                ' Quotes are doubled so that a value such as 12'A stays inside the filter literal.
                ' LIKE with no wildcard compares the whole value, and exactly one row must match
                ' or the entry fails.
                Dim ReturnRows As DataRow() = ModelDS.Select(ModelLookupTable.LookupField & " LIKE '" & ProgramNumber.Replace("'", "''") & "'")
                If ReturnRows.Length <> 1 Then
                    retval = -99
                    Throw New Exception("Result models is not sanitized. ProgramTag: '" & PLCDropProgramTagName & "' ProgramNumber: '" & ProgramNumber & "'.")
                End If
                ' Copies each lookup-recipe field whose Source names both a column of the matched
                ' row and a field of the current recipe. Each copy sets the field value and the
                ' matching RecipeTableValues entry, adding the key when it is absent.
                For Each Field As DataservCycle.RecipeField In ModelLookupTable.RecipeFields
                    If ReturnRows(0).Table.Columns.Contains(Field.Source) AndAlso currentrecipe.RecipeFields(Field.Source) IsNot Nothing Then
                        currentrecipe.RecipeFields(Field.Source).Value = ReturnRows(0)(Field.Source)
                        If currentrecipe.RecipeTableValues.Keys.Contains(Field.Source) Then
                            currentrecipe.RecipeTableValues(Field.Source) = ReturnRows(0)(Field.Source)
                        Else
                            currentrecipe.RecipeTableValues.Add(Field.Source, ReturnRows(0)(Field.Source))
                        End If
                    End If
                Next

                'Now we will address the filter
                For Each DataCol As DataColumn In ReturnRows(0).Table.Columns
                    ' Runs once per column whose name contains 'ENABLE', and the column copied is
                    ' fixed by the recipe name. For example, recipe ' coolant ' copies EnableRad,
                    ' and unlisted recipe names copy nothing. The named column must exist in the
                    ' row, or reading it throws.
                    If DataCol.ColumnName.ToUpper.Contains("ENABLE") Then
                        Select Case RecipeName.Trim.ToUpper
                            Case "Transmission".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnableTrans") = ReturnRows(0)("EnableTrans")
                            Case "Coolant".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnableRad") = ReturnRows(0)("EnableRad")
                            Case "PowerSteering".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnablePowerSteering") = ReturnRows(0)("EnablePowerSteering")
                            Case "AC".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnableAC") = ReturnRows(0)("EnableAC")
                            Case "DieselDriver".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnableDieselDriverSide") = ReturnRows(0)("EnableDieselDriverSide")
                            Case "DieselPass".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnableDieselPassSide") = ReturnRows(0)("EnableDieselPassSide")
                            Case "DEF".Trim.ToUpper
                                currentrecipe.RecipeTableValues("EnableDEF") = ReturnRows(0)("EnableDEF")
                        End Select
                    End If
                Next
                ' The machine-number step runs only when field 4 is not NONE and both the
                ' part-number tag and the target recipe field exist.
                If FluidVolumeRecipeField.ToUpper.Trim <> "NONE" AndAlso AllDataservTaglist.Tag(PLCFluidVolumeTagName) IsNot Nothing AndAlso currentrecipe.RecipeFields(FluidVolumeRecipeField) IsNot Nothing Then
                    Dim ProgramNumberPartNumber As String = AllDataservTaglist.Tag(PLCFluidVolumeTagName).Value
                    ProgramNumberPartNumber = ProgramNumberPartNumber.Trim
                    ' Removing NUL characters keeps trailing NULs in the tag value from blocking
                    ' an exact PartNumber match in the translation file.
                    ProgramNumberPartNumber = ProgramNumberPartNumber.Replace(Convert.ToChar(0), "")
                    Dim PartTransDataSet As New DataSet
                    ' The translation XML is reread each time an entry reaches this step, so edits
                    ' to it apply on the next cycle.
                    PartTransDataSet.ReadXml(Path.Combine([Global].Configuration.ConfigurationDataPath, "PARTTRANSLATION.XML"))
                    Dim Rows() As DataRow = PartTransDataSet.Tables("Part").Select("PartNumber = '" & ProgramNumberPartNumber.Replace("'", "''") & "'")
                    Dim MachineNumber As String
                    ' Zero or several matching part rows both fall back to machine number 0, with
                    ' every client notified and an error logged, and the entry then continues.
                    If Rows.Count <> 1 Then
                        MachineNumber = 0
                        NotifyAllClients("Translation for partnumber '" & ProgramNumberPartNumber & "' did not exist, applying default 0, please add this part number to 'C:\rensanor\DSE 3.0\Config\PartTranslation.xml'.")
                        Log.GetInstance.AddLogItem("Translation for partnumber '" & ProgramNumberPartNumber & "' did not exist, applying default 0, please add this part number to 'C:\rensanor\DSE 3.0\Config\PartTranslation.xml'.", LogItem.DataservEvents.CircuitProcessError, LogLevel.Error)
                    Else
                        MachineNumber = Rows(0)("MachineNumber")
                    End If

                    ' Assign Program as Current Program
                    currentrecipe.RecipeFields(FluidVolumeRecipeField).Value = MachineNumber

                    If currentrecipe.RecipeTableValues.Keys.Contains(FluidVolumeRecipeField) Then
                        currentrecipe.RecipeTableValues(FluidVolumeRecipeField) = MachineNumber
                    Else
                        currentrecipe.RecipeTableValues.Add(FluidVolumeRecipeField, MachineNumber)
                    End If
                    Log.GetInstance.AddLogItem("RecipeField '" & FluidVolumeRecipeField & "' assigned value '" & MachineNumber & "' by Ellazo PLC Interface.", LogItem.DataservEvents.RecipeFieldValueAssigned, LogLevel.Error)
                End If

                ' Unit conversion taken from MP8 Code Doc
                If EnableRecipeFilter.ToUpper.Trim <> "NONE" AndAlso AllDataservTaglist.Tag(FluidVolumeRecipeFieldUnit) IsNot Nothing AndAlso currentrecipe.RecipeFields(EnableRecipeFilter) IsNot Nothing Then
                    Dim PcFluidVolumeValue As String = AllDataservTaglist.Tag(FluidVolumeRecipeFieldUnit).Value
                    Dim TagAsDouble As Double
                    If Double.TryParse(PcFluidVolumeValue, TagAsDouble) Then
                        Dim ConversionValue As Double
                        Dim IsDivideBy2 As Boolean = False
                        ' A '/2' suffix on the unit halves the result after conversion. For
                        ' example, tag value 1000 with 'GALLONS/2' gives 1000 × 0.000264172 =
                        ' 0.264172, then 0.132086.
                        If GalFluidVolumeRecField.Contains("/2") Then
                            GalFluidVolumeRecField = GalFluidVolumeRecField.Replace("/2", "")
                            IsDivideBy2 = True
                        End If
                        ' The factors apply to the raw tag value: 1000 becomes 1 for LITERS and
                        ' 1.06 for QUARTS. GRAMS and any unrecognised unit keep the value
                        ' unchanged.
                        Select Case GalFluidVolumeRecField
                            Case "Gallons".ToUpper.Trim
                                ConversionValue = TagAsDouble * 0.000264172
                            Case "LITERS".ToUpper.Trim
                                ConversionValue = TagAsDouble * 0.001
                            Case "GRAMS".ToUpper.Trim
                                ConversionValue = TagAsDouble
                            Case "QUARTS".ToUpper.Trim
                                ConversionValue = TagAsDouble * 0.00106
                            Case Else
                                ConversionValue = TagAsDouble
                        End Select
                        If IsDivideBy2 Then
                            ConversionValue /= 2
                        End If
                        ' The converted number goes both to the recipe field and to
                        ' RecipeTableValues, adding the key when it is absent.
                        currentrecipe.RecipeFields(EnableRecipeFilter).Value = ConversionValue
                        If currentrecipe.RecipeTableValues.Keys.Contains(EnableRecipeFilter) Then
                            currentrecipe.RecipeTableValues(EnableRecipeFilter) = ConversionValue
                        Else
                            currentrecipe.RecipeTableValues.Add(EnableRecipeFilter, ConversionValue)
                        End If
                        Log.GetInstance.AddLogItem("RecipeField '" & EnableRecipeFilter & "' assigned value '" & ConversionValue & "' by Ellazo PLC Interface.", LogItem.DataservEvents.RecipeFieldValueAssigned, LogLevel.Trace)
                    Else
                        retval = -99
                        Throw New Exception("Could not convert the FluidVolumeTag '" & FluidVolumeRecipeFieldUnit & "' value '" & PcFluidVolumeValue & "' into a double for unit conversion.")
                    End If
                End If
            Catch ex As Exception
                ' When the status tag name was not parsed or the tag was not obtained, clients are
                ' only notified. Otherwise the status tag is set to 5 and written to the PLC. In
                ' both cases the exception is rethrown, which skips the remaining entries and
                ' reaches the caller's Catch.
                If NewStatusTag Is Nothing OrElse OverwrittenStatusTag Is Nothing Then
                    Dim Message As String = "Ellazo Interface Could Not Update Status with Failure." & vbNewLine &
                        ex.Message
                    NotifyAllClients(Message)
                    AllDataservLog.AddLogItem(Message, LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Error)
                Else
                    AllDataservLog.AddLogItem("Setting Interface PLC Status to 5 because of error processing interface start.", LogItem.DataservEvents.AutoStartProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Debug)
                    OverwrittenStatusTag.Value = 5

                    WriteSpecificTag(OverwrittenStatusTag)
                End If
                Throw ex
            End Try
        Next Part
        ' Reached only after every entry completed without an exception.
        Return retval
    End Function


End Module
