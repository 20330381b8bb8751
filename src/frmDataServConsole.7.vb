' Opens the console's MDI child windows. Menu handlers call Show methods, and each of those
' creates a fresh form and makes this window its MdiParent. Most configuration editors take the
' same path: an inline XSD is read into a new DataSet to fix its tables and column types, then the
' matching XML file under the configuration data path is read into it. A file that does not exist
' yet is written out from the dataset as it stands, and the dataset and the path are handed to the
' editor before Show. The tag and environment editors also raise accepted-dataset events back into
' this form so changes can be reloaded here. Every file path is built by plain string
' concatenation, so the configured data path must already end with a directory separator.
Option Explicit On
Option Strict On
Imports System.IO

Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    Private myInputSimulator As New WindowsInput.InputSimulator

    ''' <summary>
    ''' InitializeComponent must run first. The designer code assigns the menu items there, and the
    ''' Handles clauses below attach to those items only at that moment. A handler would stay
    ''' unwired if its item were not created.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


    'Event handlers to launch additional forms
    Private Sub mnuSchema_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XMLToMultilineStringDeclarationToolStripMenuItem.Click
        ' Wired to the menu item named in the Handles clause, whatever its caption. A click opens
        ' the schema window.
        ShowSchemaForm()
    End Sub

    Private Sub mnuDataMonitor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDataMonitor.Click
        ShowMonitorForm()
    End Sub

    Private Sub mnuLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLog.Click
        ShowLogForm()
    End Sub

    ''' <summary>
    ''' The data viewer only receives the configuration path through DisplayForm. No MdiParent is
    ''' set here, so this form does not attach it as an MDI child.
    ''' </summary>
    Private Sub mnuData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuData.Click

        Dim DataservDataForm As New DataservData.DataservDataViewer

        DataservDataForm.DisplayForm([Global].Configuration.ConfigurationDataPath)


    End Sub

    ''' <summary>
    ''' Each call builds a new instance, so repeated clicks open several monitor windows side by
    ''' side. Assigning MdiParent before Show puts the window inside the console rather than on the
    ''' desktop, and it requires this form to be an MDI container.
    ''' </summary>
    Private Sub ShowMonitorForm()

        Dim frmMonitor As New frmMonitor

        frmMonitor.MdiParent = Me

        frmMonitor.Show()

    End Sub

    Private Sub ShowSchemaForm()

        Dim frmSchema As New frmSchema

        frmSchema.MdiParent = Me

        frmSchema.Show()

    End Sub

    ''' <summary>
    ''' Loads the flowmeter list into a typed DataSet and opens its editor. On a first run
    ''' Flowmeter.xml does not exist, so the read throws and the catch writes an empty file holding
    ''' only the root element.
    ''' </summary>
    Private Sub ShowAdminForm_FlowMeter()
        Dim FlowmeterAdminForm As New AdministrationFlowmeter
        Dim DS As New DataSet

        ' The schema yields one FLOWMETER table under the FLOWMETERS root. Only Fluid is optional.
        ' NodeAddress is declared xs:byte, which DataSet maps to a signed byte, so a stored
        ' NodeAddress of 200 fails conversion and the read ends in the catch below.
        Dim stringReader As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""FLOWMETERS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""FLOWMETER"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""NodeAddress"" type=""xs:byte"" />              <xs:element name=""CommPort"" type=""xs:int"" />              <xs:element name=""BaudRate"" type=""xs:int"" />              <xs:element name=""StopBits"" type=""xs:int"" />              <xs:element name=""DataBits"" type=""xs:int"" />              <xs:element name=""Parity"" type=""xs:int"" />              <xs:element name=""TagPrefix"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Fluid"" type=""xs:int"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        ' The schema has to be loaded before ReadXml. Otherwise ReadXml would infer the tables
        ' itself and every column, such as BaudRate or CommPort, would come back as a string.
        DS.ReadXmlSchema(stringReader)

        Try
            DS.ReadXml([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml")
        Catch ex As Exception
            ' A missing file is created from the dataset as it stands; an existing file that
            ' fails to read is left untouched. At this point the dataset holds only the
            ' empty tables built from the schema.
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml") Then
                DS.WriteXml([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml")
            End If
        End Try

        ' The editor receives this same DataSet instance, so its edits act on the rows loaded
        ' here. DataPath tells it which folder the file came from.
        FlowmeterAdminForm.FlowMeterDataSet = DS
        FlowmeterAdminForm.DataPath = [Global].Configuration.ConfigurationDataPath

        FlowmeterAdminForm.MdiParent = Me

        FlowmeterAdminForm.Show()
    End Sub

    ''' <summary>
    ''' Loads the scheduled task list and opens its editor. Only this editor's Show is guarded
    ''' against an exception.
    ''' </summary>
    Private Sub ShowAdminForm_Tasks()
        Dim TaskAdminForm As New AdministrationTask
        Dim DS As New DataSet

        ' Each nested complexType becomes its own DataTable linked to its parent by a generated
        ' relation. PLCWriteTag, ManualFunction, FileCopy, TableCopy and CommandLine hang off
        ' Task, ManualFunctionParameter hangs off ManualFunction, and TableMappingCriterion hangs
        ' off TableCopy. A change to one element's nesting therefore changes which table its
        ' columns land in.
        Dim stringReader As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""DATASERVSCHEDULEDTASKS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Task"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Mode"" type=""xs:int"" />              <xs:element name=""RepeatingMode"" type=""xs:int"" />              <xs:element name=""DayOfWeek"" type=""xs:int"" />              <xs:element name=""Action"" type=""xs:int"" />              <xs:element name=""TriggerType"" type=""xs:int"" />              <xs:element name=""PLCWriteTag"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Tag"" type=""xs:string"" />                    <xs:element name=""PLCWriteValueSource"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""ManualFunction"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""FunctionName"" type=""xs:string"" />                    <xs:element name=""ManualFunctionParameter"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""ManualFunctionValueSource"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""FileCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceType"" type=""xs:int"" />                    <xs:element name=""SourcePath"" type=""xs:string"" />                    <xs:element name=""DestinationType"" type=""xs:int"" />                    <xs:element name=""DestinationPath"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""TableCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceTable"" type=""xs:string"" />                    <xs:element name=""DestinationTable"" type=""xs:string"" />                    <xs:element name=""TableMappingCriterion"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""FieldName"" type=""xs:string"" />                          <xs:element name=""CriterionType"" type=""xs:int"" />                          <xs:element name=""Operand1"" type=""xs:string"" />                          <xs:element name=""Operand2"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""CommandLine"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""CommandText"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        DS.ReadXmlSchema(stringReader)

        Try
            ' A missing ScheduledTask.xml throws here. The catch then writes the empty dataset so
            ' the next open finds a file.
            DS.ReadXml([Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml")
        Catch ex As Exception
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml") Then
                DS.WriteXml([Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml")
            End If
        End Try

        TaskAdminForm.TaskDataSet = DS
        TaskAdminForm.DataPath = [Global].Configuration.ConfigurationDataPath

        TaskAdminForm.MdiParent = Me

        ' If Show throws, the exception message and stack trace are recorded in the shared log as
        ' a GenericLoggedError at Error level. An error-themed MessageDisplay with an Okay button
        ' is then constructed, and the editor is not shown.
        Try
            TaskAdminForm.Show()
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failure Running AdministrationTask.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Error)
            Dim m As New DataservMessaging.MessageDisplay("Failure Running AdministartionTask.", DataservMessaging.Theme.Themes.Error, DataservMessaging.ButtonType.Okay, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' The log window joins the MDI area and is handed the shared log object through DisplayForm
    ''' instead of a plain Show call.
    ''' </summary>
    Private Sub ShowLogForm()
        Dim LogForm As New LogForm
        LogForm.MdiParent = Me
        LogForm.DisplayForm(AllDataservLog)
    End Sub

    ''' <summary>
    ''' Loads the PLC list and opens its editor. The schema gives one PLC table whose IP is kept as
    ''' a string, while PLCType and DriverType are integers.
    ''' </summary>
    Private Sub ShowAdminForm_PLC()
        Dim PLCAdminForm As New AdministrationPLC
        Dim DS As New DataSet

        Dim stringReader As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""PLCS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""PLC"">          <xs:complexType>            <xs:sequence>              <xs:element name=""PLCName"" type=""xs:string"" />              <xs:element name=""PLCType"" type=""xs:int"" />              <xs:element name=""DriverType"" type=""xs:int"" />              <xs:element name=""IP"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        DS.ReadXmlSchema(stringReader)

        Try
            DS.ReadXml([Global].Configuration.ConfigurationDataPath & "PLC.XML")
        Catch ex As Exception
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "PLC.XML") Then
                DS.WriteXml([Global].Configuration.ConfigurationDataPath & "PLC.XML")
            End If
        End Try

        PLCAdminForm.PLCDataset = DS
        PLCAdminForm.DataPath = [Global].Configuration.ConfigurationDataPath

        PLCAdminForm.MdiParent = Me

        PLCAdminForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the tag editor with two datasets, tag groups and tags, each loaded and created on its
    ''' own. A bad TagGroup.XML does not stop Tag.XML from loading, and the reverse also holds.
    ''' </summary>
    Private Sub ShowAdminForm_Tag()
        Dim TagAdminForm As New AdministrationTag
        Dim TaggroupDS As New DataSet
        Dim TagDS As DataSet

        ' The TAGGROUP table holds PollFrequency as a long. The TAG table below links to a group
        ' only through a matching GroupName string, because the schema declares no relation
        ' between the two datasets.
        Dim stringReaderGroup As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGGROUPS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAGGROUP"">          <xs:complexType>            <xs:sequence>              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""GroupSource"" type=""xs:string"" />              <xs:element name=""PollFrequency"" type=""xs:long"" />              <xs:element name=""Designator"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        TaggroupDS.ReadXmlSchema(stringReaderGroup)

        Try
            TaggroupDS.ReadXml([Global].Configuration.ConfigurationDataPath & "TagGroup.XML")
        Catch ex As Exception

            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "TagGroup.XML") Then
                TaggroupDS.WriteXml([Global].Configuration.ConfigurationDataPath & "TagGroup.XML")
            End If
        End Try

        ' TagDS is only declared above, so it is created here, before the tag schema is read into
        ' it.
        TagDS = New DataSet
        ' Alias and InitialValue are the optional tag columns. All other tag elements are required
        ' by the schema.
        Dim stringReaderTag As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAG"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""Source"" type=""xs:string"" />              <xs:element name=""TagType"" type=""xs:int"" />              <xs:element name=""BitPos"" type=""xs:int"" />              <xs:element name=""Alias"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""InitialValue"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        TagDS.ReadXmlSchema(stringReaderTag)
        Try
            TagDS.ReadXml([Global].Configuration.ConfigurationDataPath & "Tag.XML")
        Catch ex As Exception
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Tag.XML") Then
                TagDS.WriteXml([Global].Configuration.ConfigurationDataPath & "Tag.XML")
            End If
        End Try

        ' The handler is attached before Show so an accepted tag list triggers the refresh below.
        ' Every tag editor opened adds its own subscription to its own form instance.
        AddHandler TagAdminForm.Taglist_Dataset_Accepted, AddressOf Handle_TagUpdateSuccessful

        TagAdminForm.TagGroupDataset = TaggroupDS
        TagAdminForm.TaglistDataset = TagDS
        TagAdminForm.DataPath = [Global].Configuration.ConfigurationDataPath

        TagAdminForm.MdiParent = Me
        TagAdminForm.Show()

    End Sub

    Private Sub Handle_TagUpdateSuccessful(ByVal sender As Object, ByVal dsTagGroup As DataSet, ByVal dsTaglist As DataSet, ByVal sDataPath As String)

        If sDataPath.ToUpper.StartsWith("HTTP") Then
            'tags won't reload from a web server, this will just be ignored for now.
        Else
            RefreshTags()
        End If


    End Sub

    ''' <summary>
    ''' Loads the table definitions and opens the table editor. This is the most detailed of the
    ''' schemas, with a Table row owning child KeyField and Field tables.
    ''' </summary>
    Private Sub ShowAdminForm_Table()
        Dim TableAdminForm As New AdministrationTable
        Dim TableDS As New DataSet

        ' The xs:unique on Table Name becomes a unique constraint on that column. Two Table
        ' entries named alike make ReadXml fail, the message box reports it, and because the file
        ' exists it is not rewritten. Schema defaults such as LoadRange 30, DisableProcessing
        ' false and UseUTC false become column defaults for rows added later.
        Dim stringReaderTable As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TABLES"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""Table"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""DatabaseName"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""StorageType"" type=""xs:int"" />              <xs:element name=""CommandType"" type=""xs:int"" />              <xs:element name=""IdentityColumn"" type=""xs:string"" />              <xs:element name=""AppendMethod"" type=""xs:int"" />              <xs:element name=""ConnectionString"" type=""xs:string"" />              <xs:element name=""SchemaStyle"" type=""xs:int"" />              <xs:element name=""SchemaLocation"" type=""xs:string"" />              <xs:element name=""ShownInOutputView"" type=""xs:boolean"" />              <xs:element name=""DisableProcessing"" type=""xs:boolean"" default=""false"" />              <xs:element name=""DisableProcessing_User"" type=""xs:string"" default="""" />              <xs:element name=""DisableProcessing_Date"" type=""xs:dateTime"" default=""1970-01-01T00:00:00"" />              <xs:element name=""IsSnifferTable"" type=""xs:boolean"" default=""false"" />              <xs:element name=""AutoLoad"" type=""xs:boolean"" default=""false"" />              <xs:element name=""LoadRange"" type=""xs:int"" default=""30"" />              <xs:element name=""UseUTC"" type=""xs:boolean"" default=""false"" />              <xs:element minOccurs=""0"" name=""TemplateFile"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""CodeField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""SerialField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""ModelField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""DateField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""LocalCacheTable"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""LocalCacheStyle"" type=""xs:int"" />              <xs:element minOccurs=""0"" name=""LocalCacheFailoverStyle"" type=""xs:int"" />              <xs:element maxOccurs=""unbounded"" name=""KeyField"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""Field"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""Display"" type=""xs:string"" />                    <xs:element name=""DataType"" type=""xs:string"" />                    <xs:element name=""DefaultValue"" type=""xs:string"" default="""" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//Table"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique> </xs:element></xs:schema>")
        TableDS.ReadXmlSchema(stringReaderTable)

        Try
            TableDS.ReadXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
        Catch ex As Exception
            ' Unlike the other editors, a failed table load is shown to the user before a missing
            ' Table.xml is created.
            MsgBox(ex.Message)
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Table.xml") Then
                TableDS.WriteXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
            End If
        End Try


        TableAdminForm.DataPath = [Global].Configuration.ConfigurationDataPath

        TableAdminForm.TableDataset = TableDS

        TableAdminForm.MdiParent = Me

        TableAdminForm.Show()

    End Sub

    ''' <summary>
    ''' The work order designer gets no dataset from here. It receives only the data path and a
    ''' fixed window title.
    ''' </summary>
    Private Sub ShowAdminForm_WorkOrders()

        Dim WorkOrderDesigner As New AdministrationWorkOrderDesigner

        WorkOrderDesigner.DataPath = [Global].Configuration.ConfigurationDataPath
        WorkOrderDesigner.MdiParent = Me
        WorkOrderDesigner.Text = "Work Order Designer"
        WorkOrderDesigner.Show()

    End Sub

    ''' <summary>
    ''' Loads the recipe list and opens its editor. Recipes carry a child RecipeField table of
    ''' source to destination pairs.
    ''' </summary>
    Private Sub ShowAdminForm_Recipe()

        Dim RecipeForm As New AdministrationRecipe
        Dim RecipeDS As New DataSet


        ' As with tables, the xs:unique makes recipe Name a unique column, so a duplicate name in
        ' Recipe.xml makes the load fail into the catch.
        Dim stringReaderRecipe As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""RECIPES"">    <xs:complexType>      <xs:sequence>        <xs:element name=""RECIPE"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""ShowToUser"" type=""xs:boolean"" />              <xs:element name=""SourceTable"" type=""xs:string"" />              <xs:element name=""KeyComponentMaster"" minOccurs=""0"" type=""xs:string"" />              <xs:element name=""LookupField"" type=""xs:string"" />              <xs:element name=""XAMLFile"" type=""xs:string"" />              <xs:element name=""TriggerField"" type=""xs:string"" />              <xs:element name=""RequiresRevisionLogs"" minOccurs=""0"" type=""xs:boolean"" />              <xs:element name=""RecipeField"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Source"" type=""xs:string"" />                    <xs:element name=""Destination"" type=""xs:string"" />                    <xs:element name=""Display"" type=""xs:string"" minOccurs=""0"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "            <xs:selector xpath="".//RECIPE"" />" & vbCrLf & "            <xs:field xpath=""Name"" />" & vbCrLf & "            </xs:unique>  </xs:element></xs:schema>")
        RecipeDS.ReadXmlSchema(stringReaderRecipe)


        Try
            RecipeDS.ReadXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
        Catch ex As Exception
            ' A failed recipe load is logged at Info level as LoadConfigFailed before a missing
            ' Recipe.xml is created.
            AllDataservLog.AddLogItem("Failed to load Recipe.xml, new will be created", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Recipe.xml") Then
                RecipeDS.WriteXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
            End If
        End Try


        RecipeForm.DataPath = [Global].Configuration.ConfigurationDataPath
        RecipeForm.RecipeDataset = RecipeDS

        RecipeForm.MdiParent = Me

        RecipeForm.Show()


    End Sub

    Private Sub ShowAdminForm_OutputMapping()
        ' The mapping form is constructed with Nothing as its single argument. Its mapping dataset
        ' is assigned afterwards, before Show.
        Dim OutputMappingForm As New AdministrationOutputMapping(Nothing)
        Dim OutputMappingDS As New DataSet

        ' Each OUTPUTMAPPING row owns one or more Mapping child rows of Source to Destination, and
        ' mapping Name is held unique.
        Dim stringReaderOutputMapping As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""OUTPUTMAPPINGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""OUTPUTMAPPING"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Table"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""Mapping"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Source"" type=""xs:string"" />                    <xs:element name=""Destination"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//OUTPUTMAPPING"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>")
        OutputMappingDS.ReadXmlSchema(stringReaderOutputMapping)

        Try
            OutputMappingDS.ReadXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
        Catch ex As Exception
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml") Then
                OutputMappingDS.WriteXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
            End If
        End Try

        ' Environment.xml is read here with the same schema the environment editor uses. When that
        ' file is missing, this is where it is first written.
        Dim EnvironmentDS As New DataSet
        ' This schema declares a target namespace, which becomes the DataSet's namespace. Elements
        ' in Environment.xml are matched to the ENVIRONMENTITEM table only under that namespace.
        Dim stringReaderEnvironment As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        EnvironmentDS.ReadXmlSchema(stringReaderEnvironment)
        Try
            ' Besides loading, this step writes the default environment when Environment.xml is
            ' missing, before the mapping editor opens.
            EnvironmentDS.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
        Catch ex As Exception
            ' The schema-built dataset is replaced as a whole by the one GetDefaultEnvironment
            ' returns. Anything partly read before the failure is dropped.
            EnvironmentDS = DataservEnvironmentItem.GetDefaultEnvironment
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Environment.xml") Then
                EnvironmentDS.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            End If
        End Try


        OutputMappingForm.DataPath = [Global].Configuration.ConfigurationDataPath
        OutputMappingForm.OutputMappingDataset = OutputMappingDS

        OutputMappingForm.MdiParent = Me

        OutputMappingForm.Show()

    End Sub

    ''' <summary>
    ''' Loads Environment.xml and opens the environment editor, falling back to the default
    ''' environment when the read fails.
    ''' </summary>
    Private Sub ShowAdminForm_Environment()
        Dim AdminForm As New AdministrationEnvironment
        Dim AdminDS As New DataSet

        ' The schema text is the same as the environment schema in ShowAdminForm_OutputMapping.
        ' Keeping both strings equal makes both places read Environment.xml alike.
        Dim stringReaderAdminDataset As New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
        AdminDS.ReadXmlSchema(stringReaderAdminDataset)

        Try
            AdminDS.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
        Catch ex As Exception
            ' As in the output mapping editor, a failed read swaps in the default environment
            ' dataset and writes it out if the file is missing. The editor then works on that dataset's schema.
            AdminDS = DataservEnvironmentItem.GetDefaultEnvironment
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Environment.xml") Then
                AdminDS.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
            End If
        End Try


        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        AdminForm.EnvironmentDataSet = AdminDS

        AdminForm.MdiParent = Me

        ' Subscribing before Show means accepting changes in the editor calls LoadEnvironment on
        ' this form. Each editor instance opened adds its own subscription.
        AddHandler AdminForm.Environment_Dataset_Accepted, AddressOf LoadEnvironment
        AdminForm.Show()

    End Sub


End Class
