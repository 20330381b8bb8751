' Builds programming images for units and manages the serial links used to talk to them.
' GetPMFileBytes finds a model's OPM file either through an Oracle bill-of-materials query or in a
' local folder. CompileOPMDownload then merges two fixed PMX files with that OPM file into one
' padded binary, stamps serial, model and programmed number into 16-byte header fields, and writes
' a two-byte checksum after them. DoCustomTetraCommEvent sends comm requests to IPC3 or LitePort
' readers, to an XMODEM download, or to a raw IPC3 command; these share the module-level messager
' fields, and each start routine shuts an existing instance down first. The module also holds an
' Oracle-backed operator security check and two string-based binary conversions.
Imports System.IO
Imports System.Threading
Imports System.Text
Imports AlveZa.Components.Tags
Imports DataservTetraCOMM
Imports AlveZa.Global
Imports DataservCustomizations
Imports DataservLog
Imports SerialPort
Imports AlveZa.Components.Cycles
Imports AlveZa.Components.Cycles.CycleAction
Imports DataservParseEngine
Imports BeltadorCommandLine.BeltadorCommandLine
Imports BeltadorAnalytics.Components
Imports IPAddressUtility
Imports AlveZa.Components
Imports BeltadorDesktopStream
Imports DataservCommunications
Imports BeltadorTag
Imports AlveZa.BeltadorGlobal
Imports AlveZa.GlobalMethods
Imports DataservCycle
Imports Oracle.ManagedDataAccess.Client

Partial Module modEngineCustomizations
    ''' <summary>
    ''' Module-wide links shared by every start, shutdown and event routine below; the shutdown
    ''' routines set them back to Nothing, and the start routines replace them.
    ''' </summary>
    Public IPC3Messager As IPC3Messager
    Public G5Messager As LitePortMessager
    Public XModemDownloader As XModemDownloader

    ''' <summary>
    ''' Returns the compiled image, or Nothing when the connection cannot open, the OPM file is
    ''' missing, the query still fails after its retries, the programmed number is blank, or
    ''' compiling throws. retryCounter counts the recursive retries made from the query's Catch
    ''' block and starts at 0.
    ''' </summary>
    Public Function GetPMFileBytes(ByVal SerialNumber As String, ByVal ModelNumber As String, Optional ByVal retryCounter As Integer = 0) As Byte()
        Dim TempFileLocation As String = ""
        Dim UnprogrammedNumber As String = ""
        Dim ProgrammedNumber As String = ""
        Dim PMFileBytes As Byte() = Nothing
        ' The environment item is parsed through RegularExpression.Parse and cast; if it is
        ' missing, the cast or CBool throws before anything else runs.
        Dim UseOracle As Boolean = CBool(CType(RegularExpression.Parse("ENVIRONMENT::GetOPMFileNameFromOracle", Nothing), DataservEnvironmentItem).Value)

        'Make sure the failure tags exist so we dont have KeyNotFoundExceptions
        Dim lastFailureTag As New Tag("LastOracleFailure", "DATASERVTAGS", "", Tag.Tag_Type.STR, 0, "", Nothing)
        ' Both tags are built here so that OracleFailure, which looks them up by group and name,
        ' finds them; they are added only when the tag list does not already hold them.
        Dim failureCounter As New Tag("OracleFailureCounter", "DATASERVTAGS", "", Tag.Tag_Type.Real, 0, "", Nothing)

        If (AllBeltadorTaglist.Tag(lastFailureTag.FullName) Is Nothing) Then
            AllBeltadorTaglist.AddOrUpdateIfNew(lastFailureTag)
        End If

        If (AllBeltadorTaglist.Tag(failureCounter.FullName) Is Nothing) Then
            AllBeltadorTaglist.AddOrUpdateIfNew(failureCounter)
        End If

        'Below here is the actual OPM getter
        If UseOracle Then
            ' -1 turns retries off. It stays in place when OPMOracleRetryCount is missing or is
            ' not an integer, because the empty Catch swallows the conversion error.
            Dim OracleRetry As Integer = -1
            Try
                OracleRetry = CInt(CType(RegularExpression.Parse("ENVIRONMENT::OPMOracleRetryCount", Nothing), DataservEnvironmentItem).Value)
            Catch ex As Exception
            End Try

            Dim OPMFilePath As String = AllBeltadorEnvironmentItems.Item("OPMFilePath").Value
            ' Adds a trailing separator. Path.Combine would join correctly either way.
            If Not OPMFilePath.EndsWith("\") Then OPMFilePath &= "\"
            AllBeltadorLog.AddLogItem("Using ORACLE to lookup PM File Entry", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            'Get the oracle connection string
            Dim sOraConnString As String = AllBeltadorEnvironmentItems.Item("OPMOracleConnectionString").Value
            ' PROGRAMMED rows are outer-joined with the (+) marker to UNPROGRAMMED and REPLICATION
            ' rows, so a model with only a programmed part still returns a row with a blank
            ' UNPROGRAMMED. REPLICATION falls back to 2 through NVL. The model number is bound as
            ' :ItemNumber, not joined into the text.
            Dim sSQL As String = "Select ITEM_NUMBER, PROGRAMMED, UNPROGRAMMED, REPLICATION FROM(" &
                "Select prg.model_nbr As item_number, " &
                "         prg.comp_part_nbr As PROGRAMMED, " &
                "         unprg.comp_part_nbr As UNPROGRAMMED, " &
                "         NVL (rep.comp_part_nbr, 2) AS REPLICATION " &
                "   FROM (SELECT model_nbr, comp_part_nbr" &
                "           FROM flat_bill" &
                "          WHERE part_desc Like 'PM_PROG%') prg, " &
                "        (SELECT model_nbr, comp_part_nbr" &
                "           FROM vmdfowner.fmlia_flat_bill" &
                "          WHERE part_desc LIKE 'PM_UNP%') unprg, " &
                "        (SELECT model_nbr," &
                "                REPLACE (comp_part_nbr, 'PM-IMAGES=', '') AS comp_part_nbr" &
                "           FROM vmdfowner.fmlia_flat_bill" &
                "          WHERE part_desc LIKE 'PM_REP%') rep " &
                "  WHERE     prg.model_nbr = unprg.model_nbr(+) " &
                "        AND prg.model_nbr = rep.model_nbr(+))" &
                "WHERE ITEM_NUMBER = :ItemNumber"

            ' The connection is closed in the Finally of the query block, not with Using; an Open
            ' failure returns before that block is reached.
            Dim connection As New OracleConnection()
            connection.ConnectionString = sOraConnString
            Try
                'Open the connection
                connection.Open()
            Catch cEx As Exception
                OracleFailure()
                AllBeltadorLog.AddLogItem("Could not open oracle connection to download PM Module Data", LogItem.DataservEvents.DatabaseConnectionFailed, cEx.Message, cEx.StackTrace, LogLevel.Info)
                Return Nothing
            End Try

            Try
                'Run the SQL statement
                Dim oraCommand As New OracleCommand

                oraCommand.CommandType = CommandType.Text
                oraCommand.CommandText = sSQL
                oraCommand.Connection = connection
                oraCommand.Parameters.Add("ItemNumber", OracleDbType.Varchar2).Value = ModelNumber

                Dim oraAdapter As New OracleDataAdapter(oraCommand)
                Dim oraDS As New DataSet()
                oraAdapter.Fill(oraDS)

                ' Exactly one row is accepted. Zero or several rows only log, and ProgrammedNumber
                ' stays empty, so the blank check further down throws and the method returns
                ' Nothing.
                If oraDS.Tables(0).Rows.Count = 1 Then
                    ' It is expected to get one OPM file, but error if there is more than one etc.

                    TempFileLocation = IO.Path.Combine(OPMFilePath, oraDS.Tables(0).Rows(0).Item("PROGRAMMED").ToString & ".opm")
                    AllBeltadorLog.AddLogItem("Looking for '" & TempFileLocation & ".opm' PM File", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                    UnprogrammedNumber = oraDS.Tables(0).Rows(0).Item("UNPROGRAMMED").ToString
                    ProgrammedNumber = oraDS.Tables(0).Rows(0).Item("PROGRAMMED").ToString


                    ' The file is only checked for existence here; CompileOPMDownload reads it
                    ' later.
                    Try
                        'Check to see if the module OPM file exists
                        If (IO.File.Exists(TempFileLocation)) Then
                            ' do nothing
                        Else
                            AllBeltadorLog.AddLogItem("File '" & TempFileLocation & "' Not found in source directory '" & OPMFilePath & "'", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                            Return Nothing
                        End If
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem("Failed to copy .OPM File", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                        Return Nothing
                    End Try
                Else
                    AllBeltadorLog.AddLogItem("ORACLE RETURNED NOTHING PM RELATED", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
                End If
            Catch oPlcEx As Exception
                ' Each failed attempt updates the failure tags. With OPMOracleRetryCount = 2,
                ' attempts run with retryCounter 0, 1 and 2. The third failure finds 2 < 2 false,
                ' logs and returns Nothing, so there are three attempts in all. The recursive call
                ' runs inside this Catch, before this attempt's Finally closes its connection.
                OracleFailure()
                If OracleRetry > 0 Then
                    If retryCounter < OracleRetry Then
                        AllBeltadorLog.AddLogItem(String.Format("Error Executing PM Oracle Command -- Retry Active -- Attempt {0}", retryCounter), LogItem.DataservEvents.DatabaseReadFailed, oPlcEx.Message, oPlcEx.StackTrace, LogLevel.Info)
                        Return GetPMFileBytes(SerialNumber, ModelNumber, retryCounter + 1)
                    End If
                End If
                AllBeltadorLog.AddLogItem("Error Executing PM Oracle Command", LogItem.DataservEvents.DatabaseReadFailed, oPlcEx.Message, oPlcEx.StackTrace, LogLevel.Info)
                Return Nothing
            Finally
                connection.Close()
            End Try
        Else
            ' Without Oracle, the file name is the model number plus ".opm" in
            ' NoOracleOPMFilePath, and UnprogrammedNumber stays an empty string.
            Dim NoOraclePath As String = AllBeltadorEnvironmentItems.Item("NoOracleOPMFilePath").Value
            If Not NoOraclePath.EndsWith("\") Then NoOraclePath &= "\"

            Dim PMFullName As String = IO.Path.Combine(NoOraclePath, ModelNumber & ".opm")
            Try
                AllBeltadorLog.AddLogItem("Local OPM File is: '" & PMFullName & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                TempFileLocation = PMFullName
                AllBeltadorLog.AddLogItem("Local OPM File Name Retrieved", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Failed to retrieve Local OPM file name.", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End If

        Try
            ' Without Oracle, ProgrammedNumber is the caller's model number; with it, the
            ' PROGRAMMED part Oracle gave. ModelNumber is then replaced by the model scanned into
            ' the running cycle. A blank programmed number ends in the Catch below and returns
            ' Nothing.
            If Not UseOracle Then ProgrammedNumber = ModelNumber

            ' Builds an error MessageDisplay, then throws, so the Catch below logs and returns
            ' Nothing instead of compiling with an empty header field.
            If String.IsNullOrEmpty(ProgrammedNumber) Then
                Dim warningMessage As New BeltadorMessaging.MessageDisplay("Programmed Number is BLANK", BeltadorMessaging.Theme.Themes.[Error], BeltadorMessaging.ButtonType.Okay, Nothing)
                Throw New InvalidDataException("Programmed Number is BLANK")
            End If
            ModelNumber = AllBeltadorTaglist.Tag("TAGGROUP::SpecialStreams::TAG::RunningCycle.RuntestCycle.SCANITEM.Model").Value.ToString

            'Read the contents of the file into a stream
            'Also compiles the PMX file 
            PMFileBytes = CompileOPMDownload(ModelNumber, SerialNumber, UnprogrammedNumber, ProgrammedNumber, TempFileLocation)

        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed to compile PMX file for download.", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            PMFileBytes = Nothing
        End Try

        Return PMFileBytes

    End Function

    ''' <summary>
    ''' Runs the same query as GetPMFileBytes and returns the full OPM path for exactly one row, or
    ''' Nothing otherwise. The return type is left as Object. A failed Open returns Nothing and
    ''' updates the failure tags. A failed Fill is not caught here and goes to the caller after the
    ''' connection closes. Whether the file exists is not checked.
    ''' </summary>
    Public Function GetOracleOpmPathByModel(ByVal model As String)

        Dim OPMFilePath As String = AllBeltadorEnvironmentItems.Item("OPMFilePath").Value
        If Not OPMFilePath.EndsWith("\") Then OPMFilePath &= "\"
        AllBeltadorLog.AddLogItem("Using ORACLE to lookup PM File Entry", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        'Get the oracle connection string
        Dim sOraConnString As String = AllBeltadorEnvironmentItems.Item("OPMOracleConnectionString").Value
        Dim sSQL As String = "Select ITEM_NUMBER, PROGRAMMED, UNPROGRAMMED, REPLICATION FROM(" &
            "Select prg.model_nbr As item_number, " &
            "         prg.comp_part_nbr As PROGRAMMED, " &
            "         unprg.comp_part_nbr As UNPROGRAMMED, " &
            "         NVL (rep.comp_part_nbr, 2) AS REPLICATION " &
            "   FROM (SELECT model_nbr, comp_part_nbr" &
            "           FROM flat_bill" &
            "          WHERE part_desc Like 'PM_PROG%') prg, " &
            "        (SELECT model_nbr, comp_part_nbr" &
            "           FROM vmdfowner.fmlia_flat_bill" &
            "          WHERE part_desc LIKE 'PM_UNP%') unprg, " &
            "        (SELECT model_nbr," &
            "                REPLACE (comp_part_nbr, 'PM-IMAGES=', '') AS comp_part_nbr" &
            "           FROM vmdfowner.fmlia_flat_bill" &
            "          WHERE part_desc LIKE 'PM_REP%') rep " &
            "  WHERE     prg.model_nbr = unprg.model_nbr(+) " &
            "        AND prg.model_nbr = rep.model_nbr(+))" &
            "WHERE ITEM_NUMBER = :ItemNumber"

        Dim connection As New OracleConnection()
        connection.ConnectionString = sOraConnString
        Try
            'Open the connection
            connection.Open()

        Catch cEx As Exception
            OracleFailure()
            AllBeltadorLog.AddLogItem("Could not open oracle connection to download PM Module Data", LogItem.DataservEvents.DatabaseConnectionFailed, cEx.Message, cEx.StackTrace, LogLevel.Info)
            Return Nothing
        End Try

        'Run the SQL statement
        Dim oraCommand As New OracleCommand

        oraCommand.CommandType = CommandType.Text
        oraCommand.CommandText = sSQL
        oraCommand.Connection = connection
        oraCommand.Parameters.Add("ItemNumber", OracleDbType.Varchar2).Value = model

        Dim oraAdapter As New OracleDataAdapter(oraCommand)
        Dim oraDS As New DataSet()
        Try
            oraAdapter.Fill(oraDS)
        Finally
            connection.Close()
        End Try

        ' Zero or several matching rows both give Nothing, the same rule GetPMFileBytes uses.
        If oraDS.Tables(0).Rows.Count = 1 Then
            Return IO.Path.Combine(OPMFilePath, oraDS.Tables(0).Rows(0).Item("PROGRAMMED").ToString & ".opm")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores the current time as text and adds 1 to the counter. It relies on both tags already
    ''' being in the tag list, which GetPMFileBytes ensures; GetOracleOpmPathByModel calls it
    ''' without adding them.
    ''' </summary>
    Private Sub OracleFailure()
        Dim lastFailureTag As Tag = AllBeltadorTaglist.Tag("DATASERVTAGS", "LastOracleFailure")
        Dim failureCounter As Tag = AllBeltadorTaglist.Tag("DATASERVTAGS", "OracleFailureCounter")

        lastFailureTag.Value = Date.Now.ToString
        failureCounter.Value += 1
    End Sub

    ''' <summary>
    ''' Returns a task that completes with 0 at once; KillToken is not read.
    ''' </summary>
    Public Function EvaluateTetraItems(KillToken As CancellationTokenSource) As Task(Of Integer)
        Return Task.Run(Function()

                            Return 0
                        End Function)
    End Function


    ''' <summary>
    ''' Same as EvaluateTetraItems: a task that yields 0 without using KillToken.
    ''' </summary>
    Public Function EvaluateLiteportItems(KillToken As CancellationTokenSource) As Task(Of Integer)
        Return Task.Run(Function()

                            Return 0
                        End Function)
    End Function

    ''' <summary>
    ''' Reads the entries of PM_Model.pmx, Unit_Model_Serial.pmx and then FileName, in that order,
    ''' into one list and writes them as a padded binary. Header fields are then overwritten:
    ''' programmed number at 80–95, model at 96–111 and serial at 112–127. The checksum goes at 142
    ''' (high byte) and 143 (low byte). The binary must be at least 144 bytes long, or these writes
    ''' fail.
    ''' </summary>
    Public Function CompileOPMDownload(ByVal UnitModel As String, ByVal UnitSerial As String, ByVal UnprogrammedNumber As String, ByVal ProgrammedNumber As String, ByVal FileName As String) As Byte()

        ' UTF-8 gives one byte per ASCII character, so a 20-character serial keeps only its first
        ' 16 bytes once inserted.
        Dim tmpUnitSerial As Byte() = System.Text.Encoding.UTF8.GetBytes(UnitSerial)
        Dim tmpUnitModel As Byte() = System.Text.Encoding.UTF8.GetBytes(UnitModel)
        Dim tmpUnprogrammedNumber As Byte() = System.Text.Encoding.UTF8.GetBytes(UnprogrammedNumber)
        Dim tmpProgrammedNumber As Byte() = System.Text.Encoding.UTF8.GetBytes(ProgrammedNumber)

        Dim PMFilePath As String = AlveZa.Global.Configuration.ConfigurationDataPath & "PM_Model.pmx"
        Dim ModelSpecificFilePath As String = AlveZa.Global.Configuration.ConfigurationDataPath & "Unit_Model_Serial.pmx"

        'Read the files...
        Dim ListOfEntries As List(Of PM_Builder.PmxEntry) = New List(Of PM_Builder.PmxEntry)
        ' A read failure on any of the three files throws to the caller; GetPMFileBytes catches it
        ' and returns Nothing.
        Dim FileLocations As String() = {PMFilePath, ModelSpecificFilePath, FileName}
        For Each FileLocation As String In FileLocations
            Console.WriteLine(FileLocation)
            ListOfEntries.AddRange(PM_Builder.PmxConverter.GetEntries(PM_Builder.PmxConverter.ReadData(FileLocation)))
        Next

        Dim PMContentsBinary As Byte() = PM_Builder.PmxConverter.WritePaddedBinary(ListOfEntries)
        ' The three 16-byte ranges do not overlap, so their order does not matter. The checksum,
        ' however, must be computed after all three are written, because it covers them.
        InsertAsciiBytes(tmpUnitSerial, PMContentsBinary, 112)
        InsertAsciiBytes(tmpUnitModel, PMContentsBinary, 96)
        InsertAsciiBytes(tmpProgrammedNumber, PMContentsBinary, 80)

        'Start to calculate the OPM crc
        Dim OPMCRCData As Byte() = TetraGlobals.GetSubBytes(80, 141, PMContentsBinary)
        Console.WriteLine(BitConverter.ToString(OPMCRCData))
        Dim CalculatedCRC As Byte() = CalcMelremexOPMCRC(OPMCRCData)

        ' High byte first, then low byte, as CalcMelremexOPMCRC returns them.
        PMContentsBinary(142) = CalculatedCRC(0)
        PMContentsBinary(143) = CalculatedCRC(1)

        'Return the compiled content bytes
        Return PMContentsBinary

    End Function

    ''' <summary>
    ''' An employee code equal, in any letter case, to the environment item
    ''' ServiceOperatorEmployeeCode returns True without querying the database; without that item
    ''' every code is checked. While that item is set, a Nothing employee code throws at ToUpper.
    ''' </summary>
    Public Function getEmployeeFullSecurity(ByVal employeeCode As String, Optional ByVal applicationName As String = "AHRUNTEST", Optional ByVal securityName As String = "UVDL Manuf Final Assembly Run Test Certification") As Boolean


        'always pass for the service operator the environment names
        Dim serviceOperatorCode As String = AllBeltadorEnvironmentItems("ServiceOperatorEmployeeCode")?.ToString
        If Not String.IsNullOrEmpty(serviceOperatorCode) AndAlso employeeCode.ToUpper = serviceOperatorCode.ToUpper Then
            Return True
        End If

        '------------------------------------------------------------------------------
        'CONFIG ITEMS
        '------------------------------------------------------------------------------
        Dim facilityCode As String = "VDL"
        ' The upper-cased, trimmed machine name is sent to the stored procedure as the
        ' workstation, so the same operator can pass on one PC and fail on another.
        Dim workstationName As String = Trim(System.Environment.MachineName.ToUpper)
        '------------------------------------------------------------------------------
        Dim orConn As New OracleConnection(AllBeltadorEnvironmentItems("OperatorSecurityConnectionString").Value.ToString)
        Dim orDs As New DataSet

        AllBeltadorLog.AddLogItem("FC=" & facilityCode & ", app=" & applicationName & ", pc=" & workstationName, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Try
            orConn.Open()
            AllBeltadorLog.AddLogItem("custom security DB opened" & workstationName, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed to open connection to Oracle database for Operator Security Check", LogItem.DataservEvents.DatabaseConnectionFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            Return False
        End Try

        ' ODP.NET binds parameters by position unless BindByName is set, so the order of the Add
        ' calls below must match the procedure's parameter list.
        Using orCmd As New OracleCommand
            Dim facility_code As New Oracle.ManagedDataAccess.Client.OracleParameter("in_facility_code", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2)
            Dim application_name As New Oracle.ManagedDataAccess.Client.OracleParameter("in_application_name", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2)
            Dim workstation_name As New Oracle.ManagedDataAccess.Client.OracleParameter("in_workstation_name", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2)
            Dim employee_code As New Oracle.ManagedDataAccess.Client.OracleParameter("in_employee_code", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2)
            Dim cursor As New Oracle.ManagedDataAccess.Client.OracleParameter("io_cursor", Oracle.ManagedDataAccess.Client.OracleDbType.RefCursor)
            Dim proc_return_code As New Oracle.ManagedDataAccess.Client.OracleParameter("proc_return_code", Oracle.ManagedDataAccess.Client.OracleDbType.Int32)
            Dim proc_return_message As New Oracle.ManagedDataAccess.Client.OracleParameter("proc_return_message", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2, 256)

            facility_code.Direction = ParameterDirection.Input
            application_name.Direction = ParameterDirection.Input
            workstation_name.Direction = ParameterDirection.Input
            employee_code.Direction = ParameterDirection.Input
            cursor.Direction = ParameterDirection.Output
            proc_return_code.Direction = ParameterDirection.Output
            proc_return_message.Direction = ParameterDirection.Output

            facility_code.Value = facilityCode
            application_name.Value = applicationName
            workstation_name.Value = workstationName
            employee_code.Value = employeeCode

            orCmd.Parameters.Add(facility_code)
            orCmd.Parameters.Add(application_name)
            orCmd.Parameters.Add(workstation_name)
            orCmd.Parameters.Add(employee_code)
            orCmd.Parameters.Add(cursor)
            orCmd.Parameters.Add(proc_return_code)
            orCmd.Parameters.Add(proc_return_message)

            orCmd.Connection = orConn
            orCmd.CommandType = CommandType.StoredProcedure
            orCmd.CommandText = ("SF_SECURITYPROC.SECURITY_QUERIES.EMP_FULL_SECURITY")

            Dim orDa As New Oracle.ManagedDataAccess.Client.OracleDataAdapter(orCmd)
            orDa.Fill(orDs)

            ' A nonzero procedure return code logs its code and message and denies access.
            If Integer.Parse(proc_return_code.Value.ToString) <> 0 Then
                AllBeltadorLog.AddLogItem("Error Number: " & proc_return_code.Value.ToString & " Error Message: " & proc_return_message.Value.ToString, LogItem.DataservEvents.DatabaseReadFailed, LogLevel.Info)
                Return False
            End If
            ' After closing, only the first row of the first result table is checked. Access is
            ' granted when SECURITY_NAME equals securityName or, in any letter case, ADMIN. An
            ' empty result throws at Rows(0).
            orConn.Close()
        End Using

        'getting the first row security only
        If orDs.Tables(0).Rows(0).Item("SECURITY_NAME") = securityName OrElse orDs.Tables(0).Rows(0).Item("SECURITY_NAME").ToString.ToUpper = "ADMIN" Then

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Starts both bytes at 0xFF and folds in each input byte with shifts written as arithmetic:
    ''' ×0x10 is a left shift of 4, ×8 a left shift of 3, /0x10 a right shift of 4, /0x20 a right
    ''' shift of 5. Both bytes are XORed with 0xFF at the end. Example for the single byte 0x00:
    ''' crc_hold becomes 0xFF, then 0x0F; the high byte becomes 0x78 xor 0 xor 0xFF = 0x87 and the
    ''' low byte 0x0F. The final XOR gives {0x78, 0xF0}. Empty input gives {0x00, 0x00}.
    ''' </summary>
    Private Function CalcMelremexOPMCRC(ByVal btIn As Byte()) As Byte()
        Dim sB As String = ""
        Dim CRCHighByte As Byte = &HFF
        Dim CRCLowByte As Byte = &HFF
        Dim crc_hold As Integer = 0

        For Each b In btIn
            ' Each step uses the previous high byte, and the new high byte is computed from the
            ' previous low byte, so the two assignments below must stay in this order.
            crc_hold = (CRCHighByte Xor b) And &HFF
            crc_hold = ((crc_hold * &H10 Xor crc_hold) And &HFF)
            CRCHighByte = ((crc_hold * &H8) Xor (Math.Floor(crc_hold / &H10)) Xor CRCLowByte) And &HFF
            ' Xor has the lowest precedence in VB, so this is Floor(crc_hold / 32) Xor (crc_hold
            ' And &HFF).
            CRCLowByte = (Math.Floor(crc_hold / &H20)) Xor crc_hold And &HFF
        Next

        CRCHighByte = (CRCHighByte Xor &HFF) And &HFF
        CRCLowByte = (CRCLowByte Xor &HFF) And &HFF

        Return {CRCHighByte, CRCLowByte}

    End Function

    ''' <summary>
    ''' Always writes exactly 16 bytes, at StartPos through StartPos+15, into the caller's array.
    ''' Input bytes fill the start, longer input is cut off, and the rest is padded with 0xFF.
    ''' Example: "AB" at 96 sets 96='A', 97='B' and 98–111=0xFF.
    ''' </summary>
    Private Sub InsertAsciiBytes(ByVal InsertBytes As Byte(), ByVal BaseBytes As Byte(), ByVal StartPos As Integer)
        Dim I As Integer = 0
        Do While I <= 15
            If I < InsertBytes.Length Then
                'Proceed with filling in the HEADER data
                BaseBytes(StartPos + I) = InsertBytes(I)
            Else
                BaseBytes(StartPos + I) = &HFF
            End If
            I += 1
        Loop

    End Sub

    ''' <summary>
    ''' Stops any running LitePort reader and waits 2 s before opening the port again. The port is
    ''' "COM" plus G5PortNumber unless ForcePort is given. Events from the new reader replace tag
    ''' groups through SetG5TagsFromEvent, and setting Reading to True starts it.
    ''' </summary>
    Public Sub StartReadingLiteport(ByVal sDatasetPath As String, Optional ByVal ForcePort As String = "")
        If G5Messager IsNot Nothing Then
            ShutDownG5Comms()
            Thread.Sleep(2000)
        End If
        Dim sPort As String = ""
        If ForcePort = "" Then
            sPort = "COM" & AllBeltadorEnvironmentItems.Item("G5PortNumber").Value.ToString
        Else
            sPort = ForcePort
        End If
        G5Messager = New LitePortMessager(sDatasetPath, sPort)
        AddHandler G5Messager.LitportTaglistUpdated, AddressOf SetG5TagsFromEvent
        G5Messager.Reading = True
    End Sub

    ''' <summary>
    ''' Setting Reading is tried up to four times. counter starts at 1 and each exception adds 1, so
    ''' after failures at 1, 2, 3 and 4 it reaches 5, the loop ends and all clients are notified.
    ''' Any success leaves the loop with counter below 5.
    ''' </summary>
    Public Sub StartReadingIPC3(ByVal sDatasetPath As String, Optional ByVal ForcePort As String = "")
        If IPC3Messager IsNot Nothing Then
            ShutDownIPC3Comms()
            Thread.Sleep(1000)
        End If
        Dim sPort As String = ""
        If ForcePort = "" Then
            sPort = "COM" & AllBeltadorEnvironmentItems.Item("IPC3PortNumber").Value.ToString
        Else
            sPort = ForcePort
        End If
        IPC3Messager = New IPC3Messager(sDatasetPath, sPort, AllBeltadorEnvironmentItems.Item("IPC3SendsBeforePause").Value,
                                       AllBeltadorEnvironmentItems.Item("IPC3ReadPauseInMs").Value, AllBeltadorLog)
        AddHandler IPC3Messager.IPC3TaglistUpdated, AddressOf SetIPC3TagsFromEvent
        Dim counter As Integer = 1
        While counter <> 5
            Try
                IPC3Messager.Reading = True
            Catch ex As Exception
                counter += 1
                Continue While
            End Try
            Exit While
        End While

        If counter = 5 Then
            NotifyAllClients("The port " & sPort & " failed to open, this cycle may fail.")
            Return
        End If

    End Sub

    ''' <summary>
    ''' Requires XModemDownloader to be set; callers check it or have just created it.
    ''' </summary>
    Private Sub ShutDownXMODEM()
        XModemDownloader.ShutDown()
        XModemDownloader = Nothing
    End Sub

    ''' <summary>
    ''' Stops reading and detaches the handler so the old instance no longer replaces tag groups,
    ''' then clears the field. It requires IPC3Messager to be set; the XModem case of
    ''' DoCustomTetraCommEvent calls it without checking.
    ''' </summary>
    Public Sub ShutDownIPC3Comms()
        IPC3Messager.Reading = False
        RemoveHandler IPC3Messager.IPC3TaglistUpdated, AddressOf SetIPC3TagsFromEvent
        IPC3Messager = Nothing
        GC.Collect()
    End Sub

    Private Sub ShutDownG5Comms()
        G5Messager.Reading = False
        RemoveHandler G5Messager.LitportTaglistUpdated, AddressOf SetG5TagsFromEvent
        G5Messager = Nothing
    End Sub

    ''' <summary>
    ''' Replaces every tag group that has the incoming group's name with the incoming group. The
    ''' loop runs backwards so RemoveAt does not shift entries that have not been checked yet.
    ''' </summary>
    Private Sub SetIPC3TagsFromEvent(ByVal sender As Object, ByVal e As TagGroup)
        For i As Integer = AllBeltadorTaglist.TagGroups.Count - 1 To 0 Step -1
            If AllBeltadorTaglist.TagGroups.Item(i).GroupName = e.GroupName Then
                AllBeltadorTaglist.TagGroups.RemoveAt(i)
            End If
        Next
        AllBeltadorTaglist.TagGroups.Add(e)
    End Sub

    ''' <summary>
    ''' Same replace-by-name step as SetIPC3TagsFromEvent, for LitePort updates.
    ''' </summary>
    Private Sub SetG5TagsFromEvent(ByVal sender As Object, ByVal e As TagGroup)
        For i As Integer = AllBeltadorTaglist.TagGroups.Count - 1 To 0 Step -1
            If AllBeltadorTaglist.TagGroups.Item(i).GroupName = e.GroupName Then
                AllBeltadorTaglist.TagGroups.RemoveAt(i)
            End If
        Next
        AllBeltadorTaglist.TagGroups.Add(e)
    End Sub

    ''' <summary>
    ''' Returns 16 characters, least significant bit first, with the sign bit last, for values from
    ''' -32768 to 32767; larger magnitudes give longer strings. Example 5: "101" is padded to 15
    ''' digits, "0" is prefixed, and reversing gives "1010000000000000". Example -6: Abs(-6+1)=5 →
    ''' "000000000000101", inverted and prefixed with "1" to "1111111111111010", then reversed to
    ''' "0101111111111111".
    ''' </summary>
    Public Function Legacy_Dec2Bin(ByVal DecimalNum As Long) As String

        Dim Num As Long
        Dim NumSign As Boolean
        Dim BinOutput As String
        Dim Counter As Integer
        Dim BinTemp As String

        ' Find out if number is negative, zero, or positive
        ' If negative, take the absolute value of the number plus one

        If DecimalNum < 0 Then
            NumSign = True
        End If
        If NumSign Then
            ' Taking Abs of the value plus one, then inverting the bits below, gives two's
            ' complement without a separate add; -1 becomes 0, which inverts to all ones.
            Num = System.Math.Abs(DecimalNum + 1)
        Else
            Num = DecimalNum
        End If

        ' Divide the decimal number by 2 repeatedly
        ' Repeat while quotient does not equal zero
        ' Remainder of each division will be part of the binary number
        ' Quotient becomes number that is divided by 2 in next step
        BinOutput = Trim(Str(Num Mod 2))
        Num = Num \ 2
        Do While Num <> 0
            BinOutput = Trim(Str(Num Mod 2)) & BinOutput
            Num = Num \ 2
        Loop

        ' All numbers are 16 bits.  Pad out smaller numbers like 0 and 1
        ' to 15 bits by adding leading zeros; the sign bit is added below.

        BinTemp = BinOutput
        If BinOutput.Length < 15 Then
            Counter = 15 - BinOutput.Length
            While Counter >= 1
                BinOutput = "0" & BinOutput
                Counter = Counter - 1
            End While
            BinTemp = BinOutput
        End If
        ' Find the one's complement for negative numbers
        '   Note:  We find the 2's complement by adding 1
        '           to the result of the 1's compliment
        If DecimalNum = 0 Then
            BinTemp = "0" & BinTemp
        Else
            If NumSign Then
                Dim k As Int32
                Dim Y As String
                Y = ""
                For k = 1 To BinTemp.Length
                    If Mid(BinTemp, k, 1) = "0" Then
                        Y = Y & "1"
                    Else
                        Y = Y & "0"
                    End If
                Next
                BinTemp = Y
                BinTemp = "1" & BinTemp
            ElseIf NumSign = False Then
                BinTemp = "0" & BinTemp
            End If
        End If

        ' Turn the string around before returning it

        Dim z As Integer, ReturnStr As String = ""
        For z = BinTemp.Length To 1 Step -1
            ReturnStr = ReturnStr & Mid(BinTemp, z, 1)
        Next

        BinTemp = ReturnStr
        Legacy_Dec2Bin = BinTemp

    End Function

    ''' <summary>
    ''' Inverse of Legacy_Dec2Bin. The string is reversed first, so its last character becomes the
    ''' sign. Example "0101111111111111": reversed to "1111111111111010", sign 1, the remaining
    ''' "111111111111010" inverted to "000000000000101" = 5, and -5 - 1 gives -6.
    ''' </summary>
    Public Function Legacy_Bin2Dec(ByVal Binary As String) As Integer
        ' Reverse the bytes to make it look like a normal binary number
        ' The least significant bits are on the right instead of left
        Dim Num, i, DecValue As Integer
        Dim Sign As Boolean
        Dim OnesComp, BinNum, Temp, TestChar As String
        Dim X As Int32
        For X = Binary.Length To 1 Step -1
            OnesComp = OnesComp & Mid(Binary, X, 1)
        Next

        Binary = OnesComp
        BinNum = Mid(Binary, 2, Binary.Length)
        TestChar = Mid(Binary, 1, 1)

        ' If binary sign equals one then get the ones complement of
        ' the number and add one, then convert to a negative decimal
        '=====================================================================
        Select Case TestChar
            Case "1"
                Sign = True

                ' Find the ones complement of the binary number
                OnesComp = ""
                Dim Y As Int32
                For Y = 1 To BinNum.Length
                    If Mid(BinNum, Y, 1) = "0" Then
                        OnesComp = OnesComp & "1"
                    Else
                        OnesComp = OnesComp & "0"
                    End If
                Next

                BinNum = OnesComp
            Case "0"
        End Select

        'Step(8) deals with with negative numbers by (iii) adding..
        'one to the newly created number in which the one's complement
        'has been taken.

        For i = 1 To Len(BinNum)
            ' Reads BinNum from the right, giving the i-th digit from the end the weight 2^(i-1).
            Num = Num + CDbl(Mid(BinNum, Len(BinNum) - i + 1, 1)) * (2 ^ (i - 1))
        Next

        DecValue = Num

        Select Case Sign
            Case True
                Return (-1 * (DecValue)) - 1
            Case Else
                Return DecValue
        End Select

    End Function

    ''' <summary>
    ''' Opens the test form only when the ISO_15765_DPA_5 customization is enabled, and passes it
    ''' that customization's CustomData.
    ''' </summary>
    Public Sub OpenISO15765TestForm()
        If (CustomizationHandler.GetInstance.IsEnabled("ISO_15765_DPA_5")) Then
            Dim cust As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ISO_15765_DPA_5")
            Dim iso15765Form As New ISO_15765_TestForm
            iso15765Form.ShowForm(cust.CustomData)
        Else
            MessageBox.Show("Cannot Open ISO 15765 Test Form, Customization Is Not Enabled.")
        End If
    End Sub

    ' Open for whatever customization needs to be done in response to a TetraComm event
    Public Async Sub DoCustomTetraCommEvent(ByVal sender As Object, ByVal e As CommEventRequestedEventArgs)

        ' When a new comm event is requested, process it with one of the methods provided
        Dim buff As StringBuilder = e.Log
        ' As an Async Sub, this method is not awaited by whatever raises the event; in the XModem
        ' case, e.Done is set once the download task returns.
        Select Case e.RequestedTetraMode
            Case CommEventRequestedEventArgs.TetraMode.IPC3
                'CommsBridge, comm event requested, serial
                StartReadingIPC3([Global].Configuration.ConfigurationDataPath + e.IPC3File, e.PortName)

            Case CommEventRequestedEventArgs.TetraMode.LitePort
                StartReadingLiteport([Global].Configuration.ConfigurationDataPath + "G5_Members.xml", e.PortName)

            ' The IPC3 reader is stopped first so the download can use the port; IPC3Messager must
            ' be set here. PerformXMODEMDownload also clears both links itself.
            Case CommEventRequestedEventArgs.TetraMode.XModem
                ShutDownIPC3Comms()
                Threading.Thread.Sleep(1000) 'Wait a moment for the Litport to stop spitting out data

                Dim binaryData As Byte() = IO.File.ReadAllBytes(e.BinaryFilePath)
                Dim downloadResult As XModemDownloadResult = Nothing
                downloadResult = Await PerformXMODEMDownload(binaryData, e.TimeoutSeconds, e.MenuOptions, e.PortName)
                e.Done = True

            ' The command bytes come from e.PortName, split on spaces by GetBytesFromString, and
            ' are sent through the running IPC3 reader, which must already exist.
            Case CommEventRequestedEventArgs.TetraMode.SendIPC3Command
                Dim command As Byte() = TetraGlobals.GetBytesFromString(e.PortName, " ")
                IPC3Messager.SendMessage(command, True)
        End Select

    End Sub

    ''' <summary>
    ''' Clears any existing XMODEM or IPC3 link, with a 500 ms wait after each, then opens a new
    ''' downloader on XMODEMPortNumber or ForcePort. The same cancellation token goes to Task.Run
    ''' and DownloadFile and fires after TimeoutSeconds. Any exception, cancellation included, is
    ''' logged and gives Nothing. The Finally always shuts the downloader down, so XModemDownloader
    ''' is Nothing after every call.
    ''' </summary>
    Public Async Function PerformXMODEMDownload(bytes As Byte(), TimeoutSeconds As Integer, MenuOptions() As String, Optional ForcePort As String = "") As Task(Of XModemDownloadResult)

        'Ensures neither the XModemDownloader nor the IPC3Messager are using the comm port we're about to use
        If XModemDownloader IsNot Nothing Then
            ShutDownXMODEM()
            Threading.Thread.Sleep(500)
        End If

        If IPC3Messager IsNot Nothing Then
            ShutDownIPC3Comms()
            Threading.Thread.Sleep(500)
        End If

        Dim downloadResult As XModemDownloadResult = Nothing
        Dim selectedPort As String = ""
        If ForcePort = "" Then
            selectedPort = "COM" + AllBeltadorEnvironmentItems("XMODEMPortNumber").ToString
        Else
            selectedPort = ForcePort
        End If

        'You are the only one using it now... just in case.
        XModemDownloader = New BeltadorTetraCOMM.XModemDownloader(selectedPort)
        AddHandler XModemDownloader.Timeout, Sub()
                                                 AllBeltadorLog.AddLogItem("XMODEM Download Timed Out", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                             End Sub
        AllBeltadorLog.AddLogItem("XMODEM Port Opened at " & selectedPort, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        Dim token As New Threading.CancellationTokenSource()

        'Set the XModemDownloader to automatically stop running if it runs over this time
        token.CancelAfter(TimeSpan.FromSeconds(TimeoutSeconds))

        Dim buff As StringBuilder = Nothing
        Try
            'Sends the file to the connected Litport and keeps the download's log in buff
            downloadResult = Await Task.Run(Function() XModemDownloader.DownloadFile(bytes, token.Token, MenuOptions), token.Token)
            buff = downloadResult.Logger

        Catch ex As Exception
            AllBeltadorLog.AddLogItem("PM Download Failed", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)

        Finally
            ShutDownXMODEM()
        End Try

        Return downloadResult

    End Function

    ''' <summary>
    ''' Matches the shape of the Win32 EnumWindows callback: a window handle and a caller-supplied
    ''' value, returning True to continue.
    ''' </summary>
    Public Delegate Function EnumWindowProc(ByVal hWnd As IntPtr, ByVal parameter As IntPtr) As Boolean

End Module
