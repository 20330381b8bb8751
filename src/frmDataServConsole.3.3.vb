' Opens the console's administration editors as MDI child windows, one for each XML configuration
' file in [Global].Configuration.ConfigurationDataPath. Most editors follow the same steps: build
' an empty DataSet from an inline XSD, read the matching XML file into it, create the file on a
' failed read only when it is missing, then give the form the data path and dataset and show it.
' The manual operations form instead gets the path in its constructor and the console's tag list.
' Some editors raise events that this console hooks so accepted edits are reloaded or sent to
' clients. The matching close handlers detach those events.
Option Explicit On
Option Infer Off
Option Strict Off
Imports DataservCommunications
Imports DataservTag
Imports DataservData
Imports DataservLog
Imports DataservCustomizations
Imports System.Text
Imports DataservAdministration
Imports DataservCommandLine
Imports DataservLookup
Imports System.Timers
Imports DataservParseEngine
Imports DataservNeighborhood
Imports DataservGraphics
Imports DataservPLC
Imports DataservPlugin
Imports DataservComponents
Imports DataservComponents.Engine
Imports DataservComponents.Engine.ManualOperation
Imports DataservNotification
Imports DataservWatchdog
Imports System.ComponentModel
Imports DataservTetraCOMM
Imports DataservAutoDiscovery
Imports DataservEnvironment
Imports DataservComponents.Engine.EngineUI
Imports DataservScanning
Imports DataservSecurity
Imports DataservKeyComponent
Imports AlveZa.Redirect
Imports DataservSampling
Imports DataservScheduledTasks
Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements IRedirectListener

#Region "Admin Form Launching"
    ''' <summary>
    ''' Opens the editor for Table.xml. Unlike the Recipe, OutputMapping and Circuits editors, a
    ''' failed read here is reported to the user in a message box rather than written to the log.
    ''' </summary>
    Private Sub ShowAdminForm_Table()
        'Show the table to control the dataset.
        Dim frmNew As New AdministrationTable
        Dim dsNew As New DataSet
        ' The schema is read before the data so that tables, column types, defaults and the unique
        ' Name constraint exist when Table.xml is loaded. The nested KeyField and Field elements
        ' become child tables related to Table. A Table entry without LoadRange gets the schema
        ' default 30, and one without DisableProcessing gets false.
        dsNew.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TABLES"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""Table"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""DatabaseName"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""StorageType"" type=""xs:int"" />              <xs:element name=""CommandType"" type=""xs:int"" />              <xs:element name=""IdentityColumn"" type=""xs:string"" />              <xs:element name=""AppendMethod"" type=""xs:int"" />              <xs:element name=""ConnectionString"" type=""xs:string"" />              <xs:element name=""SchemaStyle"" type=""xs:int"" />              <xs:element name=""SchemaLocation"" type=""xs:string"" />              <xs:element name=""ShownInOutputView"" type=""xs:boolean"" />              <xs:element name=""DisableProcessing"" type=""xs:boolean"" default=""false"" />              <xs:element name=""DisableProcessing_User"" type=""xs:string"" default="""" />              <xs:element name=""DisableProcessing_Date"" type=""xs:dateTime"" default=""1970-01-01T00:00:00"" />              <xs:element name=""IsSnifferTable"" type=""xs:boolean"" default=""false"" />              <xs:element name=""AutoLoad"" type=""xs:boolean"" default=""false"" />              <xs:element name=""LoadRange"" type=""xs:int"" default=""30"" />              <xs:element name=""UseUTC"" type=""xs:boolean"" default=""false"" />              <xs:element minOccurs=""0"" name=""TemplateFile"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""CodeField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""SerialField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""ModelField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""DateField"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""LocalCacheTable"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""LocalCacheStyle"" type=""xs:int"" />              <xs:element minOccurs=""0"" name=""LocalCacheFailoverStyle"" type=""xs:int"" />              <xs:element maxOccurs=""unbounded"" name=""KeyField"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""Field"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""Display"" type=""xs:string"" />                    <xs:element name=""DataType"" type=""xs:string"" />                    <xs:element name=""DefaultValue"" type=""xs:string"" default="""" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//Table"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique> </xs:element></xs:schema>"))

        Try
            ' ConfigurationDataPath is joined to the file name by plain concatenation, so it must
            ' end with a path separator: "Config\" gives "Config\Table.xml", while "Config" would
            ' give "ConfigTable.xml". Because Name is unique, two Table entries with the same Name
            ' make the read throw into the Catch.
            dsNew.ReadXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
        Catch ex As Exception
            ' MsgBox is modal, so the editor opens only after the user dismisses the message.
            MsgBox(ex.Message)
            ' Writes the dataset only when the file does not exist yet, as an empty TABLES
            ' document which the editor can then fill.
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Table.xml") Then
                dsNew.WriteXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
            End If
        End Try
        ' The form is opened even after a failed read, with the dataset as the Catch left it.
        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        frmNew.TableDataset = dsNew
        ' Setting MdiParent requires the console to be an MDI container. Each call creates a new
        ' child window, so several editors for the same file can be open at once.
        frmNew.MdiParent = Me
        ' Show is not modal, so this method returns while the editor stays open and works on the
        ' dataset from here on.
        frmNew.Show()
    End Sub

    ''' <summary>
    ''' Opens the editor for Recipe.xml with the same load, create-if-missing and show steps as the
    ''' table editor. A failed read is only logged at Info level, with the exception message and
    ''' stack trace, and no prompt appears.
    ''' </summary>
    Private Sub ShowAdminForm_Recipe()
        'Show the table to control the dataset.
        Dim frmNew As New AdministrationRecipe
        Dim dsNew As New DataSet
        ' KeyComponentMaster and RequiresRevisionLogs may be absent. Name must be unique across
        ' RECIPE entries, so a duplicate makes the read below fail.
        dsNew.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""RECIPES"">    <xs:complexType>      <xs:sequence>        <xs:element name=""RECIPE"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""ShowToUser"" type=""xs:boolean"" />              <xs:element name=""SourceTable"" type=""xs:string"" />              <xs:element name=""KeyComponentMaster"" minOccurs=""0"" type=""xs:string"" />              <xs:element name=""LookupField"" type=""xs:string"" />              <xs:element name=""XAMLFile"" type=""xs:string"" />              <xs:element name=""TriggerField"" type=""xs:string"" />              <xs:element name=""RequiresRevisionLogs"" minOccurs=""0"" type=""xs:boolean"" />              <xs:element name=""RecipeField"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Source"" type=""xs:string"" />                    <xs:element name=""Destination"" type=""xs:string"" />                    <xs:element name=""Display"" type=""xs:string"" minOccurs=""0"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "            <xs:selector xpath="".//RECIPE"" />" & vbCrLf & "            <xs:field xpath=""Name"" />" & vbCrLf & "            </xs:unique>  </xs:element></xs:schema>"))
        Try
            dsNew.ReadXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to load Recipe.xml, new will be created", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            ' The existence check runs after the failed read, so an existing but unreadable
            ' Recipe.xml is left as it is. Only a missing file is created, holding just the empty
            ' RECIPES root.
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Recipe.xml") Then dsNew.WriteXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
        End Try
        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        frmNew.RecipeDataset = dsNew
        frmNew.MdiParent = Me
        frmNew.Show()
    End Sub

    ''' <summary>
    ''' Opens the output-mapping editor. Besides OutputMapping.xml it reads Environment.xml,
    ''' creating that file from the default environment when it is missing.
    ''' </summary>
    Private Sub ShowAdminForm_OutputMapping()
        'Show the table to control the dataset.
        Dim frmNew As New AdministrationOutputMapping(Nothing)
        Dim dsOutputMapping As New DataSet
        ' Each OUTPUTMAPPING names a target Table and any number of Mapping elements, each pairing
        ' a Source with a Destination. The Mapping elements become a child table related to
        ' OUTPUTMAPPING, and Name is unique across mappings.
        dsOutputMapping.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""OUTPUTMAPPINGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""OUTPUTMAPPING"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Table"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""Mapping"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Source"" type=""xs:string"" />                    <xs:element name=""Destination"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//OUTPUTMAPPING"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>"))
        Try
            ' Duplicate mapping names or XML that does not parse make this read throw into the
            ' Catch, which logs the failure instead of prompting.
            dsOutputMapping.ReadXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
        Catch ex As Exception
            ' A read failure is logged; the file is written from the current dataset only when it
            ' does not exist yet.
            AllDataservLog.AddLogItem("Failed to load OutputMapping.xml", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml") Then
                dsOutputMapping.WriteXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
            End If
        End Try

        Dim dsEnvironment As New DataSet
        ' This schema declares a target namespace, so the elements in Environment.xml must be in
        ' that namespace to be read into the ENVIRONMENTITEM table.
        dsEnvironment.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            dsEnvironment.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
        Catch ex As Exception
            ' On failure the schema-loaded dataset is replaced by the one GetDefaultEnvironment
            ' returns, so a file written below, when none exists yet, takes its structure and rows
            ' from that method, not from the schema above.
            dsEnvironment = DataservEnvironmentItem.GetDefaultEnvironment
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Environment.xml") Then dsEnvironment.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
        End Try

        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        ' The form is handed the output-mapping dataset. It is shown even when the read failed,
        ' with whatever rows the Catch left in that dataset.
        frmNew.OutputMappingDataset = dsOutputMapping
        frmNew.MdiParent = Me
        frmNew.Show()
    End Sub

    ''' <summary>
    ''' Opens the environment editor. Loading follows the same steps as the environment part of the
    ''' output-mapping editor, and edits the user accepts are routed to LoadEnvironment through the
    ''' event hooked below.
    ''' </summary>
    Private Sub ShowAdminForm_Environment()
        Dim frmNew As New AdministrationEnvironment
        Dim dsEnvironment As New DataSet
        dsEnvironment.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' Reading into the schema-built dataset gives Location and the two range-validation
            ' columns even when the file omits them for some items.
            dsEnvironment.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
        Catch ex As Exception
            ' GetDefaultEnvironment supplies the dataset that is written out when the file does
            ' not exist yet. An unreadable file is kept.
            dsEnvironment = DataservEnvironmentItem.GetDefaultEnvironment
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Environment.xml") Then dsEnvironment.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")
        End Try

        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        frmNew.EnvironmentDataSet = dsEnvironment
        frmNew.MdiParent = Me
        ' The handler is attached before Show, so an accept raised at any point while the form is
        ' open reaches LoadEnvironment.
        AddHandler frmNew.Environment_Dataset_Accepted, AddressOf LoadEnvironment
        frmNew.Show()
    End Sub
    ''' <summary>
    ''' Opens the cycle editor. The outer Try covers building the form, parsing the schema, writing
    ''' Cycle.xml and showing the form, and reports any failure with its stack trace in a message
    ''' box. A failed read of Cycle.xml itself is handled by the inner Try with no message and no
    ''' log entry.
    ''' </summary>
    Private Sub ShowAdminForm_Cycles()
        Try


            Dim frmNew As New AdministrationCycle
            Dim dsNew As New DataSet
            ' WATCHDOGRULE and DATASERVINFICON may repeat or be absent, and each becomes a child
            ' table of CYCLE. AUTOSTART is a single nested element, and Name is unique across
            ' CYCLE entries.
            dsNew.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""CYCLES"">    <xs:complexType>      <xs:sequence>        <xs:element name=""CYCLE"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""StringModeTag"" type=""xs:string"" />              <xs:element name=""NumericModeTag"" type=""xs:string"" />              <xs:element name=""BarcodePermissionTag"" type=""xs:string"" />              <xs:element name=""StartCycleIdentity"" type=""xs:string"" />              <xs:element name=""WATCHDOGRULE"" maxOccurs=""unbounded"" minOccurs=""0"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""Action"" type=""xs:int"" />                    <xs:element name=""Prompt"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""AUTOSTART"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>             <xs:element name=""DATASERVINFICON"" maxOccurs=""unbounded"" minOccurs=""0"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//CYCLE"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>"))
            Try
                dsNew.ReadXml([Global].Configuration.ConfigurationDataPath & "Cycle.xml")
            Catch ex As Exception
                ' This line runs only after a failed read. If WriteXml here throws, the outer
                ' Catch shows that error instead and the editor is not opened.
                If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Cycle.xml") Then dsNew.WriteXml([Global].Configuration.ConfigurationDataPath & "Cycle.xml")
            End Try
            frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
            frmNew.CycleDataset = dsNew
            frmNew.MdiParent = Me
            frmNew.Show()
        Catch ex As Exception
            MsgBox(ex.Message & Environment.NewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the circuit editor for Circuit.xml. It follows the common load steps, and read
    ''' failures are logged at Info level with the message and stack trace.
    ''' </summary>
    Private Sub ShowAdminForm_Circuits()
        'Show the table to control the dataset.
        Dim frmNew As New AdministrationCircuit
        Dim dsNew As New DataSet
        ' Several string fields default to an empty string and CaptureManualCircuits defaults to
        ' false, so rows added without them take those values. OUTPUTMAPPING and SPAWNEDCIRCUIT
        ' may repeat for each circuit. PRINTLINK and FILETEMPLATE each nest a condition element
        ' one level deeper, which gives both child and grandchild tables.
        dsNew.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""CIRCUITS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""CIRCUIT"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Cycle"" type=""xs:string"" />              <xs:element name=""StartOn"" type=""xs:string"" />              <xs:element name=""FinalDataTrigger"" type=""xs:string"" />              <xs:element name=""FinalDataWriteback"" type=""xs:string"" />              <xs:element name=""StepNumberTag"" type=""xs:string"" />              <xs:element name=""ErrorStepNumberTag"" type=""xs:string"" default="""" />              <xs:element name=""CaptureManualCircuits"" type=""xs:boolean"" default=""false"" />              <xs:element name=""SkipConditional"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Recipe"" type=""xs:string"" />              <xs:element name=""SerialScanItem"" minOccurs=""0"" type=""xs:string"" />              <xs:element name=""CircuitIDTag"" type=""xs:string"" default="""" />              <xs:element name=""FailedToWriteHistoryPromptTag"" type=""xs:string"" default="""" />              <xs:element name=""FailedToWriteHistoryPromptValue"" type=""xs:string"" default="""" />              <xs:element name=""FailedToWriteHistoryPromptFunction"" type=""xs:string"" default="""" />              <xs:element maxOccurs=""unbounded"" name=""OUTPUTMAPPING"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""PRINTLINK"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""name"" type=""xs:string"" />                    <xs:element name=""PRINTCONDITION"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""condition"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""FILETEMPLATE"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""name"" type=""xs:string"" />                    <xs:element name=""FILESAVECONDITION"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""condition"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""SPAWNEDCIRCUIT"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""SpawnStyle"" type=""xs:int"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//CIRCUIT"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique> </xs:element></xs:schema>"))
        Try
            dsNew.ReadXml([Global].Configuration.ConfigurationDataPath & "Circuit.xml")
        Catch ex As Exception
            AllDataservLog.AddLogItem("Failed to load Circuit.xml", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            ' A file that exists but fails to read is kept. Only a missing Circuit.xml is created,
            ' as an empty CIRCUITS root.
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Circuit.xml") Then
                dsNew.WriteXml([Global].Configuration.ConfigurationDataPath & "Circuit.xml")
            End If
        End Try
        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        frmNew.CircuitDataset = dsNew
        frmNew.MdiParent = Me
        frmNew.Show()
    End Sub


    ''' <summary>
    ''' Opens the ID lookup editor and wires two handlers to it. Accepting edits reloads the
    ''' lookups, and closing the form detaches both handlers again.
    ''' </summary>
    Private Sub ShowAdminForm_IDLookups()
        'Show the table to control the dataset.
        Dim frmNew As New AdministrationIDLookups
        Dim dsNew As New DataSet
        ' Unlike the other schemas, the values here are XML attributes rather than child elements.
        ' An ITEM's value is a decimal and its colors are integers. An ITEM without isDefault or
        ' isSubmitable gets false and true respectively.
        dsNew.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            dsNew.ReadXml([Global].Configuration.ConfigurationDataPath & "IdLookups.xml")
        Catch ex As Exception
            ' A failed read of IdLookups.xml is neither logged nor shown. A missing file is
            ' created from the empty dataset.
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "IdLookups.xml") Then dsNew.WriteXml([Global].Configuration.ConfigurationDataPath & "IdLookups.xml")
        End Try
        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        frmNew.IDLookupDataset = dsNew
        frmNew.MdiParent = Me
        ' Both delegates point back at this console from the form. IDLookupFormClosed removes them
        ' when the form closes, so each opened editor cleans up its own pair.
        AddHandler frmNew.IDLookup_Dataset_Accepted, AddressOf Me.IDLookupsUpdated
        AddHandler frmNew.FormClosed, AddressOf Me.IDLookupFormClosed
        frmNew.Show()

    End Sub
    ''' <summary>
    ''' Runs when the user accepts edits in the ID lookup editor. It logs the on-the-fly change at
    ''' Info level and then calls LoadLookups to reload the lookups.
    ''' </summary>
    Private Sub IDLookupsUpdated(ByVal sender As Object, ByVal dsIDLookups As System.Data.DataSet, ByVal sDataPath As String)
        AllDataservLog.AddLogItem("Updating ID Lookups from User Save", LogItem.DataservEvents.OnTheFlyConfigAdjustmentAttempted, LogLevel.Info)
        LoadLookups()
    End Sub
    ''' <summary>
    ''' Handles FormClosed for the ID lookup editor. The sender is cast to AdministrationIDLookups,
    ''' so this handler must be attached only to forms of that type. It removes both handlers from
    ''' the form that raised the event.
    ''' </summary>
    Private Sub IDLookupFormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        RemoveHandler CType(sender, AdministrationIDLookups).IDLookup_Dataset_Accepted, AddressOf Me.IDLookupsUpdated
        RemoveHandler CType(sender, AdministrationIDLookups).FormClosed, AddressOf Me.IDLookupFormClosed
    End Sub

    ''' <summary>
    ''' Opens the scanner configuration editor. Edits the user accepts are sent to all clients, and
    ''' when the form closes the accept handler is removed and the form is disposed.
    ''' </summary>
    Private Sub ShowAdminForm_ScanItems()
        'Show the table to control the dataset.
        Dim frmNew As New AdministrationScannerConfiguration
        ' Both handlers are attached before the file is read, so they are in place whatever the
        ' outcome of the read below.
        AddHandler frmNew.Scanner_Dataset_Accepted, AddressOf SendScannerFileToAllClients
        AddHandler frmNew.Closed, AddressOf RemoveScannerFormEventHandlers
        Dim dsNew As New DataSet
        ' Validation may be absent and, with its Rule and Action, becomes a child table of
        ' ScanItem. EarlyScan defaults to false and Display defaults to an empty string.
        dsNew.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""SCANNERCONFIG"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ScanItem"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" default="""" type=""xs:string"" />              <xs:element name=""Type"" type=""xs:string"" />              <xs:element name=""SubstringType"" minOccurs=""0"" type=""xs:int""/>              <xs:element name=""BranchConditional"" minOccurs=""0"" type=""xs:string""/>              <xs:element name=""Source"" />              <xs:element name=""Start"" type=""xs:string"" />              <xs:element name=""Stop"" />              <xs:element name=""Length"" />              <xs:element name=""ShowManual"" type=""xs:boolean"" />              <xs:element name=""EarlyScan"" type=""xs:boolean"" default=""false"" />              <xs:element minOccurs=""0"" name=""Validation"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Rule"" type=""xs:string"" />                    <xs:element name=""Action"" type=""xs:int"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            dsNew.ReadXml([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml")
        Catch ex As Exception
            ' Read failures are not reported. A missing ScannerConfig.xml is created from the
            ' empty schema-built dataset.
            If Not System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml") Then dsNew.WriteXml([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml")
        End Try
        frmNew.DataPath = [Global].Configuration.ConfigurationDataPath
        frmNew.ScannerDataset = dsNew

        frmNew.MdiParent = Me
        frmNew.Show()
    End Sub

    ''' <summary>
    ''' Handles the scanner editor's accept event. It passes the data path reported by the form,
    ''' together with the fixed name ScannerConfig.xml, to SendFileToAllClients.
    ''' </summary>
    Private Sub SendScannerFileToAllClients(ByVal sender As Object, ByVal dsNew As System.Data.DataSet, ByVal sDataPath As String)
        SendFileToAllClients(sDataPath, "ScannerConfig.xml")
    End Sub
    ''' <summary>
    ''' Runs when the scanner editor closes. It removes the accept handler, so later accepts no
    ''' longer reach SendScannerFileToAllClients, and then disposes the form. The casts require the
    ''' sender to be an AdministrationScannerConfiguration.
    ''' </summary>
    Private Sub RemoveScannerFormEventHandlers(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        RemoveHandler CType(sender, AdministrationScannerConfiguration).Scanner_Dataset_Accepted, AddressOf SendScannerFileToAllClients
        ' After Dispose the form and its controls must not be used again.
        CType(sender, Form).Dispose()
    End Sub

    ''' <summary>
    ''' Opens the manual operations form. It is built from the configuration data path and is given
    ''' the console's tag list.
    ''' </summary>
    Private Sub ShowAdminForm_TreeManualOperations()
        Dim frmNew As New OperationsForm([Global].Configuration.ConfigurationDataPath)
        ' TagList is reached through the type name, so it is shared by every OperationsForm rather
        ' than set on this instance. It is assigned after the form is constructed and before Show.
        ManualOperation.OperationsForm.TagList = AllDataservTaglist
        frmNew.MdiParent = Me
        frmNew.Show()
    End Sub
#End Region

End Class
