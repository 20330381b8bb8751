' An MDI console window that opens its tools as child windows: a monitor, a schema window, a log
' viewer, a data viewer, and editors for flowmeters, scheduled tasks, PLCs and tags. Each editor
' loader follows the same path: it builds an empty DataSet from an inline XSD string, fills it
' from an XML file under the configuration data path, writes that dataset out as a new file if
' reading failed and the file is absent, then passes the dataset and the path to the editor and
' shows it inside this form. The tag editor gets two datasets plus an event subscription, and when
' it reports accepted data, tags are refreshed unless the data path starts with HTTP.
Option Strict On
Option Explicit On

Imports AlveZa.Redirect
Imports WindowsInput
Imports WindowsInput.Native
Imports AlveZa.Global
Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements IRedirectListener

    ''' <summary>
    ''' InitializeComponent creates the menu items, and the Handles clauses on the click methods
    ''' below are bound to those items.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The Handles clause, not the method name, decides which item runs this; here it is
    ''' XMLToMultilineStringDeclarationToolStripMenuItem, and clicking it opens the schema window.
    ''' </summary>
    Private Sub mnuSchema_Click(sender As Object, e As EventArgs) Handles XMLToMultilineStringDeclarationToolStripMenuItem.Click
        ShowSchemaForm()
    End Sub

    Private Sub mnuDataMonitor_Click(sender As Object, e As EventArgs) Handles mnuDataMonitor.Click
        ShowMonitorForm()
    End Sub

    Private Sub mnuLog_Click(sender As Object, e As EventArgs) Handles mnuLog.Click
        ShowLogForm()
    End Sub

    Private Sub mnuData_Click(sender As Object, e As EventArgs) Handles mnuData.Click
        ' Unlike the other windows, no MdiParent is set here; the viewer receives only the
        ' configuration data path through DisplayForm.
        Dim myDisplayForm As DataservData.DataservDataViewer = New AlveZa.DataservData.DataservDataViewer
        myDisplayForm.DisplayForm(AlveZa.Global.Configuration.ConfigurationDataPath)
    End Sub

    ''' <summary>
    ''' Every call creates a new instance, so repeated menu clicks open several monitor windows side
    ''' by side.
    ''' </summary>
    Private Sub ShowMonitorForm()
        Dim myMonitorForm As New frmMonitor
        myMonitorForm.MdiParent = Me
        myMonitorForm.Show()
    End Sub

    Private Sub ShowSchemaForm()
        Dim mySchemaForm As New frmSchema
        mySchemaForm.MdiParent = Me
        mySchemaForm.Show()
    End Sub

    Private Sub ShowAdminForm_FlowMeter()
        Dim myForm As New AdministrationFlowmeter
        Dim myFlowMeterDataset As New DataSet
        ' The schema is loaded before the data so ReadXml fills these predefined, typed columns
        ' (NodeAddress as a byte, the port settings as integers) instead of inferring string
        ' columns; Fluid has minOccurs 0, so rows may omit it.
        myFlowMeterDataset.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""FLOWMETERS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""FLOWMETER"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""NodeAddress"" type=""xs:byte"" />              <xs:element name=""CommPort"" type=""xs:int"" />              <xs:element name=""BaudRate"" type=""xs:int"" />              <xs:element name=""StopBits"" type=""xs:int"" />              <xs:element name=""DataBits"" type=""xs:int"" />              <xs:element name=""Parity"" type=""xs:int"" />              <xs:element name=""TagPrefix"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Fluid"" type=""xs:int"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' The file name is appended directly to ConfigurationDataPath with no separator added,
            ' so the path must end in one, for example "C:\Data\" plus "Flowmeter.xml" gives
            ' "C:\Data\Flowmeter.xml".
            myFlowMeterDataset.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "Flowmeter.xml")
        Catch ex As Exception
            ' Any read failure lands here, not only a missing file, and the dataset is written
            ' only when no file exists at this path.
            If Not IO.File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath & "Flowmeter.xml") Then myFlowMeterDataset.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath & "Flowmeter.xml")
        End Try
        ' The editor receives this DataSet object itself: it holds the rows from the file, or no
        ' rows if the read failed.
        myForm.FlowMeterDataSet = myFlowMeterDataset
        myForm.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath
        myForm.MdiParent = Me
        myForm.Show()

    End Sub

    Private Sub ShowAdminForm_Tasks()
        Dim myForm As New AdministrationTask
        Dim myTaskDataset As New DataSet
        ' A nested complexType in an XSD becomes its own DataTable when ADO.NET reads the schema,
        ' linked to its parent by a generated relation, so Task gets child tables such as
        ' PLCWriteTag, ManualFunction, FileCopy, TableCopy and CommandLine, and ManualFunction and
        ' TableCopy each have a further child table.
        myTaskDataset.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""DATASERVSCHEDULEDTASKS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Task"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Mode"" type=""xs:int"" />              <xs:element name=""RepeatingMode"" type=""xs:int"" />              <xs:element name=""DayOfWeek"" type=""xs:int"" />              <xs:element name=""Action"" type=""xs:int"" />              <xs:element name=""TriggerType"" type=""xs:int"" />              <xs:element name=""PLCWriteTag"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Tag"" type=""xs:string"" />                    <xs:element name=""PLCWriteValueSource"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""ManualFunction"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""FunctionName"" type=""xs:string"" />                    <xs:element name=""ManualFunctionParameter"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""ManualFunctionValueSource"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""FileCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceType"" type=""xs:int"" />                    <xs:element name=""SourcePath"" type=""xs:string"" />                    <xs:element name=""DestinationType"" type=""xs:int"" />                    <xs:element name=""DestinationPath"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""TableCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceTable"" type=""xs:string"" />                    <xs:element name=""DestinationTable"" type=""xs:string"" />                    <xs:element name=""TableMappingCriterion"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""FieldName"" type=""xs:string"" />                          <xs:element name=""CriterionType"" type=""xs:int"" />                          <xs:element name=""Operand1"" type=""xs:string"" />                          <xs:element name=""Operand2"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""CommandLine"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""CommandText"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' Loading follows the same order as the other editors: schema first, then data, then a
            ' file is written only when the read fails and ScheduledTask.xml is absent.
            myTaskDataset.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "ScheduledTask.xml")
        Catch ex As Exception
            ' Same rule as the other editors: a read failure writes the current dataset to
            ' ScheduledTask.xml only when that file does not exist.
            If Not IO.File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath & "ScheduledTask.xml") Then myTaskDataset.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath & "ScheduledTask.xml")
        End Try
        myForm.TaskDataSet = myTaskDataset
        myForm.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath
        myForm.MdiParent = Me
        ' Only showing the task editor is guarded; an exception while loading the schema or
        ' writing the file above is not caught by this block.
        Try
            myForm.Show()
        Catch ex As Exception
            ' A failure to show the editor is written to the shared AllDataservLog at Error level,
            ' with the exception message and stack trace, before the user is given a themed error
            ' message with a single Okay button.
            AllDataservLog.AddLogItem("Failure Running AdministrationTask.",
                                      LogItem.DataservEvents.GenericLoggedError,
                                      ex.Message, ex.StackTrace, LogLevel.Error)
            Dim myMessage As New DataservMessaging.MessageDisplay("Failure Running AdministartionTask.", DataservMessaging.Theme.Themes.Error, DataservMessaging.ButtonType.Okay, Nothing)

        End Try


    End Sub

    ''' <summary>
    ''' The log form is made an MDI child first, then handed the shared AllDataservLog through
    ''' DisplayForm, which is called instead of Show.
    ''' </summary>
    Private Sub ShowLogForm()
        Dim myLogForm As New LogForm
        myLogForm.MdiParent = Me
        myLogForm.DisplayForm(AllDataservLog)
    End Sub

    Private Sub ShowAdminForm_PLC()
        Dim myForm As New AdministrationPLC
        Dim myPlcDataset As New DataSet
        ' Each PLC row holds a name, two integer type codes and an IP string, and all four
        ' elements are required by this schema.
        myPlcDataset.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""PLCS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""PLC"">          <xs:complexType>            <xs:sequence>              <xs:element name=""PLCName"" type=""xs:string"" />              <xs:element name=""PLCType"" type=""xs:int"" />              <xs:element name=""DriverType"" type=""xs:int"" />              <xs:element name=""IP"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' The PLC file is named in upper case ("PLC.XML"); the same string is used for
            ' reading, for the existence check and for writing.
            myPlcDataset.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "PLC.XML")
        Catch ex As Exception
            ' A read failure writes the current dataset to PLC.XML only when that file does not exist.
            If Not IO.File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath & "PLC.XML") Then myPlcDataset.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath & "PLC.XML")
        End Try
        myForm.PLCDataset = myPlcDataset
        myForm.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath
        myForm.MdiParent = Me
        myForm.Show()
    End Sub

    Private Sub ShowAdminForm_Tag()
        Dim myForm As New AdministrationTag
        Dim myTagGroupDataset As New DataSet
        ' Tag groups come first; PollFrequency is typed as xs:long, so its column holds 64-bit
        ' integers.
        myTagGroupDataset.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGGROUPS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAGGROUP"">          <xs:complexType>            <xs:sequence>              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""GroupSource"" type=""xs:string"" />              <xs:element name=""PollFrequency"" type=""xs:long"" />              <xs:element name=""Designator"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            myTagGroupDataset.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "TagGroup.XML")
        Catch ex As Exception
            ' A read failure writes the current dataset to TagGroup.XML only when that file does not exist.
            If Not IO.File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath & "TagGroup.XML") Then myTagGroupDataset.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath & "TagGroup.XML")
        End Try

        ' Tags use a separate dataset and file; no DataRelation joins the two datasets here, even
        ' though both carry a GroupName column.
        Dim myTaglistDataset As New DataSet
        ' Alias and InitialValue have minOccurs 0, so a TAG element may leave them out, while the
        ' other five elements are required.
        myTaglistDataset.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAG"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""Source"" type=""xs:string"" />              <xs:element name=""TagType"" type=""xs:int"" />              <xs:element name=""BitPos"" type=""xs:int"" />              <xs:element name=""Alias"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""InitialValue"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            myTaglistDataset.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "Tag.XML")
        Catch ex As Exception
            ' As with the other files, a failed read writes Tag.XML only when no file exists at
            ' that path.
            If Not IO.File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath & "Tag.XML") Then myTaglistDataset.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath & "Tag.XML")
        End Try

        ' The handler is attached before the form is shown, so an accepted event raised at any
        ' point while the editor is open reaches Handle_TagUpdateSuccessful.
        AddHandler myForm.Taglist_Dataset_Accepted, AddressOf Handle_TagUpdateSuccessful
        myForm.TagGroupDataset = myTagGroupDataset
        myForm.TaglistDataset = myTaglistDataset
        myForm.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath
        myForm.MdiParent = Me
        myForm.Show()
    End Sub

    ''' <summary>
    ''' Only sDataPath is used here; the two datasets passed with the event are ignored.
    ''' </summary>
    Private Sub Handle_TagUpdateSuccessful(sender As Object, dsTagGroup As DataSet, dsTaglist As DataSet, sDataPath As String)
        If sDataPath.ToUpper.StartsWith("HTTP") Then
        Else
            RefreshTags()
        End If
    End Sub

End Class
