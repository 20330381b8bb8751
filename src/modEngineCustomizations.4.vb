' Turns unit model strings into parameter-database model patterns, reads charge weights and
' records charge results in Oracle, and registers manual operation sequences that are switched on
' by customizations. GetParamModel builds a wildcard pattern from fixed character positions.
' GetParameterModelNumber and GetChargeAmountsFromParameterDatabase run on a connection the caller
' owns and leaves open. UpdateShopFloor opens and closes its own connection.
' AddManualOperations_MelremexFendenoTetraCOMMS adds one sequence per enabled key to
' AllBeltadorManualOperations and may open a serial scanner; SendMyKeys, under a shared lock,
' replays the scanner's bytes as keystrokes.
Imports System.Text
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports AlveZa.AutodiscoveryParse
Imports BeltadorAutoDiscovery.Objects
Imports System.IO.Ports
Imports DataservMessaging
Imports System.IO
Imports DataservPlugin
Imports DataservSampling
Imports DataservImport
Imports DataservFileTemplate
Imports BeltadorTag
Imports BeltadorEngineerTools.OptionCodes
Imports Oracle.ManagedDataAccess.Client
Imports BeltadorCustomizations.WebServiceCalls

Partial Module modEngineCustomizations

    ''' <summary>
    ''' Each string is passed to IsEnabled and GetCustomization as the customization key. In the
    ''' operation blocks it is also the sequence name, the entry point and the operation name, so
    ''' changing a value changes which configuration entry is read and what the sequence is called.
    ''' </summary>
    Public Const SET_IPC3_FANSPEED_1 As String = "SET IPC3 FAN SPEED 1"
    Public Const SET_IPC3_FANSPEED_2 As String = "SET IPC3 FAN SPEED 2"
    Public Const OPEN_IPC3_COMMS As String = "OPEN IPC3 COMMS"
    Public Const DOWNLOAD_PM_FILE As String = "DOWNLOAD PM FILE"
    Public Const OPEN_LITEPORT_COMMS As String = "OPEN LITEPORT COMMS"

    Public Const READ_IPC3_FAN_SPEED As String = "READ IPC3 FAN SPEED"
    Public Const EVALUATE_IPC3_ITEMS As String = "EVALUATE IPC3 ITEMS"
    Public Const EVALUATE_LITEPORT_ITEMS As String = "EVALUATE LITEPORT ITEMS"

    ''' <summary>
    ''' This key only decides whether the serial scanner port is opened; no sequence is built for
    ''' it.
    ''' </summary>
    Public Const FENDENO_SERIAL_SCANNER As String = "FENDENO SERIAL SCANNER"

    Public Const READ_O As String = "READ O"
    Public Const READ_Y As String = "READ Y"

    ''' <summary>
    ''' Builds the pattern from 1-based character positions with Mid, putting "*" or "-" where
    ''' characters are left out. Mid returns a shorter or empty piece when the string is too short,
    ''' so short input gives a short pattern rather than an error. The branches are tested in order
    ''' and the first prefix that matches wins.
    ''' </summary>
    Private Function GetParamModel(ByVal Model As String) As String

        Dim sModel As String = ""

        ' For example, a "GEC" model gives characters 1 to 8, then "**", character 11, "-" and
        ' character 22, which is the same shape as the fallback at the end.
        If Mid(Model, 1, 3) = "GEC" Then
            sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 1) & "-" & Mid(Model, 22, 1)
        ElseIf Mid(Model, 1, 4) = "EXVF" Or Mid(Model, 1, 4) = "EXHF" Or Mid(Model, 1, 4) = "EXVG" Or Mid(Model, 1, 4) = "EXHG" Then
            sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
        ElseIf Mid(Model, 1, 4) = "DXHF" Or Mid(Model, 1, 4) = "DXVF" Or Mid(Model, 1, 4) = "DXHG" Or Mid(Model, 1, 4) = "DXVG" Then
            sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
        ElseIf Mid(Model, 1, 4) = "EXVE" Or Mid(Model, 1, 4) = "EXHE" Then
            ' Same layout as the EXVF/DXHF group, but with "1" in front of the pattern.
            sModel = "1" & Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
        ElseIf Mid(Model, 1, 4) = "EXWA" Then
            ' Integer.Parse throws if characters 5 to 7 are not digits, so these branches need a
            ' numeric size there. For example, "072" parses to 72, which reaches this first branch
            ' and uses character 15 instead of character 22.
            If Integer.Parse(Mid(Model, 5, 3)) >= 72 Then
                sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 15, 1) & "*" & Mid(Model, 26, 1)
            ElseIf Integer.Parse(Mid(Model, 5, 3)) = 48 Or Integer.Parse(Mid(Model, 5, 3)) = 18 Then
                sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
            Else
                sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 1) & "-" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
            End If
        ElseIf Mid(Model, 1, 3) = "GEV" Then
            ' When character 4 is "G", the size in characters 5 to 7 is never parsed, so a
            ' non-numeric size cannot throw on this path.
            If Mid(Model, 4, 1) = "G" Then
                sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
            Else
                If Integer.Parse(Mid(Model, 5, 3)) >= 72 Then
                    sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 15, 1) & "*" & Mid(Model, 26, 1)
                ElseIf Integer.Parse(Mid(Model, 5, 3)) = 48 Or Integer.Parse(Mid(Model, 5, 3)) = 18 Or Integer.Parse(Mid(Model, 5, 3)) = 30 Or Integer.Parse(Mid(Model, 5, 3)) = 36 Then
                    sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
                Else
                    sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 1) & "-" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
                End If
            End If
        ElseIf Mid(Model, 1, 4) = "EXWE" Then
            sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 15, 1)
        ElseIf Mid(Model, 1, 3) = "GEH" Then
            If Mid(Model, 4, 1) = "G" Then
                sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
            Else
                If Integer.Parse(Mid(Model, 5, 3)) >= 72 Then
                    ' For GEH sizes of 72 and above, the pattern skips the "**" and character 15
                    ' part. The result is characters 1 to 8, "**", characters 11 and 12, "*" and
                    ' character 26.
                    sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "*" & Mid(Model, 26, 1)
                ElseIf Integer.Parse(Mid(Model, 5, 3)) = 48 Or Integer.Parse(Mid(Model, 5, 3)) = 18 Then
                    sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2) & "**" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
                Else
                    sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 1) & "-" & Mid(Model, 22, 1) & "*" & Mid(Model, 26, 1)
                End If
            End If
        ElseIf Mid(Model, 1, 3) = "GET" Then
            ' Adds a "1" prefix only when characters 5 to 7 are "018" and character 10 is "B".
            ' Every other GET model keeps characters 1 to 8, "**" and characters 11 and 12.
            If Mid(Model, 5, 3) = "018" And Mid(Model, 10, 1) = "B" Then
                sModel = "1" & Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2)
            Else
                sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 2)
            End If
        ElseIf Mid(Model, 1, 3) = "GER" Or Mid(Model, 1, 3) = "VSV" Or Mid(Model, 1, 3) = "VSH" Then
            ' These prefixes keep only the first eight characters with no wildcards.
            sModel = Mid(Model, 1, 8)
        ElseIf Mid(Model, 1, 3) = "GWS" Then
            ' Keeps characters 1 to 3, puts "*" in place of character 4, then appends characters 5
            ' to 9.
            sModel = (Mid(Model, 1, 3) & "*" & Mid(Model, 5, 5))

        ElseIf Mid(Model, 1, 3) = "GSJ" Then
            ' Yields characters 1 to 6, "*", character 8, "**" and character 15.
            sModel = String.Format("{0}*{1}**{2}", Mid(Model, 1, 6), Mid(Model, 8, 1), Mid(Model, 15, 1))


        Else

            sModel = Mid(Model, 1, 8) & "**" & Mid(Model, 11, 1) & "-" & Mid(Model, 22, 1)
        End If

        Return sModel

    End Function

    ''' <summary>
    ''' Lookup the Parameter Database 'ModelNum' based upon the Charge units Model
    ''' </summary>
    Public Function GetParameterModelNumber(sModel As String, cn As Oracle.ManagedDataAccess.Client.OracleConnection) As String
        ' Stays empty if reading the return value throws, so callers get "" as the failure result.
        Dim sP_ModelNumber As String = ""
        Dim cmd As OracleCommand
        cmd = cn.CreateCommand
        ' Runs a database stored function whose result comes back through the return-value
        ' parameter instead of a result set.
        cmd.CommandText = "dbo.briraria_mfg_equipment.getcharge_param_model"
        cmd.CommandType = CommandType.StoredProcedure
        ' ODP.NET binds parameters by position unless BindByName is set, so the return-value
        ' parameter is added first, ahead of the input.
        cmd.Parameters.Add("retval", OracleDbType.Varchar2, 50).Direction = ParameterDirection.ReturnValue
        cmd.Parameters.Add("ModelNum", OracleDbType.Varchar2, 50).Value = sModel
        ' This call sits outside the Try, so database errors during execution go straight to the
        ' caller; only reading the result is guarded.
        cmd.ExecuteNonQuery()
        Try
            sP_ModelNumber = cmd.Parameters("retval").Value.ToString
            AllBeltadorLog.AddLogItem(String.Format("BRIRARIA DB Model Translation Success: Function: '{0}', Input ModelNum: '{1}', Result Model: '{2}'", cmd.CommandText, sModel, sP_ModelNumber), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
        Catch ex As Exception
            ' The failure is logged at Info level with the exception text and stack. The method
            ' then still returns the empty model number.
            AllBeltadorLog.AddLogItem(String.Format("BRIRARIA DB Model Translation Error: Function: '{0}', ModelNum: '{1}', retval: '{2}'", cmd.CommandText, sModel, sP_ModelNumber), LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        cmd.Dispose()
        Return sP_ModelNumber
    End Function

    ''' <summary>
    ''' Query Parameter Database to get the Charge amount in 'LB'.
    ''' </summary>
    Public Sub GetChargeAmountsFromParameterDatabase(sParamModelNumber As String, ByRef sngCharge1 As Single, ByRef sngCharge2 As Single, cn As Oracle.ManagedDataAccess.Client.OracleConnection)


        ' Uses the bind variable :ModelNumber, filled from the parameter below, so the model
        ' number is never spliced into the SQL text.
        Dim sql As String = "SELECT CHARGE_1_WEIGHT, CHARGE_2_WEIGHT FROM DBO.TEST_PARAMS WHERE MODELNUMBER=:ModelNumber"

        Dim cmd As OracleCommand
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("ModelNumber", OracleDbType.Varchar2).Value = sParamModelNumber

        Dim da As New OracleDataAdapter
        Dim ds As New DataSet
        Try
        da.SelectCommand = cmd
        ' Fill creates the first table in the DataSet; the code below reads only table 0.
        da.Fill(ds)

        ' The caller's connection is left open. The adapter and command are disposed at the end.
        sngCharge1 = 0
        ' Both outputs are reset only after Fill succeeds. If the query throws, the caller's ByRef
        ' values stay as they were and the exception passes through the Finally.
        sngCharge2 = 0
        ' Logs the first row's weights whenever there are rows at all, including the duplicate-row
        ' case that is handled below.
        If ds.Tables(0).Rows.Count > 0 Then
            AllBeltadorLog.AddLogItem(String.Format("Charge Values returned: {0}, {1}",
                                                    ds.Tables(0).Rows(0)("CHARGE_1_WEIGHT"),
                                                    ds.Tables(0).Rows(0)("CHARGE_2_WEIGHT")),
                                      LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        End If
        ' Weights are assigned only for exactly one row. With zero rows, or two matching rows,
        ' both outputs stay 0 even though the two-row case was logged above.
        If ds.Tables(0).Rows.Count = 1 Then
            ' CSng throws on a DBNull column, and that exception reaches the caller after the
            ' adapter and command are disposed.
            sngCharge1 = CSng(ds.Tables(0).Rows(0)("CHARGE_1_WEIGHT"))
            sngCharge2 = CSng(ds.Tables(0).Rows(0)("CHARGE_2_WEIGHT"))
        End If
        Finally
            da.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Records a pass or fail for one circuit of one serial number through a stored procedure,
    ''' using a connection it opens and always closes itself.
    ''' </summary>
    Public Sub UpdateShopFloor(sSerial As String, iCircuit As Integer, bPassed As Boolean, ConnectionString As String)
        Dim cn As OracleConnection = OpenBrirariaConnection(ConnectionString)
        Try
        Dim sValue As String
        ' A pass is written as "C" and a fail as "F"; no other value is sent.
        If bPassed Then
            sValue = "C"
        Else
            sValue = "F"
        End If
        Dim cmd As OracleCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "dbo.briraria_mfg_equipment.update_charge"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("in_SerialNumber", OracleDbType.Varchar2, 250).Value = sSerial
        cmd.Parameters.Add("in_Circuit", OracleDbType.Int32).Value = iCircuit
        cmd.Parameters.Add("in_Value", OracleDbType.Varchar2, 250).Value = sValue
        ' Any database exception here propagates, but the Finally still closes and disposes the
        ' connection.
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Add Melremex Fendeno project Manual Operations
    ''' </summary>
    Public Sub AddManualOperations_MelremexFendenoTetraCOMMS()
        ' Every block below reads from the same shared handler instance.
        Dim mCustomizationHandler As BeltadorCustomizations.CustomizationHandler = BeltadorCustomizations.CustomizationHandler.GetInstance()

        ' Sets IPC3 Fan Speed 1
        If mCustomizationHandler.IsEnabled(SET_IPC3_FANSPEED_1) Then
            ' CustomData is split on "|". Field 0 is the PLC tag name and field 1 is the value
            ' that triggers the operation, so "A|B" watches tag A for value B. Fewer than two
            ' fields throws IndexOutOfRangeException, which aborts the rest of the registrations.
            Dim customData() As String = mCustomizationHandler.GetCustomization(SET_IPC3_FANSPEED_1).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(SET_IPC3_FANSPEED_1)
            seq.EntryPoint = SET_IPC3_FANSPEED_1
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            ' A PerformCustomAction operation fires when the PLC tag reaches the configured value.
            ' The prompt text and prompt type passed here are empty and Information.
            Dim mOperation As Operation = New Operation(SET_IPC3_FANSPEED_1, Operation.OperationType.PerformCustomAction, "Set IPC3 Fan Speed 1", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            ' Adds the sequence to the shared manual-operations list.
            AllBeltadorManualOperations.Add(seq)
        End If


        ' Sets IPC3 Fan Speed 2
        If mCustomizationHandler.IsEnabled(SET_IPC3_FANSPEED_2) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(SET_IPC3_FANSPEED_2).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(SET_IPC3_FANSPEED_2)
            seq.EntryPoint = SET_IPC3_FANSPEED_2
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(SET_IPC3_FANSPEED_2, Operation.OperationType.PerformCustomAction, "Set IPC3 Fan Speed 2", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If


        ' Read IPC3 Fan Speed
        If mCustomizationHandler.IsEnabled(READ_IPC3_FAN_SPEED) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(READ_IPC3_FAN_SPEED).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(READ_IPC3_FAN_SPEED)
            seq.EntryPoint = READ_IPC3_FAN_SPEED
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(READ_IPC3_FAN_SPEED, Operation.OperationType.PerformCustomAction, "Read IPC3 Fan Speed", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If

        ' Gets an O on the IPC3
        If mCustomizationHandler.IsEnabled(READ_O) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(READ_O).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(READ_O)
            seq.EntryPoint = READ_O
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(READ_O, Operation.OperationType.PerformCustomAction, "Read O", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If

        ' Gets an Y on the IPC3
        If mCustomizationHandler.IsEnabled(READ_Y) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(READ_Y).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(READ_Y)
            seq.EntryPoint = READ_Y
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(READ_Y, Operation.OperationType.PerformCustomAction, "Read Y", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If

        ' Open IPC3 Comms
        If mCustomizationHandler.IsEnabled(OPEN_IPC3_COMMS) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(OPEN_IPC3_COMMS).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(OPEN_IPC3_COMMS)
            seq.EntryPoint = OPEN_IPC3_COMMS
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            ' The constant doubles as the operation description here, where most other blocks pass
            ' a readable label.
            Dim mOperation As Operation = New Operation(OPEN_IPC3_COMMS, Operation.OperationType.PerformCustomAction, OPEN_IPC3_COMMS, Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If


        ' The same key also registers a second sequence, so enabling OPEN_IPC3_COMMS adds two
        ' entries.
        If mCustomizationHandler.IsEnabled(OPEN_IPC3_COMMS) Then


            ' This sequence is named with a "_FAILED" suffix and no EntryPoint is set. It does not
            ' read CustomData.
            Dim seq As Sequence = New Sequence(OPEN_IPC3_COMMS & "_FAILED")
            ' A fixed trigger is used: a Prompt_OK with Critical severity fires when the
            ' CommOpenFail tag equals the literal 1, independent of any configuration.
            Dim mOperation As Operation = New Operation("Failed To Open COMM Port", Operation.OperationType.Prompt_OK, "The COMM Port Failed To Open", Operation.TriggerTypes.PLCValue, "TAGGROUP::DATASERVTAGS::TAG::CommOpenFail", "LITERAL::1", "The COMM Port Failed TypeOf Open", Prompt.PromptTypes.Critical, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If


        If mCustomizationHandler.IsEnabled(EVALUATE_IPC3_ITEMS) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(EVALUATE_IPC3_ITEMS).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(EVALUATE_IPC3_ITEMS)
            seq.EntryPoint = EVALUATE_IPC3_ITEMS
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(EVALUATE_IPC3_ITEMS, Operation.OperationType.PerformCustomAction, "Evaluate IPC3 ITEMS", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If

        If mCustomizationHandler.IsEnabled(EVALUATE_LITEPORT_ITEMS) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(EVALUATE_LITEPORT_ITEMS).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(EVALUATE_LITEPORT_ITEMS)
            seq.EntryPoint = EVALUATE_LITEPORT_ITEMS
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(EVALUATE_LITEPORT_ITEMS, Operation.OperationType.PerformCustomAction, "Evaluate LITEPORT ITEMS", Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If

        ' Open Liteport Comms
        If mCustomizationHandler.IsEnabled(OPEN_LITEPORT_COMMS) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(OPEN_LITEPORT_COMMS).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(OPEN_LITEPORT_COMMS)
            seq.EntryPoint = OPEN_LITEPORT_COMMS
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(OPEN_LITEPORT_COMMS, Operation.OperationType.PerformCustomAction, OPEN_LITEPORT_COMMS, Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If

        ' Download PM File
        If mCustomizationHandler.IsEnabled(DOWNLOAD_PM_FILE) Then
            Dim customData() As String = mCustomizationHandler.GetCustomization(DOWNLOAD_PM_FILE).CustomData.Split("|"c)

            Dim seq As Sequence = New Sequence(DOWNLOAD_PM_FILE)
            seq.EntryPoint = DOWNLOAD_PM_FILE
            Dim currentInPLCTagName As String = customData(0)
            Dim currentInPLCTagValue As String = customData(1)
            Dim mOperation As Operation = New Operation(DOWNLOAD_PM_FILE, Operation.OperationType.PerformCustomAction, DOWNLOAD_PM_FILE, Operation.TriggerTypes.PLCValue, currentInPLCTagName, currentInPLCTagValue, "", Prompt.PromptTypes.Information, "")
            seq.Operations.Add(mOperation)
            AllBeltadorManualOperations.Add(seq)
        End If


        ' Opens the scanner only when its customization is enabled. Field 0 of CustomData is the
        ' port number, so "3" becomes "COM3".
        If mCustomizationHandler.IsEnabled(FENDENO_SERIAL_SCANNER) Then
            AllBeltadorLog.AddLogItem("Configuring Fendeno Scanner", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            Dim customdata() As String = mCustomizationHandler.GetCustomization(FENDENO_SERIAL_SCANNER).CustomData.Split("|"c)

            ' Replaces the module-level port object, which SendMyKeys reads when data arrives.
            fendenoscanner = New OpenNETCF.IO.Ports.SerialPort

            fendenoscanner.PortName = "COM" & customdata(0)
            ' The line settings are fixed at 38400 baud, 8 data bits, no parity and one stop bit;
            ' only the port number is configurable.
            fendenoscanner.BaudRate = 38400
            fendenoscanner.StopBits = OpenNETCF.IO.Ports.StopBits.One
            fendenoscanner.Parity = OpenNETCF.IO.Ports.Parity.None
            fendenoscanner.DataBits = 8
            Try
                fendenoscanner.Open()
                ' Clears bytes that arrived before the handler is attached, so stale input is not
                ' typed.
                fendenoscanner.DiscardInBuffer()
                ' The handler is attached only after Open succeeds, so a failed open leaves no
                ' receive handling.
                AddHandler fendenoscanner.ReceivedEvent, AddressOf SendMyKeys
            Catch ex As Exception
                ' A failure is reported in a message display, and the method ends with the scanner
                ' inactive.
                Dim md As New MessageDisplay("Failed to open serial port",
                                                             "Failed to open serial port " & fendenoscanner.PortName & ", serial scanner inactive",
                                                             Theme.Themes.Error, ButtonType.Okay, Nothing)
                Exit Sub
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Set during setup and read by SendMyKeys on each receive event.
    ''' </summary>
    Dim fendenoscanner As OpenNETCF.IO.Ports.SerialPort
    ''' <summary>
    ''' Serializes receive events so overlapping bursts cannot interleave their reads and
    ''' keystrokes.
    ''' </summary>
    Dim seriallock As New Object
    ''' <summary>
    ''' Reads all bytes currently available, decodes them as ASCII and types them into the focused
    ''' window with SendKeys.
    ''' </summary>
    Private Sub SendMyKeys(ByVal sender As Object, ByVal e As OpenNETCF.IO.Ports.SerialReceivedEventArgs)
        SyncLock seriallock
            AllBeltadorLog.AddLogItem("Receiving Serial Data on Fendeno Scanner", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            Try
                ' The upper bound is BytesToRead minus 1. Zero available bytes gives an empty
                ' array, which leads to an empty string and no keystrokes.
                Dim ColData(fendenoscanner.BytesToRead - 1) As Byte
                fendenoscanner.Read(ColData, 0, ColData.Length)
                Dim mResponse As String = System.Text.Encoding.ASCII.GetString(ColData)

                ' SendKeys treats parentheses as grouping characters, so wrapping each one in
                ' braces makes it type literally.
                mResponse = Replace(mResponse, ")", "{)}")
                mResponse = Replace(mResponse, "(", "{(}")

                ' Collapses runs of blank lines. For example, "A" followed by three CRLF pairs
                ' becomes "A" followed by one CRLF.
                While mResponse.Contains(vbCrLf & vbCrLf)
                    mResponse = Replace(mResponse, vbCrLf & vbCrLf, vbCrLf)
                End While
                ' Each remaining CRLF becomes a single carriage return, so one keystroke ends each
                ' line instead of two characters.
                mResponse = Replace(mResponse, vbCrLf, vbCr)

                ' SendWait blocks until the target application has processed the keys, while the
                ' lock is still held.
                SendKeys.SendWait(mResponse)

                ' The 100 ms pause also runs inside the lock, spacing out successive bursts.
                Threading.Thread.Sleep(100)
            Catch ex As Exception

                ' Errors are logged and swallowed so the receive handler stays attached for later
                ' data.
                AllBeltadorLog.AddLogItem("Failed To send String.", LogItem.DataservEvents.ScanItemValidationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End SyncLock

    End Sub


End Module
