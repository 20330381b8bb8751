Imports DataservData
Imports AlveZa.Components.Communications
Imports System.Threading.Tasks
Imports System.Threading
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Tags.Tag
Imports AlveZa.Global
Imports AlveZa.Global.EventLog
Imports AlveZa.Global.DataservManagement
Imports AlveZa.Global.Functions
Imports DataservNeighborhood
Imports DataservNotification
Imports DataservSecurity
Imports DataservPLC
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary

Partial Module modResponse
    ''' <summary>
    ''' Decodes the uploaded file, saves it, replies, then optionally forwards it to sister systems
    ''' and reloads any running configuration that the file feeds. The default target is the
    ''' configuration data path. originalpath keeps the unresolved placeholder token so that a
    ''' forwarded request makes each sister resolve the token against its own configuration path
    ''' instead of this machine's path.
    ''' </summary>
    Private Sub RespondPutFile(ByVal myRequest As Request)
        Dim myputFile = DirectCast(DeserializeFromBase64(myRequest.QueryString("File"), GetType(DataServFile)), DataServFile)

        Dim savePath As String = Configuration.ConfigurationDataPath
        Dim originalpath = "%%SPECIAL::CONFIGURATIONDATAPATH%%"

        ' A Path in the query string overrides the default save folder for this machine only;
        ' forwarding uses originalpath, which is read from the original query string.
        If myRequest.QueryString.Contains("Path") Then savePath = myRequest.QueryString("Path")

        If myRequest.OriginalQueryString.Contains("PATH") Then originalpath = myRequest.OriginalQueryString("PATH")

        Try
            ' The client gets its success reply right after the write and before any reload, so a
            ' later reload failure is only logged and never reaches the client.
            WriteFileWithBackup(savePath, myputFile.Name, myputFile.FileBytes)
            RespondPlainXML(myRequest, "File " + myputFile.Name + " saved to '" + savePath + "'")

            If IsWorkOrderDefinitionPutFileName(myputFile.Name) Then
                NotifyWorkOrderDefinitionsSaved()
            End If
            CheckForLiveUpdateFile(myputFile.Name)
        Catch ex As Exception
            ' On a failed write the first 100 bytes are decoded as UTF-8 into a log preview, with
            ' "..." appended when the file is longer. If decoding throws, the placeholder text is
            ' logged instead.
            Dim MyPreviewArray = myputFile.FileBytes.Take(100).ToArray
            Dim myString = "UNABLE TO DECODE UTF8 BYTES"
            Try
                myString = Encoding.UTF8.GetString(MyPreviewArray)
                If myputFile.FileBytes.Length > 100 Then myString += "..."
            Catch : End Try
            AllDataservLog.AddLogItem("PutFile failed for file '" + IO.Path.Combine(savePath, myputFile.Name) + "'" + Environment.NewLine + Environment.NewLine + myString, LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Error)
            RespondBadCommand(myRequest, ex.ToString)
            ' Leaving here skips sister forwarding and the configuration reload, so a file that
            ' failed to save locally is never propagated.
            Exit Sub
        End Try

        ' Forwarding runs only when ToSisters is exactly "TRUE". The same DataServFile is
        ' re-serialized into a PutFile command.
        If myRequest.QueryString.Contains("ToSisters") AndAlso myRequest.QueryString("ToSisters").Equals("TRUE") Then
            Dim myPath As String = String.Format("PutFile?Path={0}&File={1}", originalpath, SerializeToBase64(myputFile))

            ' Each sister's IssueCommand starts on its own pool task. The list is never awaited,
            ' so this method returns without waiting for the sisters, and their results do not
            ' affect the reply already sent.
            Dim allTasks = (From sis In AllDataservSisterSystems.Cast(Of DataservNeighborhood.DataservSystem)()
                            Select System.Threading.Tasks.Task.Run(Function() sis.IssueCommand(myPath))).ToList()
        End If

        Try
            ' The name is upper-cased, and each Case literal is upper-case as well, so matching
            ' ignores the case of the uploaded file name.
            Select Case myputFile.Name.ToUpper
                Case "IDLOOKUPS.XML".ToUpper
                    AllDataservLog.AddLogItem("Updating ID Lookups from Dashboard User Save", LogItem.DataservEvents.OnTheFlyConfigAdjustmentAttempted, LogLevel.Info)
                    LoadLookups()
                Case "SNIFFERTESTS.XML"
                    AllDataservSnifferTests.Load()
                ' Notification rules are reloaded only when the EnableNotification environment
                ' item is true and both the nested notification handler and the data source
                ' manager exist. Otherwise the new file sits on disk until something else loads
                ' it.
                Case "RULES.ENCRYPTED".ToUpper
                    AllDataservLog.AddLogItem("Updating Notification Rules From Dashboard User Save.", LogItem.DataservEvents.OnTheFlyConfigAdjustmentAttempted, LogLevel.Info)
                    If CBool(AllDataservEnvironmentItems.Item("EnableNotification").Value) Then
                        If DataservNotificationNestedHandler.Exists AndAlso DataSourceManager.Exists Then
                            Dim myDataset As New DataSet
                            ' The inline schema defines a Rules dataset of
                            ' DataservNotificationRule rows with string columns. The schema is
                            ' declared before the encrypted XML is read, so the data loads into
                            ' these columns.
                            myDataset.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" standalone=""yes""?><xs:schema id=""Rules"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">  <xs:element name=""Rules"" msdata:IsDataSet=""true"" msdata:UseCurrentLocale=""true"">    <xs:complexType>      <xs:choice minOccurs=""0"" maxOccurs=""unbounded"">        <xs:element name=""DataservNotificationRule"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Rule"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""OneShot"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Message"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Addresses"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Enabled"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""MailServer"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Description"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Type"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""BasicOptionType"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""OptionValue"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:choice>    </xs:complexType>  </xs:element></xs:schema>"))
                            ' The rules are read from the configuration data path, not from
                            ' savePath. A file saved elsewhere through a Path override therefore
                            ' does not change the rules that get loaded.
                            SecurityManager.ReadEncryptedXML(myDataset, myputFile.Name, Configuration.ConfigurationDataPath)
                            DataSourceManager.getInstance.LoadRules(myDataset)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Reload errors are caught separately from save errors, so a bad configuration file is
            ' logged without undoing the save or the reply.
            AllDataservLog.AddLogItem($"Could not update running configuration from PutFile request: {myRequest}", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Saves a file sent in reply to a screen request. The target is a subfolder of ScreenRequests
    ''' under the configuration data path, and that subfolder is taken from the original request
    ''' name.
    ''' </summary>
    Private Sub RespondRequestRespondScreenRequest(ByVal myRequest As Request)
        ' Both OriginalRequest and File must be present. Otherwise the request is logged and
        ' rejected before any decoding happens.
        If Not myRequest.QueryString.Contains("OriginalRequest") OrElse Not myRequest.QueryString.Contains("File") Then
            AllDataservLog.AddLogItem($"RespondScreenREquest QueryString was Malformed. {myRequest}", LogItem.DataservEvents.FileOperationFailed, LogLevel.Info)
            RespondBadCommand(myRequest, "RespondScreenRequest QueryString was Malformed.")
            Exit Sub
        End If

        Try
            Dim myPutFile = DirectCast(DeserializeFromBase64(myRequest.QueryString("File"), GetType(DataServFile)), DataServFile)
            Dim originalFileName As String = myRequest.QueryString("OriginalRequest")
            ' The name is split on backslashes with empty parts dropped, and the second part
            ' becomes the subfolder. For example, "Screens\Line1\Main.xml" gives "Line1". A name
            ' with fewer than two parts throws, and the Catch below rejects it.
            Dim originalFileSavePath = originalFileName.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)(1)
            Dim savePath As String = Path.Combine(Configuration.ConfigurationDataPath, "ScreenRequests", originalFileSavePath)

            WriteFileWithBackup(savePath, myPutFile.Name, myPutFile.FileBytes)
            RespondPlainXML(myRequest, "File " + myPutFile.Name + " saved to '" + savePath + "'")
        Catch ex As Exception
            AllDataservLog.AddLogItem($"Failed processing RespondScrenRequest from: {myRequest}", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            RespondBadCommand(myRequest, "Failed processing RespondScreenRequest, See log for details.")
        End Try

    End Sub

    ''' <summary>
    ''' Reacts to saved files that need a live reload. The static locals persist across every call
    ''' in the process, so they act as shared state between concurrent PutFile requests.
    ''' </summary>
    Private Sub CheckForLiveUpdateFile(ByVal myFileName As String)
        Static KeyComponentUpdateInProgress As Boolean = False
        Static IDLookupsUpdateInProgress As Boolean = False
        Static KeyComponentUpdateLock As New Object

        Select Case myFileName.ToUpper
            Case "KEYCOMPONENT.XML"
                Dim startUpdate As Boolean = False
                ' Only the check-and-set of the in-progress flag is locked. A second
                ' KEYCOMPONENT.XML save that arrives during an update finds the flag set and
                ' returns without reloading.
                SyncLock KeyComponentUpdateLock
                    If Not KeyComponentUpdateInProgress Then
                        KeyComponentUpdateInProgress = True
                        startUpdate = True
                    End If
                End SyncLock
                If startUpdate Then
                    AllDataservLog.AddLogItem("Updating Key Component from Remote ", LogItem.DataservEvents.KeyComponentFileLiveUpdated, LogLevel.Info)
                    ' Polls every 50 ms until no cycles are running, so the key components are
                    ' never swapped in under an active cycle. If cycles keep running, this call
                    ' blocks the request thread.
                    Do Until AllRunningCycles.Count = 0
                        Thread.Sleep(50)
                    Loop
                    LoadKeyComponents()
                    ' The flag is cleared outside the lock after loading. If LoadKeyComponents
                    ' throws, the flag stays set, and later key component saves skip the reload.
                    KeyComponentUpdateInProgress = False
                End If
            ' IDLOOKUPS.XML matches here but does nothing. Lookups are reloaded in the later
            ' Select of RespondPutFile.
            Case "IDLOOKUPS.XML"
            Case Else
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Returns one file from disk, serialized to Base64 and optionally compressed.
    ''' </summary>
    Private Sub RespondFile(ByVal MyRequest As Request)
        Dim logicalPath As String = MyRequest.QueryString("PATH")
        ' The check ignores case, but Replace matches case-sensitively, so only the upper-case
        ' form of the token is swapped for the configuration data path.
        If logicalPath.ToUpper().Contains("%%SPECIAL::CONFIGURATIONDATAPATH%%") Then
            logicalPath = logicalPath.Replace("%%SPECIAL::CONFIGURATIONDATAPATH%%", Configuration.ConfigurationDataPath)
        End If

        Dim isCompressed As Boolean = False

        If MyRequest.QueryString.Contains("COMPRESSED") Then
            ' COMPRESSED is compared without regard to case, so "true" and "True" both turn on
            ' compression.
            isCompressed = MyRequest.QueryString("COMPRESSED").ToString.Equals("TRUE", StringComparison.OrdinalIgnoreCase)
        End If

        If IO.File.Exists(logicalPath) Then
            Dim myFile As New DataServFile(logicalPath)

            If MyRequest.QueryString.Contains("TYPE") Then
                RespondSerializedObject(MyRequest, IIf(isCompressed, Convert.ToBase64String(SerializeToMemoryStream(myFile.FileBytes).Compress(New Version(MyRequest.Client.AssemblyVersion).Build >= 5)), SerializeToBase64(myFile.FileBytes)), myFile.FileBytes.GetType.ToString, "1", isCompressed)
            Else
                RespondSerializedObject(MyRequest, IIf(isCompressed, Convert.ToBase64String(SerializeToMemoryStream(myFile).Compress(New Version(MyRequest.Client.AssemblyVersion).Build >= 5)), SerializeToBase64(myFile)), myFile.GetType.ToString, "1", isCompressed)
            End If
        Else
            RespondBadCommand(MyRequest, "File '" + logicalPath + "' does not exist.")
        End If
    End Sub

    Private Sub RespondRemoveFile(ByVal myrequest As Request)
        Dim path As String = myrequest.QueryString("PATH")
        ' Only PERMANENT equal to exactly "TRUE" passes False as the third argument. Every other
        ' value passes True, and the reply then reports that a backup was kept.
        If myrequest.QueryString.Contains("PERMANENT") AndAlso myrequest.QueryString("PERMANENT") = "TRUE" Then
            RemoveFile(System.IO.Path.GetDirectoryName(path), System.IO.Path.GetFileName(path), False)
            RespondPlainXML(myrequest, "File " + path + " Removed.")
        Else
            RemoveFile(System.IO.Path.GetDirectoryName(path), System.IO.Path.GetFileName(path), True)
            RespondPlainXML(myrequest, "File " + path + " Removed. Backup saved to Backup Directory.")
        End If
    End Sub

    Private Sub RespondDirectoryInfo(ByVal MyRequest As Request)
        ' With TYPE present, the reply is a plain list of FileInfo for the folder's top-level
        ' files. Otherwise it is a DataservDirectoryInfo built with True.
        If MyRequest.QueryString.Contains("TYPE") Then
            Dim dirInfo As New IO.DirectoryInfo(MyRequest.QueryString("PATH"))
            Dim files As New List(Of IO.FileInfo)(dirInfo.GetFiles)
            RespondSerializedObject(MyRequest, SerializeToBase64(files), files.GetType.ToString, "1", False)
        Else
            Dim myDirectory As New DataservDirectoryInfo(MyRequest.QueryString("PATH"), True)
            RespondSerializedObject(MyRequest, SerializeToBase64(myDirectory), myDirectory.GetType.ToString, "1", False)
        End If
    End Sub

    Private Sub RespondGetDrives(ByVal myRequest As Request)
        ' Each drive reported by the machine is wrapped in a DataservDrive so the collection can
        ' be serialized for the client.
        Dim driveList = My.Computer.FileSystem.Drives
        Dim myDriveCollection As New DataservDriveCollection
        For Each drive In driveList
            myDriveCollection.Add(New DataservDrive(drive))
        Next
        RespondSerializedObject(myRequest, SerializeToBase64(myDriveCollection), myDriveCollection.GetType.ToString, "1", False)
    End Sub

    ''' <summary>
    ''' Sets or clears one bit of a PLC tag. The tag name is resolved first, and then the tag type
    ''' decides how the bit is reached.
    ''' </summary>
    Private Sub RespondWriteBit(ByVal myRequest As Request)
        Dim tagName As String = myRequest.QueryString("TAG")
        Dim value As String = myRequest.QueryString("VALUE")
        Dim bitPos As String = myRequest.QueryString("BITPOS")

        Dim myTag As Tag = RegularExpression.Parse(tagName, Nothing)

        If Not myTag Is Nothing Then
            Select Case myTag.Type
                ' For integer tags, the bit number comes from BITPOS. Integer.Parse throws if
                ' BITPOS or VALUE is not numeric.
                Case Tag_Type.SInt, Tag_Type.Int, Tag_Type.DInt, Tag_Type.LInt
                    RespondWriteBit_Integer(myRequest, myTag, Integer.Parse(bitPos), Integer.Parse(value))
                ' A bit-position tag points at its parent integer through Source. The parent is
                ' parsed, and the bit number stored in the bit tag is used instead of BITPOS.
                Case Tag_Type.BitPos
                    Dim parentTag As Tag = RegularExpression.Parse(myTag.Source, Nothing)
                    RespondWriteBit_Integer(myRequest, parentTag, myTag.BitPosition, Integer.Parse(value))
                ' Bool tags have no bits to mask, so VALUE is written to the tag unchanged.
                Case Tag_Type.Bool
                    WriteSpecificTag(tagName, value)
                    RespondPlainXML(myRequest, "Tag Written Successfully")
                Case Else
                    RespondBadCommand(myRequest, "The Type '" + myTag.Type.ToString + "' Cannot be Written by Bit.")
            End Select
        Else
            RespondBadCommand(myRequest, "The Tag '" + tagName + "' Does Not Exist.")
            AllDataservLog.AddLogItem("The Tag '" + tagName + "' Does Not Exist.", LogItem.DataservEvents.PLCWriteFailed, LogLevel.Info)
        End If
    End Sub

    ''' <summary>
    ''' Performs a read-modify-write. The current value is read, one bit is changed, and the whole
    ''' integer is written back. Another write to the same tag between the read and the write would
    ''' be overwritten.
    ''' </summary>
    Private Sub RespondWriteBit_Integer(ByVal myRequest As Request, ByVal myTag As Tag, ByVal iBitPos As Integer, ByVal iValue As Integer)
        Try
            Dim currentValue = ReadSpecificTag(myTag).Value
            Dim currentSystemType = Tag.GetSystemTypeFromTagType(myTag.Type)
            Select Case currentSystemType
                Case GetType(System.Byte)
                    ' VALUE 1 ORs the bit in, and any other VALUE clears it. For example, with a
                    ' current value of 5 (0101): bit 1 and value 1 give 5 Or 2 = 7, while bit 2
                    ' and value 0 give 5 And Not 4 = 1.
                    Dim newValue As Byte = If(iValue = 1, (Convert.ToByte(currentValue) Or (iValue << iBitPos)), (Convert.ToByte(currentValue) And Not (1 << iBitPos)))
                    WriteSpecificTag(myTag.FullName, newValue.ToString)
                Case GetType(System.Int16)
                    Dim newValue As Int16 = If(iValue = 1, (Convert.ToInt16(currentValue) Or (iValue << iBitPos)), (Convert.ToInt16(currentValue) And Not (1 << iBitPos)))
                    WriteSpecificTag(myTag.FullName, newValue.ToString)
                Case GetType(System.Int32)
                    Dim newValue As Int32 = If(iValue = 1, (Convert.ToInt32(currentValue) Or (iValue << iBitPos)), (Convert.ToInt32(currentValue) And Not (1 << iBitPos)))
                    WriteSpecificTag(myTag.FullName, newValue.ToString)
                Case GetType(System.Int64)
                    ' The shift operands are widened to Long so that bit positions up to 63 reach
                    ' the upper half of a 64-bit value.
                    Dim newValue As Int64 = If(iValue = 1, (Convert.ToInt64(currentValue) Or (CLng(iValue) << iBitPos)), (Convert.ToInt64(currentValue) And Not (1L << iBitPos)))
                    WriteSpecificTag(myTag.FullName, newValue.ToString)
            End Select
            ' A system type that matches none of the cases writes nothing, yet the success reply
            ' is still sent.
            Respond(myRequest, "Tag Written Successfully")
        Catch ex As Exception
            RespondBadCommand(myRequest, "Failed to Write Bit: '" + ex.Message + "'")
            AllDataservLog.AddLogItem("Failed to Write Bit", LogItem.DataservEvents.PLCWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a write to a named coil on a named flowmeter. Both names are matched without regard
    ''' to case against their Display text.
    ''' </summary>
    Private Sub RespondWriteFlowmeterCoil(ByVal myRequest As Request)
        Dim flowmeterName As String = myRequest.QueryString("FLOWMETER")
        Dim flowmeterCoil As String = myRequest.QueryString("COIL")
        Dim requestedValue As String = myRequest.QueryString("VALUE")
        Dim myCoil As Transport.FlowmeterCoil = Nothing
        For Each Flowmeter As Transport.Flowmeter In AllDataservFlowmeters
            If Flowmeter.Display.ToUpper = flowmeterName.ToUpper Then
                For Each coil In Flowmeter.Coils
                    If coil.Display.ToUpper = flowmeterCoil.ToUpper Then myCoil = coil : Exit For
                Next
                ' The search stops at the first flowmeter whose name matches, even when none of
                ' its coils matched, so later flowmeters with the same name are never checked.
                Exit For
            End If
        Next

        If Not myCoil Is Nothing Then
            ' Spins without sleeping until any earlier write on this coil is no longer pending, so
            ' that write is not replaced before it completes.
            While myCoil.AwatingWrite
            End While
            ' CBool turns the VALUE text into the coil state. Text that is neither Boolean nor
            ' numeric throws here.
            myCoil.QueueWrite(CBool(requestedValue))
            RespondPlainXML(myRequest, "Flowmeter Write Request Submitted")
        Else
            RespondBadCommand(myRequest, "Could not locate Coil")
        End If
    End Sub

    ''' <summary>
    ''' Builds a zip of configuration and optional extra data in a temporary file, sends it as a
    ''' serialized DataServFile, and then deletes the temporary file. Each optional part is turned
    ''' on only when its flag is exactly "TRUE".
    ''' </summary>
    Private Sub RespondGetBackup(ByVal myRequest As Request)
        Dim includeLog As Boolean = myRequest.QueryString("LOG") = "TRUE"
        Dim includeCache As Boolean = myRequest.QueryString("CACHE") = "TRUE"
        Dim includeBackup As Boolean = myRequest.QueryString("BACKUP") = "TRUE"
        Dim includeBinaries As Boolean = myRequest.QueryString("BINARIES") = "TRUE"
        Dim includeDatabase As Boolean = myRequest.QueryString("SYSTEMDB") = "TRUE"

        Dim configPath As String = Configuration.ConfigurationDataPath
        Dim myZipPath As String = IO.Path.GetTempFileName()

        ' The archive opens in Update mode on the empty temporary file, so entries from several
        ' folders can be added one after another.
        Dim myZipArchive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(myZipPath, IO.Compression.ZipArchiveMode.Update)
        Try

        ' Top-level configuration files go under Config\ with False. SCRIPTS and Assets are added
        ' separately below with True, under their own Config\ prefixes.
        AddFilesToZipArchive(myZipArchive, configPath, "Config\", False)

        Dim myFilesPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files\")
        If IO.Directory.Exists(myFilesPath) Then
            AddFilesToZipArchive(myZipArchive, myFilesPath, "Files\", True)
        End If

        'Add our key scripts directory
        Dim scriptsPath As String = IO.Path.Combine(configPath, "SCRIPTS\")
        If IO.Directory.Exists(scriptsPath) Then
            AddFilesToZipArchive(myZipArchive, scriptsPath, "Config\SCRIPTS\", True)
        End If

        'Add our assets folder
        Dim assetPath As String = IO.Path.Combine(configPath, "Assets\")
        If IO.Directory.Exists(assetPath) Then
            AddFilesToZipArchive(myZipArchive, assetPath, "Config\Assets\", True)
        End If

        For Each fileUploadConfig As [Global].Models.FileUploadConfiguration In AllFileUploadConfigs
            If fileUploadConfig.IncludeInBackup Then
                Dim parseFileUploadRootPath = RegularExpression.ParseInserts(fileUploadConfig.RootPath)
                If Directory.Exists(parseFileUploadRootPath) Then
                    ' The entry prefix is the parsed root path with the configuration data path
                    ' removed. For example, root "C:\Data\Uploads\" with configuration path
                    ' "C:\Data\" gives "Uploads\".
                    AddFilesToZipArchive(myZipArchive, parseFileUploadRootPath, parseFileUploadRootPath.Replace(Configuration.ConfigurationDataPath, ""), True)
                End If
            End If
        Next

        If includeLog Then
            ' These folders are built by plain concatenation, so they rely on the configuration
            ' data path ending with a separator, unlike the Path.Combine calls above.
            Dim logPath As String = configPath + "Log\"
            If IO.Directory.Exists(logPath) Then
                AddFilesToZipArchive(myZipArchive, logPath, "Log\", True)
            End If
        End If
        If includeCache Then
            Dim cachePath As String = configPath + "OutputCache\"
            If IO.Directory.Exists(cachePath) Then
                AddFilesToZipArchive(myZipArchive, cachePath, "OutputCache\", True)
            End If
        End If
        If includeBackup Then
            Dim backupPath As String = configPath + "Backup\"
            If IO.Directory.Exists(backupPath) Then
                AddFilesToZipArchive(myZipArchive, backupPath, "Backup\", True)
            End If
        End If
        If includeDatabase Then
            ' The default database name is used unless the Cycle table is stored in SQL on a local
            ' server. In that case its DATABASE value is backed up instead, and for a remote
            ' server the default name is kept.
            Dim databaseToBackup As String = "DataServ"
            If AllDataservTables("Cycle") IsNot Nothing Then
                If AllDataservTables("Cycle").StorageType = DataservData.Table.DataStoreType.SQL Then
                    Dim myDict = SplitSQLConnectionString(AllDataservTables("Cycle").ConnectionString)
                    If myDict.ContainsKey("SERVER") AndAlso myDict.ContainsKey("DATABASE") Then
                        Dim server As String = myDict("SERVER")
                        If Not server = "localhost" AndAlso
                        Not server = "LOCALHOST" AndAlso
                        Not server = "127.0.0.1" Then

                        Else
                            databaseToBackup = myDict("DATABASE")
                        End If
                    End If
                End If
            End If
            ' A closing bracket in the name is doubled so that it stays inside the bracketed
            ' identifier. The backup is written to a fixed local file, which is then added as
            ' dbBackup\DataservDatabase.Bak.
            DataservSystemDatabase.QuickNonQuery($"BACKUP DATABASE [{databaseToBackup.Replace("]", "]]")}] TO DISK = 'c:\rensanor\DataservDatabase.Bak' WITH FORMAT, MEDIANAME = 'Automated_SQLServerBackups_via_DSE', NAME = 'Full Backup of Dataserv';")
            System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(myZipArchive, "c:\rensanor\DataservDatabase.Bak", "dbBackup\DataservDatabase.Bak")
        End If

        If includeBinaries Then
            ' The security database is prepared before the application folder is zipped and reset
            ' afterward. An exception between these two calls skips the reset.
            SecurityManager.getInstance().PrepForBackupSecurityDB()
            Dim myDirectory = Application.StartupPath
            If Not myDirectory.EndsWith("\") Then myDirectory += "\"
            AddFilesToZipArchive(myZipArchive, myDirectory, "Binaries\", False)
            AddFilesToZipArchive(myZipArchive, myDirectory + "x86", "Binaries\x86", True)
            AddFilesToZipArchive(myZipArchive, myDirectory + "x64", "Binaries\x64", True)
            SecurityManager.getInstance().ResetForRemote()
        End If

        myZipArchive.Dispose() 'must dispose before zip can be read.
        ' Disposing the backup file at the end of the Using releases it before the Finally block
        ' deletes the temporary zip.
        Using myBackupFile As New DataServFile(myZipPath)
            myBackupFile.Name = "ConfigurationBackup_" & SortDate() & ".zip" 'Override the name on the file.
            RespondSerializedObject(myRequest, SerializeToBase64(myBackupFile), myBackupFile.GetType.ToString, "1", False)
        End Using

        Finally
            ' Runs on success and on failure, so the archive is closed even if building it throws.
            ' Deleting the temporary file is best effort.
            myZipArchive.Dispose()
            Try
                System.IO.File.Delete(myZipPath)
            Catch ex As Exception
                'This failure is not customer-facing and has no impact on the program.
            End Try
        End Try

        ' Collects garbage so that any handles left on the temporary zip or backup files are
        ' released.
        GC.Collect() 'Attempt to clear up file locks.
    End Sub

    ''' <summary>
    ''' Returns every top-level file in a folder as a DataservFileCollection, optionally compressed.
    ''' The compression choice and the client-build rule follow RespondFile.
    ''' </summary>
    Private Sub RespondDirectory(ByVal myRequest As Request)
        Dim path As String = myRequest.QueryString("PATH")
        If IO.Directory.Exists(path) Then
            Dim fileArray As String() = IO.Directory.GetFiles(path, "*.*", IO.SearchOption.TopDirectoryOnly)
            Dim myFileCollection As New DataservFileCollection
            For idx As Integer = 0 To fileArray.Length - 1
                myFileCollection.Add(New DataServFile(fileArray(idx)))
            Next
            ' The COMPRESS text is compared with the Boolean True, so only text that converts to
            ' True selects the compressed reply.
            If myRequest.QueryString("COMPRESS") = True Then
                RespondSerializedObject(myRequest, Convert.ToBase64String(SerializeToMemoryStream(myFileCollection).Compress(New Version(myRequest.Client.AssemblyVersion).Build >= 5)), myFileCollection.GetType.ToString, "1", True)
            Else
                RespondSerializedObject(myRequest, SerializeToBase64(myFileCollection), myFileCollection.GetType.ToString, "1", False)
            End If
        Else
            RespondBadCommand(myRequest, "Directory Does Not Exist.")
        End If
    End Sub

End Module
