' Loads the service's configuration from XML files in the configuration data path into module-wide
' collections: tag groups and tags, PLCs, cycles and scanner items. It also queues file downloads
' and notifications for clients and watches the tag timer. RefreshTags builds a whole new taglist
' and carries current tag values over by full name. It then swaps the new list in, appends the
' generated groups and hands the new reference to every plugin. PLCs loaded by LoadPLCs push
' completed reads back through ReadComplete, which replaces the matching group in the live
' taglist. The status tag written by Monitor_ParseDataservTags_Status is read back by the timer
' watchdog when it reports a stopped timer.
Imports System.IO
Imports System.Linq
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading

Imports DataservPLC.PLC.PLC_Type
Imports DataservPLC.PLC.PLC_DriverType
Imports AlveZa.Components.Tags.Tag.Tag_Type
Imports System.Threading.Tasks
Imports AlveZa.Components.Communications
Imports DataservData
Imports DataservCycle

Partial Public Module modMainProgram

    ''' <summary>
    ''' Alias for the Dataserv start timestamp, so the watchdog below can use Beltador naming; it
    ''' holds no state of its own.
    ''' </summary>
    Private ReadOnly Property _LastParseBeltadorTagsStart As Date
        Get
            Return _LastParseDataservTagsStart
        End Get
    End Property
    ''' <summary>
    ''' Alias for the Dataserv stop timestamp; the watchdog compares it with the current time to
    ''' decide whether to restart the timer.
    ''' </summary>
    Private ReadOnly Property _LastParseBeltadorTagsStop As Date
        Get
            Return _LastParseDataservTagsStop
        End Get
    End Property

    ''' <summary>
    ''' Exposes the same notification collection under the Beltador name, so additions made through
    ''' either name land in one collection.
    ''' </summary>
    Public ReadOnly Property AllBeltadorNotifications As DataservCycle.RestrictedCollection(Of DataservCycle.Notification)
        Get
            Return AllDataservNotifications
        End Get
    End Property
    ''' <summary>
    ''' Returns the Dataserv cycle collection itself, which LoadCycles fills through this name.
    ''' </summary>
    Public ReadOnly Property AllBeltadorCycles As DataservCycle.CycleCollection
        Get
            Return AllDataservCycles
        End Get
    End Property
    ''' <summary>
    ''' Returns the Dataserv PLC collection itself; LoadPLCs adds to it and attaches read handlers
    ''' through this name.
    ''' </summary>
    Public ReadOnly Property AllBeltadorPLCs As DataservPLC.PLCCollection
        Get
            Return AllDataservPLCs
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the taglist from TagGroup.xml and Tag.xml, preserving values of tags whose full
    ''' name survives the rebuild. It then installs the list, re-adds generated groups, updates
    ''' plugins and refreshes work order triggers, in that order.
    ''' </summary>
    Public Sub RefreshTags()

        ' Built aside and only assigned to AllBeltadorTaglist after every configured group is
        ' loaded, so readers keep seeing the old complete list during the rebuild.
        Dim newTaglist As New Components.Tags.TagList
        Dim OldValues As Components.Tags.TagList
        ' Read before AllBeltadorTaglist is replaced below, so current values can be carried over
        ' to tags with the same full name in the rebuilt list.
        OldValues = [Global].Functions.Clone(AllBeltadorTaglist)
        'Refresh Taglist & Beltador Polling List

        Dim ReadInTaggroupXML As New DataSet
        ' Loading the schema first gives typed columns and guarantees the TAGGROUP table exists,
        ' so with no TagGroup.xml the table simply has zero rows and no groups are built.
        ReadInTaggroupXML.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGGROUPS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAGGROUP"">          <xs:complexType>            <xs:sequence>              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""GroupSource"" type=""xs:string"" />              <xs:element name=""PollFrequency"" type=""xs:long"" />              <xs:element name=""Designator"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "TagGroup.xml") Then ReadInTaggroupXML.ReadXml([Global].Configuration.ConfigurationDataPath & "TagGroup.xml")

        Dim ReadInTagXML As New DataSet
        ' The Tag schema marks Alias and InitialValue optional, so tag rows without them still
        ' load.
        ReadInTagXML.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAG"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""Source"" type=""xs:string"" />              <xs:element name=""TagType"" type=""xs:int"" />              <xs:element name=""BitPos"" type=""xs:int"" />              <xs:element name=""Alias"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""InitialValue"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "Tag.xml") Then ReadInTagXML.ReadXml([Global].Configuration.ConfigurationDataPath & "Tag.xml")
        Dim i As Integer
        Dim DefaultRowResult As DataRow
        Dim MatchingTagRows() As DataRow
        Dim NewGroupIndex As Integer
        Dim TagCount As Integer
        Dim g As Integer
        Dim NewTag As Components.Tags.Tag
        ' Each group is handled in its own Try, so a bad group is logged and the loop moves on to
        ' the next one.
        For i = 0 To ReadInTaggroupXML.Tables("TAGGROUP").Rows.Count - 1
            Try
                DefaultRowResult = ReadInTaggroupXML.Tables("TAGGROUP").Rows(i)
                ' Single quotes in the group name are doubled for the Select filter syntax; a
                ' group named A'B becomes the filter GroupName='A''B'.
                MatchingTagRows = ReadInTagXML.Tables("TAG").Select("GroupName='" & DefaultRowResult("GroupName").ToString().Replace("'", "''") & "'")

                ' The group is built from its own row plus only the tag rows that named it; the
                ' returned index is not used, and later lookups go by group name.
                NewGroupIndex = newTaglist.TagGroups.Add(New Components.Tags.TagGroup(ReadInTaggroupXML.Tables("TAGGROUP").Rows(i), MatchingTagRows))

                ' Upper bound for the loop below; a group with no tags gives -1 and the loop body
                ' is skipped.
                TagCount = newTaglist.TagGroups(DefaultRowResult("GroupName")).Tags.Count - 1

                For g = 0 To TagCount
                    NewTag = newTaglist.TagGroups(DefaultRowResult("GroupName")).Tags(g)
                    With NewTag

                        ' Only tags that existed with the same full name in the old list inherit a
                        ' value; new tags keep whatever the TagGroup constructor gave them.
                        If OldValues.Tag(.FullName) IsNot Nothing Then
                        With OldValues.Tag(.FullName)
                            If Not .Value Is Nothing Then
                                ' Assignment is skipped when the values are already equal. A
                                ' failed assignment, such as a value the new tag rejects, is
                                ' swallowed and the tag keeps its loaded value.
                                If Not .Value.Equals(NewTag.Value) Then
                                    Try
                                        NewTag.Value = .Value
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                ' A tag whose old value was Nothing is reset to Nothing rather
                                ' than keeping its freshly loaded value.
                                NewTag.Value = Nothing
                            End If
                        End With
                        End If

                    End With
                Next
            Catch ex As Exception
                ' If the failure happens after the group was added, the partly filled group stays
                ' in the new list.
                AllBeltadorLog.AddLogItem("Failed to load taggroup '" & ReadInTaggroupXML.Tables("TAGGROUP").Rows(i)("GroupName"), LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next
        'Update the master Taglist and Polling Lists

        AllBeltadorTaglist = newTaglist

        ' Runs after the swap and outside any Try, so an exception here leaves RefreshTags and
        ' skips the generated groups, the plugin update and the trigger refresh.
        EnsureWorkOrderRuntimeTagGroup()

        ' Each generated-group step has its own Try, so one failing step is logged without
        ' stopping the later steps.
        Try
            Call AddCompletionStatusTagsToTaglist()
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed re-adding Completion Status Tags to SpecialStream.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            Call AddScanItemHistoryTagstoTaglist()
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed re-adding Completion Status Tags to SpecialStream.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try


        Try
            Call AddNotificationTagGroup()
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed re-adding Completion Status Tags to SpecialStream.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try


        Try
            'We created a new taglist, which means that components
            'holding references to the previous taglist need to be
            'made aware of the new state
            For Each plg In BeltadorPlugin.PluginManager.Plugins
                ' Plugins receive the reference only after the generated groups were added, so
                ' they see the finished list.
                plg.UpdateContextTaglist(AllBeltadorTaglist)
            Next
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed Updating Plugin Taglist Reference.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        ' Runs last, after the plugins hold the new taglist.
        RefreshWorkOrderEngineTriggers()

    End Sub


    ''' <summary>
    ''' Creates one PLC per row of PLC.xml and routes each PLC's ReadComplete event to the handler
    ''' below; with no file the PLC table has no rows and nothing is added.
    ''' </summary>
    Private Sub LoadPLCs()

        Dim ReadInXML As New DataSet
        ReadInXML.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""PLCS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""PLC"">          <xs:complexType>            <xs:sequence>              <xs:element name=""PLCName"" type=""xs:string"" />              <xs:element name=""PLCType"" type=""xs:int"" />              <xs:element name=""DriverType"" type=""xs:int"" />              <xs:element name=""IP"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "PLC.xml") Then ReadInXML.ReadXml([Global].Configuration.ConfigurationDataPath & "PLC.XML")

        Dim newPlcIndex As Integer = -1

        For i = 0 To ReadInXML.Tables("PLC").Rows.Count - 1

            ' The collection index returned by Add is kept to reach this PLC again for logging and
            ' for attaching the event handler.
            Dim capturedPlcIndex As Integer = AllBeltadorPLCs.Add(New BeltadorPLC.PLC(ReadInXML.Tables("PLC").Rows(i)))
            Try
                Dim capturedIndex = i
                Task.Run(Sub()
                         End Sub)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Failed to open PLC '" & AllBeltadorPLCs(capturedPlcIndex).Name & "' at " & AllBeltadorPLCs(capturedPlcIndex).IPAddress, LogItem.DataservEvents.PLCOpenFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            ' Attached outside the Try, so every added PLC gets the handler even when the open
            ' step logs a failure.
            AddHandler AllBeltadorPLCs(capturedPlcIndex).ReadComplete, AddressOf ReadComplete
        Next
    End Sub

    ''' <summary>
    ''' Replaces the first group in the live taglist whose name matches the group delivered by a PLC
    ''' read; if no name matches, the taglist is unchanged. The delivered object itself is stored,
    ''' not its values.
    ''' </summary>
    Private Sub ReadComplete(sender As Object, tg As Components.Tags.TagGroup)
        ' Last valid index; an empty taglist gives -1 and the loop does not run.
        Dim g As Integer = AllBeltadorTaglist.TagGroups.Count - 1
        For i = 0 To g
            Dim ThisTg As Components.Tags.TagGroup = AllBeltadorTaglist.TagGroups.Item(i)
            If ThisTg.GroupName = tg.GroupName Then
                AllBeltadorTaglist.TagGroups.Item(i) = tg
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one Cycle per row of Cycle.xml and resolves each circuit's final data trigger
    ''' expression into a tag reference.
    ''' </summary>
    Private Sub LoadCycles()

        Dim ReadInXML As New DataSet
        ' Besides WATCHDOGRULE, AUTOSTART and BELTADORINFICON child tables, the schema declares a
        ' uniqueness constraint on cycle Name.
        ReadInXML.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""CYCLES"">    <xs:complexType>      <xs:sequence>        <xs:element name=""CYCLE"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""StringModeTag"" type=""xs:string"" />              <xs:element name=""NumericModeTag"" type=""xs:string"" />              <xs:element name=""BarcodePermissionTag"" type=""xs:string"" />              <xs:element name=""StartCycleIdentity"" type=""xs:string"" />              <xs:element name=""WATCHDOGRULE"" maxOccurs=""unbounded"" minOccurs=""0"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""Action"" type=""xs:int"" />                    <xs:element name=""Prompt"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""AUTOSTART"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>             <xs:element name=""BELTADORINFICON"" maxOccurs=""unbounded"" minOccurs=""0"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//CYCLE"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>"))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "Cycle.xml") Then ReadInXML.ReadXml([Global].Configuration.ConfigurationDataPath & "Cycle.XML")

        For i = 0 To ReadInXML.Tables("CYCLE").Rows.Count - 1
            ' Each cycle is given AllBeltadorTables along with its row, and the new index is used
            ' to walk that cycle's circuits.
            Dim newIndex As Integer = AllBeltadorCycles.Add(New Cycle(ReadInXML.Tables("CYCLE").Rows(i), AllBeltadorTables))

            For Each circ As Circuit In AllBeltadorCycles(newIndex).Circuits
                ' An empty trigger and a trigger that fails to parse both log the same warning,
                ' and in both cases FinalDataTriggerTag is not assigned here.
                If circ.FinalDataTrigger <> "" Then
                    Try
                        circ.FinalDataTriggerTag = RegularExpression.Parse(circ.FinalDataTrigger, Nothing)
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem("WARNING:  Circuit '" & circ.Name & "' does not have a Final Data Trigger defined.  This is only valid if this system does not have a PLC.", LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
                    End Try
                Else
                    AllBeltadorLog.AddLogItem("WARNING:  Circuit '" & circ.Name & "' does not have a Final Data Trigger defined.  This is only valid if this system does not have a PLC.", LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a new ScanItemCollection from ScannerConfig.xml without touching any module state,
    ''' and fills empty Display values in the file with the item's Name.
    ''' </summary>
    Public Function LoadScanItems() As ScanItemCollection
        Dim newCol As New ScanItemCollection

        Dim ReadInXML As New DataSet
        ReadInXML.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""SCANNERCONFIG"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ScanItem"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" default="""" type=""xs:string"" />              <xs:element name=""Type"" type=""xs:string"" />              <xs:element name=""SubstringType"" minOccurs=""0"" type=""xs:int""/>              <xs:element name=""BranchConditional"" minOccurs=""0"" type=""xs:string""/>              <xs:element name=""Source"" />              <xs:element name=""Start"" type=""xs:string"" />              <xs:element name=""Stop"" />              <xs:element name=""Length"" />              <xs:element name=""ShowManual"" type=""xs:boolean"" />              <xs:element name=""EarlyScan"" type=""xs:boolean"" default=""false"" />              <xs:element minOccurs=""0"" name=""Validation"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Rule"" type=""xs:string"" />                    <xs:element name=""Action"" type=""xs:int"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        If My.Computer.FileSystem.FileExists([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml") Then ReadInXML.ReadXml([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml")

        ' Items are added grouped by type in this order: Incoming, Branch, Outgoing, then
        ' Conditional_Incoming. Rows with any other Type are not added.
        Dim Scanitems() As DataRow = ReadInXML.Tables("ScanItem").Select("Type='Incoming'")
        Dim Branchitems() As DataRow = ReadInXML.Tables("ScanItem").Select("Type='Branch'")
        Dim Outgoingitems() As DataRow = ReadInXML.Tables("ScanItem").Select("Type='Outgoing'")
        Dim ConditionalItems() As DataRow = ReadInXML.Tables("ScanItem").Select("Type='Conditional_Incoming'")

        For Each ThisItem As DataRow In Scanitems
            ' Validation rows are nested under ScanItem, and the ScanItem_ID key links each
            ' validation row to its parent item. An item with no Validation element gets an empty
            ' array.
            Dim ValidationRulesList As DataRow() = ReadInXML.Tables("Validation").Select("ScanItem_ID=" & ThisItem("ScanItem_ID"))
            newCol.Add(New ScanItem(ThisItem, ValidationRulesList))
        Next
        For Each ThisItem As DataRow In Branchitems
            Dim ValidationRulesList As DataRow() = ReadInXML.Tables("Validation").Select("ScanItem_ID=" & ThisItem("ScanItem_ID"))
            newCol.Add(New ScanItem(ThisItem, ValidationRulesList))
        Next
        For Each ThisItem As DataRow In Outgoingitems
            Dim ValidationRulesList As DataRow() = ReadInXML.Tables("Validation").Select("ScanItem_ID=" & ThisItem("ScanItem_ID"))
            newCol.Add(New ScanItem(ThisItem, ValidationRulesList))
        Next
        For Each ThisItem As DataRow In ConditionalItems
            Dim ValidationRulesList As DataRow() = ReadInXML.Tables("Validation").Select("ScanItem_ID=" & ThisItem("ScanItem_ID"))
            newCol.Add(New ScanItem(ThisItem, ValidationRulesList))
        Next

        ' This fix-up runs after the collection above has been built.
        Dim emptyScanitems() As DataRow = ReadInXML.Tables("ScanItem").Select("Display=''")

        If emptyScanitems.Count > 0 Then
            ' The copy is taken before any edit so the backup written alongside keeps the file's
            ' original Display values.
            Dim ReadInXMLBACKUP As DataSet = ReadInXML.Copy
            For Each emptyItem In emptyScanitems
                ' An item named Reject with an empty Display is saved with Display set to Reject.
                emptyItem.SetField(Of Object)("Display", emptyItem("Name"))
            Next
            Try
                ' A failed write is reported to the error consumer; the collection is still
                ' returned.
                [Global].Functions.WriteDatasetWithBackup([Global].Configuration.ConfigurationDataPath, "ScannerConfig.xml", ReadInXML, ReadInXMLBACKUP)
            Catch ex As Exception
                Redirect.ErrorConsumer.Consume(New Redirect.DirectedError("Operation Aborted, Error saving Scanner Configuration Backup Data ", ex))
            End Try
        End If

        Return newCol
    End Function

    ''' <summary>
    ''' Queues one GET request for the file to every distinct client with an auto-polling read
    ''' request. For path C:\Cfg and file a.xml the message is GET /GETFILE?PATH=C:\Cfg\a.xml.
    ''' </summary>
    Public Sub SendFileToAllClients(ByVal sFilePath As String, ByVal sFile As String)

        Dim connectedClients As New List(Of Components.Communications.Client)

        ' The For bound is evaluated once, so requests this loop adds to AllBeltadorRequests are
        ' not visited again.
        For i As Integer = 0 To AllBeltadorRequests.Count - 1
            With AllBeltadorRequests(i)
                ' Only read requests that carry a non-empty AUTOPOLL query value mark a client as
                ' connected.
                If .BeltadorCommand = Request.Beltador_Command.Read Then
                    If .QueryString("AUTOPOLL") <> "" Then
                        ' The list ensures a client with several polling requests receives only
                        ' one file request.
                        If Not connectedClients.Contains(.Client) Then
                            connectedClients.Add(.Client)

                            'Compose a GET REQUEST MESSAGE
                            '======================================================
                            Dim sMsg As String = "GET /GETFILE?PATH=" & sFilePath & "\" & sFile
                            ' The message is sent as UTF-8 bytes and queued as a GET rather than a
                            ' POST.
                            Dim btGetMsg As Byte() = System.Text.Encoding.UTF8.GetBytes(sMsg)

                            '7) Add all messages to the Request Queue
                            '================================================================
                            Dim newRequest As Request = New Request(.Client, btGetMsg, Request.PostContentTypes.IsGetNotPost)
                            ' Adds to the shared request queue under RequestLock.
                            SyncLock RequestLock
                                AllBeltadorRequests.Add(newRequest, True)
                            End SyncLock
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Always logs the message, then adds it as a notification unless the NotificationsDisabled
    ''' environment item is true; the message is returned unchanged.
    ''' </summary>
    Public Function NotifyAllClients(ByVal sMessage As String) As String

        AllBeltadorLog.AddLogItem("Adding notification message: '" & sMessage & "'", LogItem.DataservEvents.AllClientsNotified, LogLevel.Info)
        Dim deNotificationsDisabled As Boolean = False
        Dim deItem As DataservEnvironmentItem = AllBeltadorEnvironmentItems("NotificationsDisabled")

        ' A missing NotificationsDisabled item leaves notifications enabled; when present, its
        ' Value is converted to Boolean.
        If Not deItem Is Nothing Then deNotificationsDisabled = deItem.Value
        If Not deNotificationsDisabled Then AllBeltadorNotifications.Add(New Notification(sMessage))
        Return sMessage

    End Function


    ''' <summary>
    ''' Runs the watchdog checks, logging any exception instead of letting it escape to the caller.
    ''' </summary>
    Private Sub MonitorApplicationState()
        Try
            Monitor_ParseBeltadorTagsTimer()
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Application Monitoring Failed", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    Private Sub Monitor_ParseBeltadorTagsTimer()
        ' _LastParseBeltadorTagsStop starts as DateTime.MinValue, so before any stop is recorded
        ' the 10 second test always passes and a disabled timer is restarted on the first check.
        ' Once a stop is recorded, a stopped timer is left alone for 10 seconds.
        If Not BeltadorTagTimer.Enabled AndAlso (DateTime.Now - _LastParseBeltadorTagsStop).TotalSeconds > 10 Then
            ' The status comes from the SpecialStreams tag maintained by
            ' Monitor_ParseDataservTags_Status; "Unknown" is logged when that tag does not exist.
            Dim currentStatus As String = "Unknown"
            Dim statusTag As Components.Tags.Tag = AllBeltadorTaglist.Tag("TAGGROUP::SpecialStreams::TAG::Monitor_ParseBeltadorTags_Status")
            If statusTag IsNot Nothing Then
                currentStatus = statusTag.Value
            End If
            AllBeltadorLog.AddLogItem($"Beltador Tag Timer is Stopped and Has Not Started in over 10 seconds. Last Stop: {_LastParseBeltadorTagsStop}, Last Start: {_LastParseBeltadorTagsStart} - ParseBeltadorTags Status: '{currentStatus}'.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            Try
                ' A failed restart is logged, and the next check retries once the 10 second
                ' condition holds.
                BeltadorTagTimer.Start()
            Catch ex As Exception
                AllBeltadorLog.AddLogItem($"Application Monitor Could Not Restart BeltadorTagTimer", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a status value to the SpecialStreams status tag, first creating the group and the Int
    ''' tag if they are missing. If a rebuilt taglist lacks them, the next call recreates them.
    ''' </summary>
    Private Sub Monitor_ParseDataservTags_Status(Value As Integer)
        Try
            If AllBeltadorTaglist.TagGroups.Item("SpecialStreams") Is Nothing Then
                ' The group is created with source N/A and poll frequency -1, so it only holds
                ' these generated values.
                AllBeltadorTaglist.TagGroups.Add(New Components.Tags.TagGroup("SpecialStreams", "N/A", -1, ""))
            End If
            If AllBeltadorTaglist.Tag("TAGGROUP::SpecialStreams::TAG::Monitor_ParseBeltadorTags_Status") Is Nothing Then
                AllBeltadorTaglist.TagGroups.Item("SpecialStreams").Tags.Add(
                    New Components.Tags.Tag("Monitor_ParseBeltadorTags_Status", "SpecialStreams", "",
                                            Components.Tags.Tag.Tag_Type.Int, -1, "", Nothing))
            End If
            ' Looked up again after the possible creation so the write reaches the tag in the
            ' current list.
            Dim t As Components.Tags.Tag = AllBeltadorTaglist.Tag("TAGGROUP::SpecialStreams::TAG::Monitor_ParseBeltadorTags_Status")
            If t IsNot Nothing Then
                t.Value = Value
            End If
        Catch ex As Exception
            ' Any failure, including a rejected value, is logged and the call returns without
            ' rethrowing.
            AllBeltadorLog.AddLogItem("Could Not Update ParseBeltadorTags Status Tag.", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

End Module
