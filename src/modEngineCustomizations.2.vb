' Runs customization hooks that tie test cycles to outside systems. They set and check
' process-status tags named in bracketed custom data, read and write a unit's status row in a SQL
' database, and rebuild a scanned model into a code assembled from an FCAT XML file fetched over
' FTP or read from a local folder. Each hook first asks the CustomizationHandler singleton whether
' its customization is enabled, then parses that customization's CustomData string by brackets,
' commas, pipes or colons. The status-tag pair treats tag value 2 as ready and writes 5 on
' failure. The database pair shares one pipe-separated field layout whose field 0 is the
' connection source.
Imports DataservCustomizations
Imports AlveZa.Components
Imports AlveZa.Components.Tags
Imports System.Data
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Text
Imports AlveZa.Global
Imports DataservData
Imports IPAddressUtility
Imports System.IO
Imports AlveZa.Authentication
Imports System.Threading
Imports BeltadorGlobal
Imports AlveZa.Components.Cycle
Imports AlveZa.Components.Tags.TagGroup
Imports AlveZa.DataSources
Imports System.Xml

Partial Module modEngineCustomizations

    ''' <summary>
    ''' CanRuntest is set only by GetSytanixSaltilloUnitStatus, and it means exactly one database
    ''' row matched the serial.
    ''' </summary>
    Public Structure SytanixSaltilloUnitInformation
        Dim SerialNumber As String
        ''' <summary>
        ''' Holds the trimmed status column on a match, or the fixed text "Unknown Serial Number" or
        ''' "Database Read Failed" otherwise.
        ''' </summary>
        Dim ProcessStatus As String
        ''' <summary>
        ''' Holds the trimmed model column on a match, or "UNKNOWN" in every other case.
        ''' </summary>
        Dim ModelNumber As String
        Dim CanRuntest As Boolean
    End Structure


    ''' <summary>
    ''' Marks matching process groups as failed: for each bracketed group whose field 0 equals
    ''' RecipeName, a status tag (field 1) reading 2 is set to 5 and written. Returns 1 when
    ''' disabled, for other clients, or when only single groups fail; returns 0 only if the outer
    ''' setup throws. Example: CustomData "[RecipeA,StatA,ScanA]" with RecipeName "recipea" and
    ''' StatA at 2 leaves StatA at 5.
    ''' </summary>
    Public Function Ellazo_ECS_AAS_RespondError(ByVal myRequest As AlveZa.Components.Communications.Request, ByVal RecipeName As String) As Integer
        Dim myCustoms As BeltadorCustomizations.CustomizationHandler = BeltadorCustomizations.CustomizationHandler.GetInstance()
        Dim rv As Integer = 1

        ' The client is compared by reference with DummyClient, so requests from any other client
        ' object skip the work and still get 1.
        If myCustoms.IsEnabled("Ellazo_ECS_AAS") AndAlso (myRequest.Client Is DummyClient) Then

            Try
                Dim cust = myCustoms.GetCustomization("Ellazo_ECS_AAS")
                Dim customData = cust.CustomData.Trim
                ' Splitting on both brackets and dropping empties turns "[a,b,c][d,e,f]" into
                ' "a,b,c" and "d,e,f". Text between groups, such as a space, becomes its own part
                ' and fails on its missing second field in the per-group handler.
                Dim customDataArray = customData.Split(New Char() {"["c, "]"c}, StringSplitOptions.RemoveEmptyEntries)

                For Each part In customDataArray
                    Try
                        Dim myTag As String = Nothing
                        Dim theTag As AlveZa.Components.Tags.Tag = Nothing

                        ' A group with fewer than two comma fields throws IndexOutOfRange here;
                        ' the inner catch reports it and the loop moves on to the next group.
                        Dim datum = part.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        myTag = datum(1)
                        Dim myScanTag As String = datum(0)

                        theTag = AllBeltadorTaglist.Tag(myTag)

                        ' The comparison ignores case under the current culture, so "RECIPEA"
                        ' matches a group named "RecipeA"; groups for other recipes are skipped
                        ' before any logging.
                        If Not RecipeName.Equals(myScanTag, StringComparison.CurrentCultureIgnoreCase) Then
                            Continue For
                        End If

                        AllBeltadorLog.AddLogItem($"Setting Status for Process: '{myScanTag}' to '5'", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Trace)

                        theTag = AllBeltadorTaglist.Tag(myTag)

                        ' Only a tag currently at 2 is moved. Any other value, including a 5 from
                        ' an earlier call, is left alone, so calling again does not write the tag
                        ' a second time.
                        If myTag Is Nothing OrElse theTag Is Nothing OrElse theTag.Value <> 2 Then
                            Continue For
                        End If

                        theTag.Value = 5
                        WriteSpecificTag(theTag)

                    Catch ex As Exception
                        ' A failure in one group is sent to every client and logged, but it does
                        ' not change the return value or stop the remaining groups.
                        Dim message As String = "Ellazo Interface Could Not Update Status with Failure." & vbCrLf & ex.Message
                        NotifyAllClients(message)
                        AllBeltadorLog.AddLogItem(message, LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Error)
                    End Try
                Next
            Catch ex As Exception
                ' Reached when getting the customization or parsing its data throws, for example
                ' when CustomData is Nothing.
                rv = 0
                Log.GetInstance.AddLogItem("Error writing failure status.", LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Fatal)
            End Try

        End If
        Return rv
    End Function

    ''' <summary>
    ''' Decides whether the recipe may run. A matching group counts as ready when either its status
    ''' tag (field 1) or its scan tag (field 2) reads 2. GoodToRun is only ever cleared after its
    ''' initial True, so one matching group that is not ready blocks the run even if others are
    ''' ready. Example: status 0 with scan 2 stays good; status 0 with scan 0 sets False.
    ''' </summary>
    Public Function Ellazo_ECS_AAS_CheckGoodToRun(ByVal myRequest As AlveZa.Components.Communications.Request, ByVal RecipeName As String, ByRef GoodToRun As Boolean) As Integer
        Dim myCustoms As BeltadorCustomizations.CustomizationHandler = BeltadorCustomizations.CustomizationHandler.GetInstance()
        Dim rv As Integer = 1

        ' Starting at True means a disabled customization, another client, or a recipe with no
        ' matching group never blocks a run.
        GoodToRun = True

        If myCustoms.IsEnabled("Ellazo_ECS_AAS") AndAlso (myRequest.Client Is DummyClient) Then
            Try
                AllBeltadorLog.AddLogItem("Checking if the Ellazo System is still in a state to accept a run.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Debug)
                Dim cust = myCustoms.GetCustomization("Ellazo_ECS_AAS")
                Dim customData = cust.CustomData.Trim
                Dim customDataArray = customData.Split(New Char() {"["c, "]"c}, StringSplitOptions.RemoveEmptyEntries)

                For Each part In customDataArray
                    Try
                        Dim myTagName As String = Nothing
                        Dim myTag As AlveZa.Components.Tags.Tag = Nothing

                        Dim datum = part.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        myTagName = datum(1)

                        Dim myTag2 As AlveZa.Components.Tags.Tag = Nothing
                        ' Both Ellazo functions read the same groups, so each group must hold
                        ' recipe, status tag and scan tag in that order. A group with fewer than
                        ' three fields throws here, and GoodToRun is left as it was.
                        Dim myScanTag As String = datum(2)
                        Dim myRecipe As String = datum(0)

                        '' We only want to check if we have a match
                        If Not RecipeName.Equals(myRecipe, StringComparison.CurrentCultureIgnoreCase) Then
                            Continue For
                        End If

                        myTag = AllBeltadorTaglist.Tag(myTagName)
                        myTag2 = AllBeltadorTaglist.Tag(myScanTag)

                        ' The scan tag is consulted only when the status tag is missing or not 2;
                        ' a status tag at 2 settles the group as ready without reading the scan
                        ' tag's value.
                        If myTagName Is Nothing OrElse myTag Is Nothing OrElse myTag.Value <> 2 Then

                            If myScanTag Is Nothing OrElse myTag2 Is Nothing OrElse myTag2.Value <> 2 Then
                                '' Not good to run
                                GoodToRun = False
                            Else
                                '' Good to run
                            End If
                        Else
                            '' Good to run
                        End If

                        ' If the status tag was not found, reading myTag.Value here throws into
                        ' the catch below. GoodToRun keeps whatever the check above already set.
                        AllBeltadorLog.AddLogItem($"Status for Process: '{myRecipe}' is '{myTag.Value}': GoodToRun: '{GoodToRun}'.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Trace)

                    Catch ex As Exception
                        Dim message As String = "Ellazo Interface Could Not Update Status with Failure." & vbCrLf & ex.Message
                        NotifyAllClients(message)
                        AllBeltadorLog.AddLogItem(message, LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Error)

                    End Try
                Next
            Catch ex As Exception
                ' An outer failure both blocks the run and returns 0, unlike a per-group failure,
                ' which leaves the flag as it was.
                GoodToRun = False
                rv = 0
                Log.GetInstance.AddLogItem("Error writing failure status.", LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Fatal)
            End Try
        End If
        Return rv
    End Function

    ''' <summary>
    ''' After a run, records pass or fail for the scanned unit. It reads the completion code, serial
    ''' and operator tags, then calls SetSytanixRuntestSatus. Returns True when the customization is
    ''' disabled or the update succeeded. Any failure to update notifies all clients and returns
    ''' False.
    ''' </summary>
    Public Function PerformSytanixRuntestStatusCheck() As Boolean
        Dim returnValue As Boolean = True
        If CustomizationHandler.GetInstance().IsEnabled("GetSytanixSaltilloUnitStatus") = True Then
            Dim myUnitUpdate As Boolean = False
            Dim GoodFlag As Boolean = False
            ' This read sits outside the Try, so a failure to parse or read the completion tag
            ' reaches the caller instead of being logged here.
            Dim myTag As Tag = RegularExpression.Parse("TAGGROUP::FinalBlock::TAG::FinalCompletionCode", Nothing)
            ' Only the exact value 1 counts as good; 0, 3 or any other code writes the configured
            ' bad status.
            If myTag.Value = 1 Then
                GoodFlag = True
            End If

            Try
                Dim myTagGroup As Tag = RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCycle.RunTest.SCANITEM.Serial", Nothing)
                Dim mySerial As String = myTagGroup.Value
                Dim myOPID As String = ""
                Try
                    myTagGroup = RegularExpression.Parse("TAGGROUP::SpecialTags::TAG::RUNNINGCYCLE.RunTest.SCANITEM.OPID", Nothing)
                    myOPID = myTagGroup.Value
                Catch ex As Exception
                    ' An unreadable operator tag falls back to "SIQ". Field 9 of the custom data,
                    ' when present, replaces whichever value is passed.
                    myOPID = "SIQ"
                End Try


                myUnitUpdate = SetSytanixRuntestSatus(mySerial, GoodFlag, myOPID)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Failed to update Unit Status", LogItem.DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Error)
                returnValue = False
            End Try
            ' myUnitUpdate is also False when an exception skipped the update call, so that path
            ' both logs the error and notifies clients.
            If myUnitUpdate = False Then
                NotifyAllClients("The Status of this unit was not updated.")
                returnValue = False
            End If

        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Writes a pass or fail status for one serial. Pipe fields are used as follows: 0 is the DB
    ''' source, 1 the table, 4 the status column, 6 and 7 the good and bad values, 8 the key column,
    ''' and 9 an optional operator override. The serial is looked up in PROCESS_CHECK, and the
    ''' update runs only when exactly one row matches. Returns True only after the UPDATE executes
    ''' without throwing.
    ''' </summary>
    Public Function SetSytanixRuntestSatus(ByVal Serial As String, ByVal Good As Boolean, ByVal OPID As String) As Boolean
        Dim myCustoms As BeltadorCustomizations.CustomizationHandler = BeltadorCustomizations.CustomizationHandler.GetInstance()
        Dim SourceData() As String = Split(myCustoms.GetCustomization("GetSytanixSaltilloUnitStatus").CustomData, "|")
        Dim DBSourceIndex As Integer = 0
        Dim TableIndex As Integer = 1
        Dim QueryIndex As Integer = 2
        Dim ModelColIndex As Integer = 3
        Dim StatusColIndex As Integer = 4
        Dim CanRuntestColIndex As Integer = 5
        Dim GoodColIndex As Integer = 6
        Dim BadColIndex As Integer = 7
        Dim IndexColumnIndex As Integer = 8
        Dim OPIDIndex As Integer = 9
        ' Example: "src|TBL|q|MODEL|STATUS|CAN|PASS|FAIL|ID|LINE1" has ten fields, so UPDATED_BY
        ' becomes "LINE1" whatever operator the caller read; with nine fields the caller's value
        ' is kept.
        If SourceData.Length > OPIDIndex Then
            OPID = SourceData(OPIDIndex)
        End If

        Dim rVal As Boolean = False
        Dim Query As String = ""
        ' Field 0 always exists after Split. Fields 1 to 8 are read later inside the Try, so too
        ' few fields end there as a logged exception and a False result.
        Dim Database As DataservDatabase = New DataservSQLInterface(SourceData(DBSourceIndex))
        Dim result As DataSet
        Dim error_msg As String = ""
        Dim stage_msg As String = "Entered Set Routine" & vbCrLf

        ' WriteAllText replaces the file each time, so CustomLog.txt ends up holding the full
        ' stage_msg text up to the last stage reached, in the process's working directory.
        File.WriteAllText("CustomLog.txt", stage_msg)

        If Database.CanConnect(error_msg) Then
            Try
                ' Single quotes in the serial are doubled, so a serial O'1 is searched as 'O''1'.
                result = Database.QuickQuery("SELECT * FROM PROCESS_CHECK WHERE SERIAL='" & Replace(Serial, "'", "''") & "'")
                stage_msg = stage_msg & "Ran query, got " & result.Tables(0).Rows.Count & " rows" & vbCrLf
                File.WriteAllText("CustomLog.txt", stage_msg)
                ' Zero rows, or more than one, leave the table unchanged and return False.
                If result.Tables(0).Rows.Count = 1 Then
                    ' The key value comes from the found row's field-8 column and is concatenated
                    ' without quotes. Example with the fields above, Good True and key 42: UPDATE
                    ' TBL SET STATUS = 'PASS', UPDATED_DATE='<Now in current culture format>',
                    ' UPDATED_BY='LINE1' WHERE ID=42.
                    Query = "UPDATE " &
                        SourceData(TableIndex) &
                        " SET " & SourceData(StatusColIndex) &
                        " = '" & If(Good, SourceData(GoodColIndex), SourceData(BadColIndex)) &
                        "', UPDATED_DATE='" & Now.ToString &
                        "', UPDATED_BY='" & Replace(OPID, "'", "''") &
                        "' WHERE " & SourceData(IndexColumnIndex) & "=" & result.Tables(0).Rows(0)(SourceData(IndexColumnIndex))
                    stage_msg = stage_msg & "Query = " & Query & vbCrLf
                    File.WriteAllText("CustomLog.txt", stage_msg)
                    AllBeltadorLog.AddLogItem("Executing Query: """ & Query & """", LogItem.DataservEvents.Checkpoint, LogLevel.Trace)
                    Database.QuickNonQuery(Query)
                    ' Set only after QuickNonQuery returns; an exception from it goes to the catch
                    ' and the result stays False.
                    rVal = True
                    File.WriteAllText("CustomError.txt", "Successfully executed Status Update Query: """ & Query & """")
                    AllBeltadorLog.AddLogItem("Successfully executed Status Update Query: """ & Query & """", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Else
                    AllBeltadorLog.AddLogItem("Could not find row to update.", LogItem.DataservEvents.DatabaseWriteFailed, LogLevel.Debug)
                    File.WriteAllText("CustomError.txt", "Not Row Found")
                End If
            Catch ex As Exception
                ' When the SELECT itself fails, Query is still empty, so this log line shows an
                ' empty query.
                AllBeltadorLog.AddLogItem("Connected DB Error fetching Unit Status: failed to execute query """ & Query & """", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Trace)
                File.WriteAllText("CustomError.txt", "Connected Exception: " & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        Else
            AllBeltadorLog.AddLogItem("Could not connect to Unit Database.", LogItem.DataservEvents.DatabaseReadFailed, LogLevel.Error)
            File.WriteAllText("CustomError.txt", "Could not connect to DB")
        End If

        Return rVal

    End Function

    ''' <summary>
    ''' Reads a unit's model and status by serial. It uses field 0 as the source and fields 3 and 4
    ''' as the model and status column names; field 5 appears only in the log text. SerialNumber is
    ''' always the input serial. Every failure path fills ModelNumber and ProcessStatus with fixed
    ''' texts, so callers can show them without null checks.
    ''' </summary>
    Public Function GetSytanixSaltilloUnitStatus(ByVal Serial As String) As SytanixSaltilloUnitInformation
        Dim myCustoms As BeltadorCustomizations.CustomizationHandler = BeltadorCustomizations.CustomizationHandler.GetInstance()
        Dim SourceData() As String = Split(myCustoms.GetCustomization("GetSytanixSaltilloUnitStatus").CustomData, "|")
        Dim DBSourceIndex As Integer = 0
        Dim TableIndex As Integer = 1
        Dim QueryIndex As Integer = 2
        Dim ModelColIndex As Integer = 3
        Dim StatusColIndex As Integer = 4
        Dim CanRuntestColIndex As Integer = 5
        Dim Query As String = "SELECT * FROM PROCESS_CHECK WHERE SERIAL='" & Replace(Serial, "'", "''") & "'"
        Dim Database As DataservDatabase = New DataservSQLInterface(SourceData(DBSourceIndex))
        Dim result As DataSet
        Dim error_msg As String = ""
        Dim rv As SytanixSaltilloUnitInformation
        rv = New SytanixSaltilloUnitInformation
        rv.SerialNumber = Serial

        If Database.CanConnect(error_msg) Then
            Try
                result = Database.QuickQuery(Query)
                If result.Tables(0).Rows.Count = 1 Then
                    ' A column name in fields 3 or 4 that the result lacks throws here, and the
                    ' caller then sees "Database Read Failed" rather than "Unknown Serial Number".
                    rv.ModelNumber = Trim(result.Tables(0).Rows(0)(SourceData(ModelColIndex)))
                    rv.ProcessStatus = Trim(result.Tables(0).Rows(0)(SourceData(StatusColIndex)))
                    ' CanRuntest depends only on finding one row; the status value read is not
                    ' checked here.
                    rv.CanRuntest = True
                    AllBeltadorLog.AddLogItem("CanRuntest = " + rv.CanRuntest.ToString() + ", Status='" + rv.ProcessStatus + "', '" + SourceData(5) + "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Else
                    rv.CanRuntest = False
                    rv.ModelNumber = "UNKNOWN"
                    rv.ProcessStatus = "Unknown Serial Number"
                End If
            Catch ex As Exception
                rv.CanRuntest = False
                rv.ModelNumber = "UNKNOWN"
                rv.ProcessStatus = "Database Read Failed"
                AllBeltadorLog.AddLogItem("Connected DB Error fetching Unit Status", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Else
            rv.CanRuntest = False
            rv.ModelNumber = "UNKNOWN"
            rv.ProcessStatus = "Database Read Failed"
            AllBeltadorLog.AddLogItem("Unconnected DB Error fetching Unit Status, Could not Connect: '" + error_msg + "'", LogItem.DataservEvents.DatabaseReadFailed, LogLevel.Info)
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Replaces Model with a code built from an FCAT file named after the incoming Model. The
    ''' result is 1 on success, when the customization is disabled, or when the mode tag reads 2.
    ''' Failures return codes from 100 to 114 with a message in Response, or 0 for an unexpected
    ''' exception. Model changes only on success.
    ''' </summary>
    Public Function CheckMelremexFTPModelFromScannedModel(ByVal Serial As String, ByRef Model As String, ByRef Response As String) As Integer

        Dim myCustoms As BeltadorCustomizations.CustomizationHandler = BeltadorCustomizations.CustomizationHandler.GetInstance()

        Try
            If myCustoms.IsEnabled("Melremex - FTP FCAT File for Model") Then
                Dim Cust = myCustoms.GetCustomization("Melremex - FTP FCAT File for Model")

                '' Get the Inputs to this customization
                Dim Customization As String() = Cust.CustomData.Split("|")

                ' Exactly eight pipe fields are required: mode tag, source switch, FTP base URI,
                ' field 3, user name, password, colon-separated server folders or a local folder,
                ' and colon-separated selector groups.
                If Customization.Length <> 8 Then
                    CheckMelremexFTPModelFromScannedModel = 100
                    Response = "Customization Data for 'Melremex - FTP FCAT FILE for Model' is Malformed."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Exit Function
                End If

                Dim MelremexModality As String = Customization(0)
                Dim MelremexFTPorXML As String = Customization(1)
                Dim MelremexFTPPath As String = Customization(2)
                Dim MelremexFilePath As String = Customization(3)
                Dim MelremexFTPUsername As String = Customization(4)
                Dim MelremexFTPPass As String = Customization(5)
                Dim MelremexFTPFCAT As String = Customization(6)
                Dim MelremexFCATSelector As String = Customization(7)

                ' The incoming model becomes the file name, so model "AB12" looks for "AB12.xml".
                Dim FCATFileName As String = String.Concat(Model, ".xml")
                Dim DefaultSavePath As String = IO.Path.Combine(Configuration.ConfigurationDataPath, "MelremexFTPStore")
                Dim FCATFileData As DataSet = New DataSet()

                ' A mode tag of "NONE" skips the state check. Otherwise value 1 continues, value 2
                ' returns 1 with Model unchanged, any other value gives 105, and a missing tag
                ' gives 106.
                If Not MelremexModality.Equals("NONE") AndAlso AllBeltadorTaglist.Tag(MelremexModality) IsNot Nothing Then

                    If AllBeltadorTaglist.Tag(MelremexModality).Value = 2 Then
                        '' The Tag is Currently in Process with Model Recognition.  It should timeout or fault... If it doesn't... just continue until the NG_SERIAL is empty.
                        CheckMelremexFTPModelFromScannedModel = 1
                        Exit Function
                    ElseIf AllBeltadorTaglist.Tag(MelremexModality).Value <> 1 AndAlso AllBeltadorTaglist.Tag(MelremexModality).Value <> 2 Then
                        CheckMelremexFTPModelFromScannedModel = 105
                        Response = "Error Processing Customization 'Melremex - FTP FCAT FILE for Model' - Mode Tag is in an Inconsistent State, must be 1 or 2, Current Value = '" & AllBeltadorTaglist.Tag(MelremexModality).Value & "'."
                        Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        Exit Function
                    End If

                ElseIf Not MelremexModality.Equals("NONE") AndAlso AllBeltadorTaglist.Tag(MelremexModality) Is Nothing Then
                    CheckMelremexFTPModelFromScannedModel = 106
                    Response = "Error Processing Customization 'Melremex - FTP FCAT FILE for Model' - Mode Tag Does Not Currently Exist In Tag List, Configured Mode Tag: '" & MelremexModality & "'."
                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Exit Function
                End If

                Dim FtpFoundAtSuccessfulIndex As Integer = -1

                ' Only the exact text "1" selects FTP download; any other value treats field 6 as
                ' a local folder.
                If MelremexFTPorXML.Equals("1") Then
                    '' Grab the file from the FTP Host

                    If Not Directory.Exists(DefaultSavePath) Then
                        Directory.CreateDirectory(DefaultSavePath)
                    End If

                    '' Delete Files Older than a Week. (Random Keep up Task)
                    For Each FileInList As String In Directory.GetFiles(DefaultSavePath)
                        Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(FileInList)
                        If fileInfo.LastAccessTime < Date.Now.AddDays(-7) Then
                            Try
                                fileInfo.Delete()
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    Dim downloadFilePath As String = Path.Combine(DefaultSavePath, FCATFileName)

                    ' A model containing path parts such as "..\x" would place the download
                    ' outside the store folder, so it is rejected with 107 before any network
                    ' call.
                    If Not IsPathInsideFolder(DefaultSavePath, downloadFilePath) Then
                        CheckMelremexFTPModelFromScannedModel = 107
                        Response = "Error Processing Customization 'Melremex - FTP FCAT FILE for Model' - Issue Downloading File."
                        Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        Exit Function
                    End If

                    ' Folders are tried in order, and the index of the first successful download
                    ' later picks the matching selector group. Example: "A:B" with selectors
                    ' "F1,F2:F3" and success on B gives index 1 and group "F3".
                    Dim FTPServerArray As String() = MelremexFTPFCAT.Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)

                    For i As Integer = 0 To FTPServerArray.Length - 1

                        Using request As New WebClient()

                            request.Credentials = New NetworkCredential(MelremexFTPUsername, MelremexFTPPass)

                            ' Without a trailing separator, resolving the file name against the
                            ' folder URI would replace the folder's last segment instead of going
                            ' inside it.
                            If Not FTPServerArray(i).EndsWith("\") Then
                                FTPServerArray(i) = String.Concat(FTPServerArray(i), "\")
                            End If

                            Try

                                Dim folderUri As New Uri(New Uri(MelremexFTPPath), FTPServerArray(i))
                                Dim fileUri As New Uri(folderUri, FCATFileName)
                                ' Rejects model names that resolve above the folder; the throw is
                                ' handled like any failed download.
                                If Not folderUri.IsBaseOf(fileUri) Then
                                    Throw New InvalidOperationException("Model file name resolves outside of the FTP folder.")
                                End If

                                Dim fileData As Byte() = request.DownloadData(fileUri)
                                ' File.Create replaces any earlier copy of the same model's file
                                ' in the store.
                                Using fileStream As FileStream = File.Create(downloadFilePath)
                                    fileStream.Write(fileData, 0, fileData.Length)
                                    fileStream.Close()
                                End Using

                                FtpFoundAtSuccessfulIndex = i

                                '' Successful download, break.
                                Exit For

                            Catch ex As Exception
                                ' A failure on any folder except the last moves on to the next
                                ' one; only the last folder's failure ends the call with 107.
                                If Not i = FTPServerArray.Length - 1 Then
                                    '' Another try exists
                                    Continue For
                                End If

                                CheckMelremexFTPModelFromScannedModel = 107
                                Response = "Error Processing Customization 'Melremex - FTP FCAT FILE for Model' - Issue Downloading File."
                                Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, ex.Message, ex.StackTrace, LogLevel.Info)
                                Exit Function
                            End Try

                        End Using

                    Next

                    '' Process the FCAT File
                    Using xmlReader As XmlReader = XmlReader.Create(downloadFilePath, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing})
                        ' DTDs are prohibited and no resolver is set, so a file with a DOCTYPE
                        ' throws to the outer catch and returns 0. If field 6 held no folders, no
                        ' download runs and this reads any copy left from an earlier run.
                        FCATFileData.ReadXml(xmlReader)
                    End Using
                Else
                    ' Local mode reads from field 6 directly, with no copy into the store, and
                    ' leaves the success index at -1.
                    If Not Directory.Exists(MelremexFTPFCAT) Then
                        '' Error Condition # 101
                        CheckMelremexFTPModelFromScannedModel = 101
                        Response = "Error Processing Customization 'Melremex - FTP FCAT FILE for Model' - Supplied Local Directory Does Not Exist."
                        Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        Exit Function
                    End If

                    Dim FCATFileLocation As String = Path.Combine(MelremexFTPFCAT, FCATFileName)

                    ' The same containment check as the download path applies, and both an
                    ' escaping path and a missing file give 102.
                    If Not IsPathInsideFolder(MelremexFTPFCAT, FCATFileLocation) OrElse Not File.Exists(FCATFileLocation) Then
                        '' Another Condition that the Model just doesn't have a FCAT File
                        CheckMelremexFTPModelFromScannedModel = 102
                        Response = String.Concat("Customization Data for 'Melremex - FTP FCAT FILE for Model' - The FCAT file '", FCATFileLocation, "' does not exist.")
                        Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                        Exit Function
                    Else
                        '' Process the FCAT File
                        Using xmlReader As XmlReader = XmlReader.Create(FCATFileLocation, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing})
                            FCATFileData.ReadXml(xmlReader)
                        End Using
                    End If

                End If

                ' ReadXml names a table after repeated elements, so the file must hold repeated
                ' row elements, each with FCAT and FCODE children. A duplicate FCAT value makes
                ' Dictionary.Add throw, giving 0.
                If FCATFileData IsNot Nothing AndAlso FCATFileData.Tables.Contains("row") Then

                    Dim FCATFileDataDictionary As New Dictionary(Of String, String)

                    For Each row As DataRow In FCATFileData.Tables("row").Rows
                        FCATFileDataDictionary.Add(CStr(row("FCAT")), CStr(row("FCODE")))
                    Next

                    Dim MelremexSelectors As String() = MelremexFCATSelector.Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim NewModel As StringBuilder = New StringBuilder()

                    ' Local mode's -1, or an FTP index with no matching selector group, falls back
                    ' to group 0 only when exactly one group is configured; otherwise the call
                    ' returns 114.
                    If FtpFoundAtSuccessfulIndex = -1 OrElse FtpFoundAtSuccessfulIndex >= MelremexSelectors.Count Then
                        If MelremexSelectors.Count = 1 Then
                            ' Will pass this
                            ' Leaving it, because if it is an XML, this may be needed
                            FtpFoundAtSuccessfulIndex = 0
                        Else
                            '' There will be a recipe mismatch...
                            CheckMelremexFTPModelFromScannedModel = 114
                            Response = $"Customization Data for 'Melremex - FTP FCAT FILE for Model' - Failed to Process FCODE Index Incorrect '{FtpFoundAtSuccessfulIndex}'"
                            Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                            Exit Function
                        End If
                    End If

                    Dim SelectorLocation As String = MelremexSelectors(FtpFoundAtSuccessfulIndex)

                    ' Each comma-separated FCAT key appends its trimmed FCODE in order. Example:
                    ' codes {A:"X ", B:"Y"} with selector "A,B" yield "XY". Keys are matched
                    ' case-sensitively.
                    For Each selector As String In SelectorLocation.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        If FCATFileDataDictionary.Keys.Contains(selector) Then
                            NewModel.Append(FCATFileDataDictionary(selector).Trim)
                        Else
                            Try
                                ' With Melremex-ComplexFCAT enabled and only one selector group, a
                                ' missing key adds the literal "NONE" in its place, giving
                                ' "XYNONE". Otherwise a missing key ends the call with 104.
                                If CustomizationHandler.GetInstance().IsEnabled("Melremex-ComplexFCAT") AndAlso MelremexSelectors.Count = 1 Then
                                    Try
                                        NewModel.Append("NONE")
                                    Catch ex As Exception
                                    End Try
                                Else
                                    '' Error Condition #104
                                    CheckMelremexFTPModelFromScannedModel = 104
                                    Response = String.Concat("Customization Data for 'Melremex - FTP FCAT FILE for Model' - Failed to Process the FCAT File '", Path.Combine(DefaultSavePath, FCATFileName), "', FCAT File does not contain the FCAT '", selector, "'.")
                                    Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                                    Exit Function
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    ' This is the only place Model is changed; every earlier exit leaves the
                    ' caller's value untouched.
                    Model = NewModel.ToString()

                    CheckMelremexFTPModelFromScannedModel = 1
                    Exit Function
                End If

                ' Reached when the XML was read but produced no table named "row".
                CheckMelremexFTPModelFromScannedModel = 103
                Response = String.Concat("Customization Data for 'Melremex - FTP FCAT FILE for Model' - Failed to Process the FCAT File '", Path.Combine(DefaultSavePath, FCATFileName), "'.")
                Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                Exit Function
            End If

            ' Reached only when the customization is disabled; Model and Response are left as
            ' passed in.
            Return 1
        Catch ex As Exception
            ' Any exception not handled above, including a bad XML file or missing FCAT or FCODE
            ' columns, gives 0.
            CheckMelremexFTPModelFromScannedModel = 0
            Response = "Processing Melremex FTP File Failed. Please check log for error message and stack trace."
            Log.GetInstance.AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Function

    ''' <summary>
    ''' Tells whether candidatePath resolves to a location under baseFolder after both become full
    ''' paths; an empty base means the current directory. Any exception while resolving, such as
    ''' invalid path characters, returns False.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
            ' The trailing separator keeps a sibling with a shared prefix out. Without it, base
            ' "C:\store" would accept "C:\store2\x.xml".
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            ' The comparison ignores case, and the base folder itself, given without a trailing
            ' separator, does not count as inside.
            Return Path.GetFullPath(candidatePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
