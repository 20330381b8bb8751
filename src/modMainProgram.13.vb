' Loads the startup configuration from XML files in the configuration data folder into the shared
' global collections: sister systems, data tables with their databases, recipes, and tags. Each
' loader first reads an inline XSD into a DataSet, so columns, types and parent-child relations
' exist even when the file is absent. It then reads the file if present and builds runtime objects
' from the rows. Tables are linked to database interfaces, which are shared by expanded connection
' string, and to cache tables once every table is loaded. Tag loading hands tag groups to PLCs and
' starts them reading, so only PLCs already in AllDataservPLCs when LoadTags runs take part.
Imports DataservData
Imports DataservLog
Imports DataservNeighborhood
Imports System.Net.Http
Imports System.Text
Imports System.IO
Imports AlveZa.DataservData

Partial Public Module modMainProgram

    ''' <summary>
    ''' Mirrors a sister station's online state into a Boolean tag named after its Display in the
    ''' SisterStation group, creating the group and the tag on first use. For example, Display
    ''' "Line2" gives the path TAGGROUP::SisterStation::TAG::Line2_Online. Any exception is logged
    ''' at Info level and not rethrown, so a tag problem does not stop the caller's loop.
    ''' </summary>
    Private Sub UpdateSisterTags(station As DataservSystem, status As Boolean)
        Try
            If AllDataservTaglist.TagGroups("SisterStation") Is Nothing Then AllDataservTaglist.TagGroups.Add(New Components.Tags.TagGroup("SisterStation", "N/A", -1, ""))
            If AllDataservTaglist.Tag($"TAGGROUP::SisterStation::TAG::{station.Display}_Online") Is Nothing Then AllDataservTaglist.TagGroups("SisterStation").Tags.Add(New Components.Tags.Tag($"{station.Display}_Online", "SisterStation", "", Components.Tags.Tag.Tag_Type.Bool, -1, "", False))
            ' The tag is looked up again after the add so the value goes to the instance held in
            ' the tag list.
            Dim T As Components.Tags.Tag = AllDataservTaglist.Tag($"TAGGROUP::SisterStation::TAG::{station.Display}_Online")
            ' If the tag still cannot be found, the method returns without writing anything.
            If T Is Nothing Then Exit Sub
            T.Value = status
        Catch ex As Exception
            AllDataservLog.AddLogItem("Could Not Update Sister Station Ping Tag.", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one DataservSystem per SYSTEM row of SisterSystem.xml, registers it in
    ''' AllDataservSisterSystems, sets its online tag to False, and subscribes to its online state
    ''' changes.
    ''' </summary>
    Private Sub LoadSisterSystems()
        Dim SisterSystemXMLData As New DataSet()
        Dim SisterSystemXMLSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""SYSTEMS"">" & _
            "    <xs:complexType>" & _
            "      <xs:sequence>" & _
            "        <xs:element name=""SYSTEM"">" & _
            "          <xs:complexType>" & _
            "            <xs:sequence>" & _
            "              <xs:element name=""Display"" type=""xs:string"" />" & _
            "              <xs:element minOccurs=""0"" name=""GUID"" type=""xs:string"" />" & _
            "              <xs:element name=""SIQSerial"" type=""xs:string"" />" & _
            "              <xs:element name=""HostName"" type=""xs:string"" />" & _
            "              <xs:element name=""IP"" type=""xs:string"" />" & _
            "              <xs:element name=""ListenPort"" type=""xs:string"" />" & _
            "              <xs:element name=""SystemType"" type=""xs:string"" />" & _
            "              <xs:element minOccurs=""0"" name=""Line"" type=""xs:string"" />" & _
            "              <xs:element name=""Generation"" type=""xs:int"" default=""1"" />" & _
            "            </xs:sequence>" & _
            "          </xs:complexType>" & _
            "        </xs:element>" & _
            "      </xs:sequence>" & _
            "    </xs:complexType>" & _
            "  </xs:element>" & _
            "</xs:schema>"
        ' Loading the schema first gives the SYSTEM table its columns even when no file exists, so
        ' the column layout is fixed by the schema rather than by whatever the file contains.
        SisterSystemXMLData.ReadXmlSchema(New StringReader(SisterSystemXMLSchema))
        If File.Exists([Global].Configuration.ConfigurationDataPath & "SisterSystem.xml") Then
            SisterSystemXMLData.ReadXml([Global].Configuration.ConfigurationDataPath & "SisterSystem.xml")
            For Each drSystem As DataRow In SisterSystemXMLData.Tables("SYSTEM").Rows
                Dim NewSystem As New DataservSystem(drSystem, False)
                AllDataservSisterSystems.Add(NewSystem)
                ' The tag starts as False until the system reports a state through
                ' OnlineStateChangedHandler, which is attached on the next line.
                UpdateSisterTags(NewSystem, False)
                AddHandler NewSystem.OnlineStateChanged, AddressOf OnlineStateChangedHandler
            Next
        Else
            ' Without a file, the empty DataSet shaped by the schema is written out, leaving a
            ' starter SisterSystem.xml to be filled in later.
            SisterSystemXMLData.WriteXml([Global].Configuration.ConfigurationDataPath & "SisterSystem.xml")
        End If
    End Sub

    ''' <summary>
    ''' Creates every configured Table, gives each one a database interface, and then resolves local
    ''' cache links. Cache tables are looked up by name only after all tables are added, so a table
    ''' may name a cache table that comes later in the file.
    ''' </summary>
    Private Sub LoadTables()
        Dim TableData As New DataSet
        Dim TableXmlSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
"  <xs:element name=""TABLES"">" & _
"    <xs:complexType>" & _
"      <xs:sequence>" & _
"        <xs:element maxOccurs=""unbounded"" name=""Table"">" & _
"          <xs:complexType>" & _
"            <xs:sequence>" & _
"              <xs:element name=""Name"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""DatabaseName"" type=""xs:string"" />" & _
"              <xs:element name=""Display"" type=""xs:string"" />" & _
"              <xs:element name=""StorageType"" type=""xs:int"" />" & _
"              <xs:element name=""CommandType"" type=""xs:int"" />" & _
"              <xs:element name=""IdentityColumn"" type=""xs:string"" />" & _
"              <xs:element name=""AppendMethod"" type=""xs:int"" />" & _
"              <xs:element name=""ConnectionString"" type=""xs:string"" />" & _
"              <xs:element name=""SchemaStyle"" type=""xs:int"" />" & _
"              <xs:element name=""SchemaLocation"" type=""xs:string"" />" & _
"              <xs:element name=""ShownInOutputView"" type=""xs:boolean"" />" & _
"              <xs:element name=""DisableProcessing"" type=""xs:boolean"" default=""false"" />" & _
"              <xs:element name=""DisableProcessing_User"" type=""xs:string"" default="""" />" & _
"              <xs:element name=""DisableProcessing_Date"" type=""xs:dateTime"" default=""1970-01-01T00:00:00"" />" & _
"              <xs:element name=""IsSnifferTable"" type=""xs:boolean"" default=""false"" />" & _
"              <xs:element name=""AutoLoad"" type=""xs:boolean"" default=""false"" />" & _
"              <xs:element name=""LoadRange"" type=""xs:int"" default=""30"" />" & _
"              <xs:element name=""UseUTC"" type=""xs:boolean"" default=""false"" />" & _
"              <xs:element minOccurs=""0"" name=""TemplateFile"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""CodeField"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""SerialField"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""ModelField"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""DateField"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""LocalCacheTable"" type=""xs:string"" />" & _
"              <xs:element minOccurs=""0"" name=""LocalCacheStyle"" type=""xs:int"" />" & _
"              <xs:element minOccurs=""0"" name=""LocalCacheFailoverStyle"" type=""xs:int"" />" & _
"              <xs:element maxOccurs=""unbounded"" name=""KeyField"">" & _
"                <xs:complexType>" & _
"                  <xs:sequence>" & _
"                    <xs:element name=""Name"" type=""xs:string"" />" & _
"                  </xs:sequence>" & _
"                </xs:complexType>" & _
"              </xs:element>" & _
"              <xs:element maxOccurs=""unbounded"" name=""Field"">" & _
"                <xs:complexType>" & _
"                  <xs:sequence>" & _
"                    <xs:element name=""Name"" type=""xs:string"" />" & _
"                    <xs:element name=""Display"" type=""xs:string"" />" & _
"                    <xs:element name=""DataType"" type=""xs:string"" />" & _
"                    <xs:element name=""DefaultValue"" type=""xs:string"" default="""" />" & _
"                  </xs:sequence>" & _
"                </xs:complexType>" & _
"              </xs:element>" & _
"            </xs:sequence>" & _
"          </xs:complexType>" & _
"        </xs:element>" & _
"      </xs:sequence>" & _
"    </xs:complexType>" & _
" <xs:unique name=""Constraint2"">" & vbCrLf & _
"              <xs:selector xpath="".//Table"" />" & vbCrLf & _
"              <xs:field xpath=""Name"" />" & vbCrLf & _
 "              </xs:unique> " & _
"</xs:element>" & _
"</xs:schema>"

        ' The xs:unique constraint on Name makes ReadXml fail when two Table rows share a name.
        ' The nested KeyField and Field elements become child tables linked to Table through an
        ' automatically generated Table_Id column.
        TableData.ReadXmlSchema(New StringReader(TableXmlSchema))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "Table.xml") Then
            TableData.ReadXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
        End If
        ' Table.xml is written back only when VerifyMainTables_XML returns True for the DataSet
        ' that was just loaded.
        If VerifyMainTables_XML(TableData) Then TableData.WriteXml([Global].Configuration.ConfigurationDataPath & "Table.xml")

        Dim useDefaultOracleManagedConnection As Boolean = False
        For I = 0 To TableData.Tables("Table").Rows.Count - 1
            Dim drTable As DataRow = TableData.Tables("Table").Rows(I)
            ' Child rows are matched on the generated key. For example, a Table row with Table_Id
            ' 3 gives the filter "Table_Id=3", which returns only that table's Field rows. The
            ' value is numeric, so no quoting is needed.
            Dim drFields() As DataRow = TableData.Tables("Field").Select("Table_Id=" & drTable("Table_Id"))
            Dim drKeyFields() As DataRow = TableData.Tables("KeyField").Select("Table_Id=" & drTable("Table_Id"))
            Dim index As Integer = AllDataservTables.Add(New Table(drTable, drFields, drKeyFields))
            Dim eStorageType As Table.DataStoreType = drTable("StorageType")
            ' Databases are matched on the connection string after ParseInserts expands it, so
            ' tables whose expanded strings are equal share one database object. Only exactly one
            ' match is reused; zero matches, or more than one, lead to a new object.
            Dim thisDatabase As IEnumerable(Of DataservDatabase) = From DB As DataservDatabase In AllDataservDatabases Where DB.ConnectionString = RegularExpression.ParseInserts(drTable("ConnectionString"))
            If thisDatabase.Count = 1 Then
                AllDataservTables(index).Database = thisDatabase(0)
            Else
                Dim NewDB As DataservDatabase = Nothing
                ' The interface class is chosen by StorageType, and each branch also stamps that
                ' type on the new object. AddHandler below needs NewDB to be set, so StorageType
                ' must be one of these cases.
                Select Case eStorageType
                    Case DataservData.Table.DataStoreType.SQL : NewDB = New DataservSQLInterface(RegularExpression.ParseInserts(drTable("ConnectionString"))) : NewDB.StorageType = DataservData.Table.DataStoreType.SQL
                    ' XML storage also takes the expanded schema location and the schema style
                    ' from the row, besides the connection string.
                    Case DataservData.Table.DataStoreType.XML : NewDB = New DataservXMLInterface(RegularExpression.ParseInserts(drTable("ConnectionString")), RegularExpression.ParseInserts(drTable("SchemaLocation")), CType(drTable("SchemaStyle"), Table.SchemaStyle)) : NewDB.StorageType = DataservData.Table.DataStoreType.XML
                    Case DataservData.Table.DataStoreType.Oracle : NewDB = New DataservOracleInterface(RegularExpression.ParseInserts(drTable("ConnectionString"))) : NewDB.StorageType = DataservData.Table.DataStoreType.Oracle
                    Case DataservData.Table.DataStoreType.SQLite : NewDB = New DataservSQLiteInterface(RegularExpression.ParseInserts(drTable("ConnectionString"))) : NewDB.StorageType = DataservData.Table.DataStoreType.SQLite
                    Case DataservData.Table.DataStoreType.ODBC : NewDB = New DataservODBCInterface(RegularExpression.ParseInserts(drTable("ConnectionString"))) : NewDB.StorageType = DataservData.Table.DataStoreType.ODBC
                    Case DataservData.Table.DataStoreType.OracleManaged : NewDB = New DataservDatabase_OracleManaged(RegularExpression.ParseInserts(drTable("ConnectionString"))) : NewDB.StorageType = DataservData.Table.DataStoreType.OracleManaged
                    Case DataservData.Table.DataStoreType.MySQL : NewDB = New DataservDatabase_MySQL(RegularExpression.ParseInserts(drTable("ConnectionString"))) : NewDB.StorageType = DataservData.Table.DataStoreType.MySQL

                End Select
                ' The error event is wired once per new database object, so tables sharing a
                ' database log through a single subscription.
                AddHandler NewDB.DataservDatabaseError, AddressOf LogDatabaseError
                ' Adding the new object to AllDataservDatabases lets later rows in this loop find
                ' and reuse it.
                AllDataservDatabases.Add(NewDB)
                AllDataservTables(index).Database = NewDB
            End If
        Next
        For Each Table As Table In AllDataservTables
            ' An empty LocalCacheTableName means no cache. A name that matches no loaded table
            ' leaves CacheTable unchanged.
            If Table.LocalCacheTableName <> "" Then
                If AllDataservTables(Table.LocalCacheTableName) IsNot Nothing Then Table.CacheTable = AllDataservTables(Table.LocalCacheTableName)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Logs a DatabaseReadFailed entry at Info level for a database error event, naming the
    ''' sender's connection string when the sender is a DataservDatabase. The Catch writes the
    ''' generic message, so a failure while building the detailed text still produces a log entry.
    ''' </summary>
    Private Sub LogDatabaseError(sender As Object, sMessage As String, sStackTrace As String)
        Try
            If TypeOf sender Is DataservDatabase Then
                AllDataservLog.AddLogItem($"Database Error on '{CType(sender, DataservData.DataservDatabase).ConnectionString}'", LogItem.DataservEvents.DatabaseReadFailed, sMessage, sStackTrace, LogLevel.Info)
            Else
                AllDataservLog.AddLogItem("Database Error", LogItem.DataservEvents.DatabaseReadFailed, sMessage, sStackTrace, LogLevel.Info)
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Database Error", LogItem.DataservEvents.DatabaseReadFailed, sMessage, sStackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one Recipe per RECIPE row, passing it the RecipeField rows linked through the
    ''' RECIPE_Id column that the DataSet generates from the nesting. The unique constraint on Name
    ''' makes ReadXml reject duplicate recipe names.
    ''' </summary>
    Private Sub LoadRecipes()
        Dim RecipeData As New DataSet
        Dim RecipeXMLSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""RECIPES"">" & _
            "    <xs:complexType>" & _
            "      <xs:sequence>" & _
            "        <xs:element name=""RECIPE"">" & _
            "          <xs:complexType>" & _
            "            <xs:sequence>" & _
            "              <xs:element name=""Name"" type=""xs:string"" />" & _
            "              <xs:element name=""Display"" type=""xs:string"" />" & _
            "              <xs:element name=""ShowToUser"" type=""xs:boolean"" />" & _
            "              <xs:element name=""SourceTable"" type=""xs:string"" />" & _
            "              <xs:element name=""KeyComponentMaster"" minOccurs=""0"" type=""xs:string"" />" & _
            "              <xs:element name=""LookupField"" type=""xs:string"" />" & _
            "              <xs:element name=""XAMLFile"" type=""xs:string"" />" & _
            "              <xs:element name=""TriggerField"" type=""xs:string"" />" & _
            "              <xs:element name=""RequiresRevisionLogs"" minOccurs=""0"" type=""xs:boolean"" />" & _
            "              <xs:element name=""RecipeField"">" & _
            "                <xs:complexType>" & _
            "                  <xs:sequence>" & _
            "                    <xs:element name=""Source"" type=""xs:string"" />" & _
            "                    <xs:element name=""Destination"" type=""xs:string"" />" & _
            "                    <xs:element name=""Display"" type=""xs:string"" minOccurs=""0"" />" & _
            "                  </xs:sequence>" & _
            "                </xs:complexType>" & _
            "              </xs:element>" & _
            "            </xs:sequence>" & _
            "          </xs:complexType>" & _
            "        </xs:element>" & _
            "      </xs:sequence>" & _
        "    </xs:complexType>" & _
            " <xs:unique name=""Constraint2"">" & vbCrLf & _
            "            <xs:selector xpath="".//RECIPE"" />" & vbCrLf & _
            "            <xs:field xpath=""Name"" />" & vbCrLf & _
            "            </xs:unique>  </xs:element>" & _
            "</xs:schema>"

        RecipeData.ReadXmlSchema(New StringReader(RecipeXMLSchema))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "Recipe.xml") Then
            RecipeData.ReadXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
        End If
        Dim RecipeFieldDrs() As DataRow = Nothing
        For I = 0 To RecipeData.Tables("RECIPE").Rows.Count - 1
            ' The RECIPE_Id value is numeric, so it goes into the filter unquoted. For example, Id
            ' 0 gives "RECIPE_Id=0".
            RecipeFieldDrs = RecipeData.Tables("RecipeField").Select("RECIPE_Id=" & RecipeData.Tables("RECIPE").Rows(I)("RECIPE_Id"))
            ' RequiresRevisionLogs is optional in the schema. A missing value is set to False and
            ' Recipe.xml is saved straight away, so later loads find an explicit value. The save
            ' runs once for each row that lacked the value.
            If RecipeData.Tables("RECIPE").Rows(I)("RequiresRevisionLogs") Is DBNull.Value Then
                RecipeData.Tables("RECIPE").Rows(I)("RequiresRevisionLogs") = False
                RecipeData.WriteXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
            End If
            ' The Recipe receives the row after any default has been applied, so it never sees
            ' DBNull in RequiresRevisionLogs.
            AllDataservRecipes.Add(New DataservCycle.Recipe(RecipeData.Tables("RECIPE").Rows(I), RecipeFieldDrs))
        Next
    End Sub

    ''' <summary>
    ''' Makes sure a WorkOrder tag group with a Boolean IsUpdated tag exists, adding only the parts
    ''' that are missing, so repeated calls create no duplicates. Failures are logged as
    ''' LoadConfigFailed instead of being thrown.
    ''' </summary>
    Friend Sub EnsureWorkOrderRuntimeTagGroup()
        Try
            Dim WorkOrderTagGroup As AlveZa.Components.Tags.TagGroup = AllDataservTaglist.TagGroups("WorkOrder")
            If WorkOrderTagGroup Is Nothing Then
                AllDataservTaglist.TagGroups.Add(New AlveZa.Components.Tags.TagGroup("WorkOrder", "", 1000, ""))
                ' The group is fetched again so the tag below is added to the instance held by the
                ' collection.
                WorkOrderTagGroup = AllDataservTaglist.TagGroups("WorkOrder")
            End If

            If WorkOrderTagGroup IsNot Nothing AndAlso WorkOrderTagGroup.Tags("IsUpdated") Is Nothing Then
                WorkOrderTagGroup.Tags.Add(New AlveZa.Components.Tags.Tag("IsUpdated", "WorkOrder", "", AlveZa.Components.Tags.Tag.Tag_Type.Bool, 0, "N/A", False))
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed ensuring runtime WorkOrder tag group", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Reads TagGroup.xml and Tag.xml, builds the configured tag groups, and adds the DATASERVTAGS
    ''' and WorkOrder groups. It then attaches each PLC's groups and starts the PLC reading, and
    ''' refreshes the work order triggers last, once the tag list is complete.
    ''' </summary>
    Private Sub LoadTags()
        Dim TaggroupData As New DataSet
        Dim TaggroupXMlSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""TAGGROUPS"">" & _
            "    <xs:complexType>" & _
            "      <xs:sequence>" & _
            "        <xs:element name=""TAGGROUP"">" & _
            "          <xs:complexType>" & _
            "            <xs:sequence>" & _
            "              <xs:element name=""GroupName"" type=""xs:string"" />" & _
            "              <xs:element name=""GroupSource"" type=""xs:string"" />" & _
            "              <xs:element name=""PollFrequency"" type=""xs:long"" />" & _
            "              <xs:element name=""Designator"" type=""xs:string"" />" & _
            "            </xs:sequence>" & _
            "          </xs:complexType>" & _
            "        </xs:element>" & _
            "      </xs:sequence>" & _
            "    </xs:complexType>" & _
            "  </xs:element>" & _
            "</xs:schema>"
        TaggroupData.ReadXmlSchema(New StringReader(TaggroupXMlSchema))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "TagGroup.xml") Then
            TaggroupData.ReadXml([Global].Configuration.ConfigurationDataPath & "TagGroup.xml")
        End If

        Dim DataservTagData As New DataSet
        Dim DataservTagXMlSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""TAGS"">" & _
            "    <xs:complexType>" & _
            "      <xs:sequence>" & _
            "        <xs:element name=""TAG"">" & _
            "          <xs:complexType>" & _
            "            <xs:sequence>" & _
            "              <xs:element name=""Name"" type=""xs:string"" />" & _
            "              <xs:element name=""GroupName"" type=""xs:string"" />" & _
            "              <xs:element name=""Source"" type=""xs:string"" />" & _
            "              <xs:element name=""TagType"" type=""xs:int"" />" & _
            "              <xs:element name=""BitPos"" type=""xs:int"" />" & _
            "              <xs:element name=""Alias"" type=""xs:string"" minOccurs=""0"" />" & _
            "              <xs:element name=""InitialValue"" type=""xs:string"" minOccurs=""0"" />" & _
            "            </xs:sequence>" & _
            "          </xs:complexType>" & _
            "        </xs:element>" & _
            "      </xs:sequence>" & _
            "    </xs:complexType>" & _
            "  </xs:element>" & _
            "</xs:schema>"
        DataservTagData.ReadXmlSchema(New StringReader(DataservTagXMlSchema))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "Tag.xml") Then
            DataservTagData.ReadXml([Global].Configuration.ConfigurationDataPath & "Tag.xml")
        End If
        For I = 0 To TaggroupData.Tables("TAGGROUP").Rows.Count - 1
            Try
                Dim drTaggroup As DataRow = TaggroupData.Tables("TAGGROUP").Rows(I)
                ' Tags are joined to their group by GroupName, and quotes are doubled for the
                ' filter syntax. For example, O'Neil becomes GroupName='O''Neil'. A group with no
                ' matching tags is not added.
                Dim aryTag() As DataRow = DataservTagData.Tables("TAG").Select("GroupName='" & drTaggroup("GroupName").ToString().Replace("'", "''") & "'")
                If aryTag.Count > 0 Then
                    Dim index As Integer = AllDataservTaglist.TagGroups.Add(New Components.Tags.TagGroup(TaggroupData.Tables("TAGGROUP").Rows(I), aryTag))
                End If
                drTaggroup = Nothing
            Catch ex As Exception
                ' Each group is loaded inside its own Try, so a bad group is logged and the groups
                ' after it still load.
                AllDataservLog.AddLogItem("Failed to load taggroup '" & TaggroupData.Tables("TAGGROUP").Rows(I)("GroupName"), LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next

        'DATASERV TAGS
        If Equals(AllDataservTaglist.TagGroups("DATASERVTAGS"), Nothing) Then     'If the DATASERVTAGS taggroup has not been loaded from configuration, add the taggroup.  Tags are added at runtime.
            ' The group is added to the runtime list first. The Try below then records it in the
            ' configuration files if TagGroup.xml lacks it.
            AllDataservTaglist.TagGroups.Add(New Components.Tags.TagGroup("DATASERVTAGS", "IDLOOKUP", 1000, ""))
            Try
                Dim blnChanges As Boolean = False

                ' Copies are taken before any edit and passed to WriteDatasetWithBackup next to
                ' the edited DataSets.
                Dim drtaggroupBackup = TaggroupData.Copy
                Dim dstagData = DataservTagData.Copy

                ' A DATASERVTAGS row is added only if the configuration has none, and blnChanges
                ' gates the writes so the files are left untouched when nothing changed.
                If TaggroupData.Tables("TAGGROUP").Select("GroupName = 'DATASERVTAGS'").Length = 0 Then
                    Dim newTaggroupRow As DataRow = TaggroupData.Tables("TAGGROUP").NewRow
                    newTaggroupRow.SetField("GroupName", "DATASERVTAGS")
                    newTaggroupRow.SetField("GroupSource", "IDLOOKUP")
                    newTaggroupRow.SetField("PollFrequency", "1000")
                    newTaggroupRow.SetField("Designator", "")
                    TaggroupData.Tables("TAGGROUP").Rows.Add(newTaggroupRow)
                    blnChanges = True
                End If
                If blnChanges Then
                    ' TagGroup and Tag data are written together whenever a change was made.
                    [Global].Functions.WriteDatasetWithBackup([Global].Configuration.ConfigurationDataPath, Files.TAGGROUP, TaggroupData, drtaggroupBackup)
                    [Global].Functions.WriteDatasetWithBackup([Global].Configuration.ConfigurationDataPath, Files.TAG, DataservTagData, dstagData)
                End If
            Catch ex As Exception

            End Try
        End If

        ' This runs after the configured groups are loaded, so a WorkOrder group from TagGroup.xml
        ' is reused rather than added a second time.
        EnsureWorkOrderRuntimeTagGroup()

        For Each Plc As DataservPLC.PLC In AllDataservPLCs
            Dim TagGroupNameFilter As String = "PLC::" & Plc.Name
            ' A PLC owns the groups whose GroupSource is "PLC::" plus its name. For example, a PLC
            ' named Press1 gets the groups with GroupSource PLC::Press1. The same group object is
            ' then held in both the global list and the PLC's list.
            Dim TagGroups = From X As Components.Tags.TagGroup In AllDataservTaglist.TagGroups Where X.GroupSource = TagGroupNameFilter
            ' TagGroups is a deferred query, so Count and each index lookup evaluate it again over
            ' the global tag group list.
            For I = 0 To TagGroups.Count - 1
                Dim drTaggroup As AlveZa.Components.Tags.TagGroup = TagGroups(I)
                Try
                    ' An exception while adding a group to the PLC is caught here, so the
                    ' remaining groups and the start of reading still go ahead.
                    Plc.TagList.TagGroups.Add(drTaggroup)
                    AllDataservLog.AddLogItem("TagGroup " & drTaggroup.GroupName & " added to " & Plc.Name, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Catch ex As Exception

                End Try
            Next
            ' Reading starts only after all matching groups are attached, and it is called even
            ' when a PLC has no matching groups.
            Plc.BeginReading()
            If Plc.PLCType = DataservPLC.PLC.PLC_Type.LOGIX Then
                If AllDataservEnvironmentItems("SIQSerial") IsNot Nothing AndAlso AllDataservEnvironmentItems("SIQSerial").Value.Equals("S1015XXX") Then
                    ' For LOGIX PLCs, FoxUpdateRunnable is started on a thread-pool task only when
                    ' the SIQSerial environment item equals this value. The task is not awaited,
                    ' so LoadTags goes on while it runs.
                    Task.Run(AddressOf Plc.FoxUpdateRunnable)
                End If
            End If
        Next

        ' This is called last, after every tag group exists and every PLC has started reading.
        RefreshWorkOrderEngineTriggers()

    End Sub


End Module
