' Looks up unit data for a scanned serial in external databases and feeds it back to the caller or
' into the active recipe. CheckMelremexOracleModelFramScannedModel calls a configured Oracle
' stored procedure and returns recipe, SO and MO numbers through ByRef arguments.
' CheckMelremexContinueCycle reads the newest SQL Server row for a serial and model and copies two
' stored values into recipe presets, or zeroes them. GetChargeInfo opens one Oracle connection and
' passes it through attribute lookup, model translation and charge lookup in that order, then
' closes it before returning. Integer results use 1 for success or nothing to do, and 0 or 100 to
' 106 for failures, with Response holding the text.
Option Explicit On
Imports DataservCustomizations
Imports DataservCycle
Imports AlveZa.Components
Imports Oracle.ManagedDataAccess.Client

Partial Module modEngineCustomizations
#Region "Melremex Pueblo Customizations"

    ''' <summary>
    ''' Models the lookup on five pipe-separated fields in the customization's CustomData: index 0
    ''' is the mode tag name (or NONE), 1 the mode, 3 the stored procedure name and 4 the Oracle
    ''' connection string. Results: 1 when disabled, skipped by mode 2, or after the call completes;
    ''' 100 for malformed data; 103 for a non-"1" mode or a failed procedure; 105 or 106 for a bad
    ''' or missing mode tag; 0 for any other exception.
    ''' </summary>
    Public Function CheckMelremexOracleModelFramScannedModel(ByVal Serial As String, ByRef Model As String, ByRef Response As String, ByRef ResultingSerial As String, ByRef MONumber As String) As Integer
        AllBeltadorLog.AddLogItem("Beginning 'CheckMelremexOracleModelFromScannedModel' procedure.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        ' Starts at 1, so a disabled customization or a mode-2 tag returns 1 with Model,
        ' ResultingSerial and MONumber left untouched.
        CheckMelremexOracleModelFramScannedModel = 1
        Try
            If CustomizationHandler.GetInstance.IsEnabled("Melremex - Oracle Model Lookup") Then
                Dim tmptemplate As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("Melremex - Oracle Model Lookup")
                Dim customdata As String() = tmptemplate.CustomData.Split("|"c)
                ' Exactly five fields are required; "A|1|B|PROC|conn" passes, while a string with
                ' four or six pipes gives 100.
                If customdata.Length <> 5 Then
                    CheckMelremexOracleModelFramScannedModel = 100
                    Response = "Customization Data for 'Melremex - Oracle Model Lookup' is Malformed."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Exit Function
                End If

                Dim ModeTagstr As String = customdata(0)
                Dim Modestr As String = customdata(1)
                Dim SPStr As String = customdata(3)
                Dim ConnStr As String = customdata(4)

                ' A mode tag of "NONE" skips the tag check entirely. Otherwise the tag must exist
                ' and hold 1 or 2. Value 2 returns 1 without calling Oracle, and a value such as 3
                ' returns 105.
                If ModeTagstr.Equals("NONE") = False AndAlso AllBeltadorTaglist.Tag(ModeTagstr) Is Nothing = False Then
                    If AllBeltadorTaglist.Tag(ModeTagstr).Value = 2 Then 'mode = 2 is SO logic 
                        AllBeltadorLog.AddLogItem("Mode = 2, returning.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        Exit Function
                    ElseIf AllBeltadorTaglist.Tag(ModeTagstr).Value <> 1 AndAlso AllBeltadorTaglist.Tag(ModeTagstr).Value <> 2 Then
                        CheckMelremexOracleModelFramScannedModel = 105
                        Response = "Error Processing Customization 'Melremex - Oracle Model Lookup' - Mode Tag is in an Inconsistent State, must be 1 or 2, Current Value = '" & AllBeltadorTaglist.Tag(ModeTagstr).Value & "'."
                        Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        Exit Function
                    End If
                ElseIf ModeTagstr.Equals("NONE") = False AndAlso AllBeltadorTaglist.Tag(ModeTagstr) Is Nothing Then
                    CheckMelremexOracleModelFramScannedModel = 106
                    Response = "Error Processing Customization 'Melremex - Oracle Model Lookup' - Mode Tag Does Not Currently Exist In Tag List, Configured Mode Tag: '" & ModeTagstr & "'."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Exit Function
                End If

                ' The configured mode string, unlike the tag, must be exactly "1" to run the call;
                ' anything else returns 103.
                If Modestr.Equals("1") Then
                    AllBeltadorLog.AddLogItem("Starting Oracle Call", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Dim conn2 As New Oracle.ManagedDataAccess.Client.OracleConnection
                    conn2.ConnectionString = ConnStr
                    ' Open sits outside the inner Try, so a connection failure is caught by the
                    ' outer handler and returns 0, not 103.
                    conn2.Open()
                    AllBeltadorLog.AddLogItem("Connection Opened", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Dim cmd As Oracle.ManagedDataAccess.Client.OracleCommand
                    Dim successful As Boolean = True

                    Try
                        cmd = conn2.CreateCommand

                        cmd.CommandType = CommandType.StoredProcedure
                        AllBeltadorLog.AddLogItem("Executing Procedure: '" & SPStr & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        cmd.CommandText = SPStr ' the procedure to call
                        ' The parameter is created with Model as its value, but Value is replaced
                        ' by Serial below, so the procedure receives the scanned serial. ODP.NET
                        ' binds by position unless BindByName is set, so these Add calls must stay
                        ' in the procedure's parameter order.
                        cmd.Parameters.Add("IN_MAN_ORDER_NBR", Model).Direction = ParameterDirection.Input
                        cmd.Parameters("IN_MAN_ORDER_NBR").OracleDbType = OracleDbType.Varchar2 '16 change 1117 to accoutn for 11 non- sel070
                        cmd.Parameters("IN_MAN_ORDER_NBR").Size = 20 '16 change 1117 for 11 digits 2 to 20
                        cmd.Parameters("IN_MAN_ORDER_NBR").Value = Serial '16 change from c.serial1 to serial in change 051316itm198
                        cmd.Parameters.Add("OUT_SO_NUMBER", OracleDbType.Varchar2) '16 if actual table column changes name so and mo need changed
                        cmd.Parameters("OUT_SO_NUMBER").Direction = ParameterDirection.Output
                        cmd.Parameters("OUT_SO_NUMBER").Size = 100
                        cmd.Parameters.Add("OUT_MO_NUMBER", OracleDbType.Varchar2)
                        cmd.Parameters("OUT_MO_NUMBER").Direction = ParameterDirection.Output
                        cmd.Parameters("OUT_MO_NUMBER").Size = 100
                        cmd.Parameters.Add("OUT_RECIPE_RESULT", OracleDbType.Varchar2)
                        cmd.Parameters("OUT_RECIPE_RESULT").Direction = ParameterDirection.Output
                        cmd.Parameters("OUT_RECIPE_RESULT").Size = 100 '16 change 1117 to accomodate 10 digits of new recipe from 20
                        cmd.Parameters.Add("OUT_RESULT_STATUS", OracleDbType.Int32)
                        cmd.Parameters("OUT_RESULT_STATUS").Direction = ParameterDirection.Output
                        cmd.Parameters("OUT_RESULT_STATUS").Size = 20
                        AllBeltadorLog.AddLogItem("Executing Query", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        ' The four output parameters are filled only after ExecuteNonQuery
                        ' succeeds; string outputs need their Size set or Oracle cannot return the
                        ' text.
                        cmd.ExecuteNonQuery()

                        ' Overwrites the caller's Model with the returned recipe, and sets the SO
                        ' and MO outputs. OUT_RESULT_STATUS is only logged, so the function still
                        ' returns 1 whatever status the procedure reports.
                        Model = cmd.Parameters("OUT_RECIPE_RESULT").Value.ToString
                        ResultingSerial = cmd.Parameters("OUT_SO_NUMBER").Value.ToString
                        MONumber = cmd.Parameters("OUT_MO_NUMBER").Value.ToString
                        AllBeltadorLog.AddLogItem("Query Executed, Result Status = '" & cmd.Parameters("OUT_RESULT_STATUS").Value.ToString, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        AllBeltadorLog.AddLogItem("Query Executed, Recipe = '" & Model & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        AllBeltadorLog.AddLogItem("Query Executed, SO = '" & cmd.Parameters("OUT_SO_NUMBER").Value.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        AllBeltadorLog.AddLogItem("Query Executed, MO = '" & cmd.Parameters("OUT_MO_NUMBER").Value.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    Catch ex As Exception
                        ' A procedure failure returns 103 with the message and stack trace in
                        ' Response. The Finally block closes the connection on both success and
                        ' failure.
                        Response = "Error Executing Stored Procedure - '" & ex.Message & vbCrLf & ex.StackTrace & "'"
                        Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        CheckMelremexOracleModelFramScannedModel = 103
                        successful = False
                    Finally
                        conn2.Close()
                    End Try
                Else
                    CheckMelremexOracleModelFramScannedModel = 103
                    Response = "Customization Data for 'Melremex - Oracle Model Lookup' - Failed to Process Stored Procedure - Invalid Mode"
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Exit Function
                End If
            End If
        Catch ex As Exception
            ' Any exception outside the procedure call, such as a failed Open or an error reading
            ' the tag list, returns 0.
            CheckMelremexOracleModelFramScannedModel = 0
            Response = "Running Melremex Oracle Stored Procedure Failed. Please check log for error message and stack trace."
            Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Function

    ''' <summary>
    ''' Sets two recipe presets from the most recent stored result for this serial and model.
    ''' Returns 1 when disabled or after presets are written, 0 for a missing recipe or any
    ''' exception, and 100 when CustomData does not have six fields.
    ''' </summary>
    Public Function CheckMelremexContinueCycle(ByVal Serial As String, ByVal Model As String, ByRef ThisRecipe As Recipe, ByRef myCircuit As Circuit, ByRef Response As String, _
                                            ByRef myRequest As AlveZa.Components.Communications.Request) As Integer

        CheckMelremexContinueCycle = 1
        Try
            If CustomizationHandler.GetInstance.IsEnabled("Melremex - Continue Cycle") Then

                ' A missing recipe is checked before CustomData is parsed, so it returns 0 even
                ' when the customization data is malformed.
                If ThisRecipe Is Nothing Then
                    CheckMelremexContinueCycle = 0
                    Response = "There is no Model for '" & Model & "'."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, "", "", LogLevel.Info)
                    Exit Function
                End If

                Dim tmptemplate As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("Melremex - Continue Cycle")

                ' Six fields are expected: a table key, the test-point column, the two source
                ' columns and the two recipe preset names that receive their values.
                Dim customdata As String() = tmptemplate.CustomData.Split("|"c)
                If customdata.Length <> 6 Then
                    CheckMelremexContinueCycle = 100
                    Response = "Customization Data for 'Melremex - Continue Cycle' is Malformed."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Exit Function
                End If

                Dim SystemPrefixstr As String = customdata(0)
                Dim TestPointFieldstr As String = customdata(1)
                Dim LSTPSstr As String = customdata(2)
                Dim CSLiquidstr As String = customdata(3)
                Dim SPLiquidPresetstr As String = customdata(4)
                Dim CSGasPresetstr As String = customdata(5)
                Dim ds As New DataSet
                ' SystemPrefixstr selects an AllBeltadorTables entry, which supplies the
                ' connection string, table name and the serial, model and date column names.
                Dim con As New SqlClient.SqlConnection(AllBeltadorTables(SystemPrefixstr).ConnectionString)
                ' Table and column names come from configuration and are concatenated into the
                ' SQL; only serial and model are bound as parameters. The descending date sort
                ' makes Rows(0) the newest record.
                Dim command As New SqlClient.SqlCommand("SELECT * FROM " & AllBeltadorTables(SystemPrefixstr).DatabaseName & " WHERE " & AllBeltadorTables(SystemPrefixstr).SerialField & "=@Serial AND " & AllBeltadorTables(SystemPrefixstr).ModelField & "=@Model ORDER BY " & AllBeltadorTables(SystemPrefixstr).DateField & " DESC;", con)
                ' A Nothing serial or model is sent as an empty string rather than as DBNull.
                command.Parameters.AddWithValue("@Serial", If(Serial, ""))
                command.Parameters.AddWithValue("@Model", If(Model, ""))
                Dim da As New SqlClient.SqlDataAdapter(command)
                Dim objds As New DataSet
                ' Fill opens and closes the closed connection itself, so no explicit Open or Close
                ' is needed here.
                da.Fill(objds)
                ' Falls back to zero presets when there are no rows, when the newest row's
                ' test-point column is non-null and not "1", or when either source column is null.
                ' A null test-point counts as a continue cycle. For example, a newest row with
                ' test-point "1", first source 12.5 and second source 3 sets the liquid preset to
                ' 12.5 and the gas preset to 3; test-point "0" sets both to "0".
                If objds.Tables(0).Rows.Count = 0 OrElse (Not IsDBNull(objds.Tables(0).Rows(0)(TestPointFieldstr)) AndAlso objds.Tables(0).Rows(0)(TestPointFieldstr) <> "1") OrElse IsDBNull(objds.Tables(0).Rows(0)(LSTPSstr)) OrElse IsDBNull(objds.Tables(0).Rows(0)(CSLiquidstr)) Then
                    AllBeltadorLog.AddLogItem("Melremex Pueblo Customization 'Melremex - Continue Cycle' Did Not Find or Most Recent Was Not a Continue Cycle for Serial '" & Serial & "' Model: '" & Model & "', Preset Being Applied: " & SPLiquidPresetstr & " = '" & CStr(0) & "' " & CSGasPresetstr & " = '" & CStr(0) & "'.", LogItem.DataservEvents.RecipeFieldValueAssigned, LogLevel.Info)
                    ' Each preset is written both to the recipe field and to the table value, each
                    ' only if that name is present, so a name missing from one collection is still
                    ' written to the other.
                    If ThisRecipe.RecipeFields(SPLiquidPresetstr) IsNot Nothing Then ThisRecipe.RecipeFields(SPLiquidPresetstr).Value = "0"
                    If ThisRecipe.RecipeTableValues.ContainsKey(SPLiquidPresetstr) Then ThisRecipe.RecipeTableValues(SPLiquidPresetstr) = "0"
                    If ThisRecipe.RecipeFields(CSGasPresetstr) IsNot Nothing Then ThisRecipe.RecipeFields(CSGasPresetstr).Value = "0"
                    If ThisRecipe.RecipeTableValues.ContainsKey(CSGasPresetstr) Then ThisRecipe.RecipeTableValues(CSGasPresetstr) = "0"
                Else
                    AllBeltadorLog.AddLogItem("Melremex Pueblo Customization 'Melremex - Continue Cycle' Found Continue Cycle for Serial '" & Serial & "' Model: '" & Model & "', Preset Being Applied: " & SPLiquidPresetstr & " = '" & objds.Tables(0).Rows(0)(LSTPSstr) & "' " & CSGasPresetstr & " = '" & objds.Tables(0).Rows(0)(CSLiquidstr) & "'.", LogItem.DataservEvents.RecipeFieldValueAssigned, LogLevel.Info)
                    If ThisRecipe.RecipeFields(SPLiquidPresetstr) IsNot Nothing Then ThisRecipe.RecipeFields(SPLiquidPresetstr).Value = objds.Tables(0).Rows(0)(LSTPSstr)
                    If ThisRecipe.RecipeTableValues.ContainsKey(SPLiquidPresetstr) Then ThisRecipe.RecipeTableValues(SPLiquidPresetstr) = objds.Tables(0).Rows(0)(LSTPSstr)
                    If ThisRecipe.RecipeFields(CSGasPresetstr) IsNot Nothing Then ThisRecipe.RecipeFields(CSGasPresetstr).Value = objds.Tables(0).Rows(0)(CSLiquidstr)
                    If ThisRecipe.RecipeTableValues.ContainsKey(CSGasPresetstr) Then ThisRecipe.RecipeTableValues(CSGasPresetstr) = objds.Tables(0).Rows(0)(CSLiquidstr)
                End If
            End If

        Catch ex As Exception
            ' Errors such as an unknown table key or a column name absent from the result set end
            ' here and return 0.
            CheckMelremexContinueCycle = 0
            Response = "Processing Melremex Continue Cycle Failed. Please check log for error message and stack trace."
            Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Function

#Region "BRIRARIA Model Code for change ITM-148"

    ''' <summary>
    ''' Returns an already opened connection; the caller owns it and must close it.
    ''' </summary>
    Private Function OpenBrirariaConnection(ByVal ConnectionString As String) As Oracle.ManagedDataAccess.Client.OracleConnection
        Dim con As Oracle.ManagedDataAccess.Client.OracleConnection = New Oracle.ManagedDataAccess.Client.OracleConnection(ConnectionString)
        con.Open()

        Return con
    End Function

    ''' <summary>
    ''' Returns the two charges as a space-separated string, or "0 0" after any handled failure. It
    ''' also sets sModel, sngCharge1, sngCharge2 and iFillType through ByRef arguments. The shared
    ''' connection is opened first, and every later step depends on it.
    ''' </summary>
    Public Function GetChargeInfo(ByVal sSerial As String, ByRef sModel As String, ByRef sngCharge1 As Single, ByRef sngCharge2 As Single, ByRef iFillType As Integer, ByVal ConnectionString As String)
        Dim sParamModel As String
        Dim bChargeCircuit1 As Boolean = False
        Dim bChargeCircuit2 As Boolean = False
        Dim cn As Oracle.ManagedDataAccess.Client.OracleConnection

        Try
            ' If opening fails there is nothing to close, so this path returns without calling
            ' Close.
            cn = OpenBrirariaConnection(ConnectionString)
            AllBeltadorLog.AddLogItem("Opened Oracle Connection", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Catch ex As Exception
            Dim Message As String = String.Format("Melremex Database - Failed to open connection - {0}", ex.Message)
            AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            NotifyAllClients(Message)
            Return "0 0"
        End Try

        Try
            ' Fills sModel, the two circuit flags and iFillType. If no row comes back, both flags
            ' stay False and both charges end up 0.
            GetUnitsAttributesFromBrirariaShopFloorSystem(sSerial, sModel, bChargeCircuit1, bChargeCircuit2, iFillType, cn)
        Catch ex As Exception
            Dim Message As String = String.Format("Melremex Database - Failed to open attributes - {0}", ex.Message)
            AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            NotifyAllClients(Message)
            cn.Close()
            Return "0 0"
        End Try

        ' When enabled, the "BRIRARIA USE OLD MODEL TRANSLATION" customization translates the model
        ' locally instead of through the database.
        If CustomizationHandler.GetInstance.IsEnabled("BRIRARIA USE OLD MODEL TRANSLATION") Then
            sParamModel = GetParamModel(sModel)
        Else
            Try
                ' The translated parameter model is the key for the charge lookup that follows, so
                ' a translation failure stops the process with "0 0".
                sParamModel = GetParameterModelNumber(sModel, cn)
            Catch ex As Exception
                Dim Message As String = String.Format("Melremex Database - Failed to translate parameter model. - {0}", ex.Message)
                AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                NotifyAllClients(Message)
                cn.Close()
                Return "0 0"
            End Try
        End If

        Try
            GetChargeAmountsFromParameterDatabase(sParamModel, sngCharge1, sngCharge2, cn)
        Catch ex As Exception
            Dim Message As String = String.Format("Melremex Database - Failed to open charge amounts - {0}", ex.Message)
            AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            NotifyAllClients(Message)
            cn.Close()
            Return "0 0"
        End Try

        AllBeltadorLog.AddLogItem(String.Format("Charging circuits?: {0}, {1}", bChargeCircuit1, bChargeCircuit2), LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        ' A circuit whose flag is False gets 0 whatever the database returned. For example, flags
        ' True and False with charges 2.5 and 3.1 give "2.5 0".
        If Not bChargeCircuit1 Then sngCharge1 = 0
        If Not bChargeCircuit2 Then sngCharge2 = 0

        cn.Close()

        AllBeltadorLog.AddLogItem(String.Format("final Charging amounts?: {0}, {1}", sngCharge1, sngCharge2), LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        ' String.Format uses the current culture, so decimal charges are formatted with that
        ' culture's decimal separator.
        Return String.Format("{0} {1}", sngCharge1, sngCharge2)
    End Function

    ''' <summary>
    ''' Calls a stored procedure whose Details ref cursor is read as the result rows. Each row
    ''' overwrites the outputs, so the last row wins and an empty cursor leaves them unchanged. The
    ''' connection stays open for the caller's next steps.
    ''' </summary>
    Public Sub GetUnitsAttributesFromBrirariaShopFloorSystem(ByVal sSerial As String, ByRef sModel As String, ByRef bChargeCircuit1 As Boolean, ByRef bChargeCircuit2 As Boolean, ByRef iFillType As Integer, ByVal cn As Oracle.ManagedDataAccess.Client.OracleConnection)
        Dim cmd As Oracle.ManagedDataAccess.Client.OracleCommand = cn.CreateCommand

        cmd.CommandText = "dbo.briraria_mfg_equipment.getunitinfo_charge"
        cmd.CommandType = CommandType.StoredProcedure '+++ ITM-60
        cmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("in_SerialNumber", sSerial))
        cmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("Details", Oracle.ManagedDataAccess.Client.OracleDbType.RefCursor)).Direction = ParameterDirection.Output

        Dim dr As Oracle.ManagedDataAccess.Client.OracleDataReader = cmd.ExecuteReader

        While dr.Read
            ' CStr on a DBNull model number throws, and GetChargeInfo turns that into "0 0".
            sModel = Trim(CStr(dr.Item("modelnumber")))

            ' An empty or null charge column means the circuit is to be charged (True); any stored
            ' value means it is not.
            If IsDBNull(dr.Item("charge1")) Then
                bChargeCircuit1 = True
            Else
                If dr.Item("charge1") = "" Then
                    bChargeCircuit1 = True
                Else
                    bChargeCircuit1 = False
                End If
            End If

            If IsDBNull(dr.Item("charge2")) Then
                bChargeCircuit2 = True
            Else
                If dr.Item("charge2") = "" Then
                    bChargeCircuit2 = True
                Else
                    bChargeCircuit2 = False
                End If
            End If


            ' Maps the refrigerant text to a numeric fill type, for example "410A" to 410. Any
            ' unlisted text gives 0, while a null value makes CStr throw.
            Select Case CStr(dr.Item("refrig_type"))
                Case "R22"
                    iFillType = 22
                Case "410A"
                    iFillType = 410
                Case "407C"
                    iFillType = 407
                Case "454B"
                    iFillType = 454
                Case Else
                    iFillType = 0
            End Select

            AllBeltadorLog.AddLogItem(String.Format("Values returned: {0} {1} {2} {3}", dr.Item("modelnumber"), dr.Item("charge1"), dr.Item("charge2"), dr.Item("refrig_type")), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        End While

        ' The reader and command are released here, but the connection is not, because
        ' GetChargeInfo keeps using it.
        dr.Close()
        dr.Dispose()
        cmd.Dispose()
    End Sub

#End Region

#End Region


End Module
