Imports DataservAdministration.SystemCollection
Imports DataservConfigurationManager.SiteManager
Imports DataservDAO
Imports DataservGraphics
Imports DataservManager
Imports System.IO

Partial Public Class frmDataServConsole
    Inherits Form
    Implements Redirect.IRedirectListener


#Region "Subroutines"

#Region "Administration Functions"

    ''' <summary>
    ''' Opens the console's administration editors, each over one XML configuration file kept in the
    ''' folder given by [Global].Configuration.ConfigurationDataPath. Every method runs the same
    ''' sequence: build an empty DataSet, load a fixed XSD schema into it from an inline string,
    ''' fill it from the file, then hand the DataSet and the folder path to an editor form and show
    ''' it as an MDI child of this console. When the read fails, a missing file is created from the
    ''' still-empty DataSet so the next open succeeds. An existing but unreadable file is reported
    ''' and its editor is not opened. No method here writes the DataSet back after the editor is
    ''' shown.
    ''' </summary>
    Private Sub ShowAdminForm_ManualOperations()
        ' The editor instance is created up front; when the read below fails on an existing file
        ' the method returns and this instance is simply never shown.
        Dim AdminForm As AdministrationManualOperation = New AdministrationManualOperation
        Dim ManualOperationsDataset As DataSet = New DataSet

        ' Loading the schema first fixes the table layout. Each nested complex element becomes its
        ' own DataTable (SEQUENCE, OPERATION, OperationField, SpawnOperation, Prompt, Field, and
        ' the one-column Name tables such as ReadTag), linked to its parent by generated
        ' relations. The xs:unique entry puts a unique constraint on the OPERATION table's Name
        ' column, so two OPERATION elements both named "Fill" make ReadXml throw, even when they
        ' sit under different SEQUENCE elements.
        ManualOperationsDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""SEQUENCEOFOPERATIONS"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""SEQUENCE"">          <xs:complexType>            <xs:sequence>              <xs:element minOccurs=""0"" name=""Name"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""EntryPoint"" type=""xs:string"" />              <xs:element name=""OPERATION"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""Type"" type=""xs:int"" />                    <xs:element name=""Display"" type=""xs:string"" />                    <xs:element name=""TriggerType"" type=""xs:int"" />                    <xs:element name=""Trigger"" type=""xs:string"" />                    <xs:element name=""TriggerValue"" type=""xs:string"" />                    <xs:element name=""SpecificScreen"" type=""xs:string"" default="""" />                    <xs:element minOccurs=""0"" name=""Table"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""ReadTag"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""ReadTagGroup"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""WriteTag"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element name=""WriteTagGroup"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element maxOccurs=""unbounded"" name=""OperationField"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""Display"" type=""xs:string"" />                          <xs:element name=""DataType"" type=""xs:string"" />                          <xs:element name=""LookupList"" type=""xs:string"" />                          <xs:element name=""Required"" type=""xs:boolean"" />                          <xs:element name=""Direction"" type=""xs:int"" />                          <xs:element name=""Source"" type=""xs:string"" />                          <xs:element name=""Destination"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""SpawnOperation"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""TriggerType"" type=""xs:string"" />                          <xs:element name=""Trigger"" type=""xs:string"" />                          <xs:element name=""TriggerValue"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""Prompt"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Display"" type=""xs:string"" />                          <xs:element name=""PromptType"" type=""xs:int"" />                          <xs:element name=""Field"">                            <xs:complexType>                              <xs:sequence>                                <xs:element name=""Name"" type=""xs:string"" />                                <xs:element name=""Display"" type=""xs:string"" />                                <xs:element name=""DataType"" type=""xs:string"" />                                <xs:element name=""Required"" type=""xs:boolean"" />                              </xs:sequence>                            </xs:complexType>                          </xs:element>                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//OPERATION"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>"))

        Try
            ' With a schema already present, ReadXml reads rows into the predefined tables instead
            ' of inferring new ones from the file. The full path is built by plain concatenation,
            ' so ConfigurationDataPath has to end with a directory separator for the file to be
            ' looked up inside that folder.
            ManualOperationsDataset.ReadXml([Global].Configuration.ConfigurationDataPath & "ManualOperation.xml")
        Catch ex As Exception
            ' Every read failure lands here, so the existence check separates the two cases. A
            ' file that exists but is empty, malformed, or breaks a schema constraint is shown as
            ' a message, and the method leaves without opening the editor, which leaves the file
            ' on disk untouched.
            If File.Exists([Global].Configuration.ConfigurationDataPath & "ManualOperation.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' Only reached when the file is missing: writing the still-empty DataSet creates it,
            ' so the next read succeeds and the editor opens now with no rows. An exception from
            ' this write is not caught in this method and goes to the caller.
            ManualOperationsDataset.WriteXml([Global].Configuration.ConfigurationDataPath & "ManualOperation.xml")
        End Try

        ' The path and the DataSet are assigned before Show, so both are already set when the form
        ' is first displayed.
        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        AdminForm.ManualOperationDataset = ManualOperationsDataset
        ' Setting MdiParent places the editor inside this console's client area; this console must
        ' be an MDI container for the assignment to succeed.
        AdminForm.MdiParent = Me
        ' Show is non-modal, so this method returns at once. Because each call creates a new form,
        ' repeated calls can leave several copies of the same editor open together.
        AdminForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the stream sampling editor over StreamSampling.xml with the same load-or-create
    ''' sequence.
    ''' </summary>
    Private Sub ShowAdminForm_StreamSamplings()
        Dim AdminForm As AdministrationStreamSample = New AdministrationStreamSample
        Dim StreamSampleDataset As DataSet = New DataSet

        ' The schema gives a SAMPLING table with trigger, indexing tag and integer SampleType and
        ' SampleInterval columns, plus an OUTPUTMAPPING child table holding one Name per row
        ' linked back to its SAMPLING row. No unique constraint is declared, so two samplings with
        ' the same Name load without error. A SampleInterval written as "5s" cannot convert to an
        ' integer and makes the read fail.
        StreamSampleDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""STREAMSAMPLINGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""SAMPLING"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""TriggerTag"" type=""xs:string"" />              <xs:element name=""TriggerValue"" type=""xs:string"" />              <xs:element name=""IndexingTag"" type=""xs:string"" />              <xs:element name=""SampleType"" type=""xs:int"" />              <xs:element name=""SampleInterval"" type=""xs:int"" />              <xs:element name=""OUTPUTMAPPING"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Try
            StreamSampleDataset.ReadXml([Global].Configuration.ConfigurationDataPath & "StreamSampling.xml")
        Catch ex As Exception
            ' A file that exists but fails to load, for example because of such a type mismatch,
            ' is reported and the editor stays closed.
            If File.Exists([Global].Configuration.ConfigurationDataPath & "StreamSampling.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' Missing file: the empty DataSet is written out so the file exists from now on.
            StreamSampleDataset.WriteXml([Global].Configuration.ConfigurationDataPath & "StreamSampling.xml")
        End Try

        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        ' Each editor type takes its DataSet through its own property; here it is
        ' StreamSampleDataset.
        AdminForm.StreamSampleDataset = StreamSampleDataset
        AdminForm.MdiParent = Me
        AdminForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the file template editor over FileTemplate.xml and hands the DataSet over through the
    ''' FileTemplates property.
    ''' </summary>
    Private Sub ShowAdminForm_FileTemplates()
        Dim AdminForm As AdministrationFileTemplate = New AdministrationFileTemplate
        Dim FileTemplateDataset As DataSet = New DataSet

        ' FileTemplate rows carry the template and destination paths and the ReadSchema and
        ' WriteSchema flags, plus optional Word output and printing columns that may hold DBNull.
        ' TemplateMapping and ChildTableMapping become child tables of FileTemplate. Where a row
        ' omits AvailableAsUnitReport, CanDisable or CanUserOverride, the schema default of 0
        ' gives False rather than DBNull.
        FileTemplateDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>            <xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">               <xs:element name=""DATASERVFILETEMPLATES"">                 <xs:complexType>                   <xs:sequence>                     <xs:element name=""FileTemplate"">                       <xs:complexType>                         <xs:sequence>                           <xs:element name=""TemplateType"" type=""xs:int"" />                           <xs:element name=""TemplateFilePath"" type=""xs:string"" />                           <xs:element name=""Description"" type=""xs:string"" />                           <xs:element name=""TemplateDestinationPath"" type=""xs:string"" />                          <xs:element name=""ReadSchema"" type=""xs:boolean"" />                           <xs:element name=""WriteSchema"" type=""xs:boolean"" />                           <xs:element minOccurs=""0"" name=""WordOutputFormat"" type=""xs:int"" />                           <xs:element minOccurs=""0"" name=""PrinterName"" type=""xs:string"" />                           <xs:element minOccurs=""0"" name=""Printed"" type=""xs:boolean"" />                           <xs:element minOccurs=""0"" name=""PrintConditional"" type=""xs:string"" />                           <xs:element default=""0"" name=""AvailableAsUnitReport"" type=""xs:boolean"" />                           <xs:element name=""TemplateMapping"">                             <xs:complexType>                               <xs:sequence>                                 <xs:element name=""Source"" type=""xs:string"" />                                 <xs:element name=""DestinationIdentifier"" type=""xs:string"" />                                 <xs:element name=""DestinationIndex"" type=""xs:int"" />                                 <xs:element name=""Destination"" type=""xs:string"" />                                 <xs:element name=""SampleValue"" type=""xs:string"" />                                 <xs:element minOccurs=""0"" name=""DecimalPlaces"" type=""xs:int"" />                                 <xs:element default=""0"" name=""CanDisable"" type=""xs:boolean"" />                                 <xs:element default=""0"" name=""CanUserOverride"" type=""xs:boolean"" />                               </xs:sequence>                             </xs:complexType>                           </xs:element>                           <xs:element name=""ChildTableMapping"">                             <xs:complexType>                               <xs:sequence>                                 <xs:element name=""ChildTable"" type=""xs:string"" />                                 <xs:element name=""ChildTableLinkField"" type=""xs:string"" />                                 <xs:element name=""CircuitIDTag"" type=""xs:string"" />                                 <xs:element name=""GraphOptionsFile"" type=""xs:string"" />                                 <xs:element name=""OverrideHeight"" type=""xs:int"" />                                 <xs:element name=""OverrideWidth"" type=""xs:int"" />                                 <xs:element name=""ImageTitle"" type=""xs:string"" />                               </xs:sequence>                             </xs:complexType>                           </xs:element>                         </xs:sequence>                       </xs:complexType>                     </xs:element>                   </xs:sequence>                 </xs:complexType>               </xs:element>             </xs:schema>"))

        Try
            ' Reads the template file against the typed columns, so a non-numeric DestinationIndex
            ' or TemplateType value makes this call throw.
            FileTemplateDataset.ReadXml([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml")
        Catch ex As Exception
            ' An existing file that cannot be read is reported, and the method stops before the
            ' editor is opened.
            If File.Exists([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' No file yet: it is created from the schema-only DataSet.
            FileTemplateDataset.WriteXml([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml")
        End Try

        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        ' The editor works on this same DataSet instance, so its edits change these in-memory
        ' rows.
        AdminForm.FileTemplates = FileTemplateDataset
        AdminForm.MdiParent = Me
        AdminForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the print layout editor. Unlike the other methods, it wraps the schema load and the
    ''' Show call in their own handlers and patches missing forcedheight values before the editor
    ''' sees the data.
    ''' </summary>
    Private Sub ShowAdminForm_PrintLayouts()
        Dim AdminForm As AdministrationPrintLayout = New AdministrationPrintLayout
        Dim PrintLayoutDataset As DataSet = New DataSet

        ' A failed schema load is only reported, and execution continues to the file read below.
        Try
            ' LAYOUT is described by its XML attributes (name, decimal height and width, dpi,
            ' backcolor, and revision with default "1"). TEXT, BARCODE, IMAGE, SHAPE and VARIABLE
            ' become child tables whose attributes map to columns. Apart from revision, only
            ' forcedheight on TEXT and type on VARIABLE (default "Normal") are not marked
            ' required.
            PrintLayoutDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""LAYOUTS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LAYOUT"">          <xs:complexType>            <xs:sequence>              <xs:element name=""TEXT"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""basetext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""fontsize"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""fontfamily"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""fontstyle"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""forcedheight"" type=""xs:int"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""BARCODE"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""basetext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""labeltext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""symbology"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""textforecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""textbackcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""textlocation"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""barheight"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""unitsize"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""fontsize"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""fontfamily"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""fontstyle"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""checkdigit"" type=""xs:boolean"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""IMAGE"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""height"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""width"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""sourcetype"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""source"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""SHAPE"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""height"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""width"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""shapetype"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""lineweight"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""bordercolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""color"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""VARIABLE"">                <xs:complexType>                  <xs:attribute name=""name"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""sampletext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""type"" type=""xs:string"" default=""Normal"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""name"" type=""xs:string"" use=""required"" />            <xs:attribute name=""height"" type=""xs:decimal"" use=""required"" />            <xs:attribute name=""width"" type=""xs:decimal"" use=""required"" />            <xs:attribute name=""dpi"" type=""xs:int"" use=""required"" />            <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />            <xs:attribute name=""revision"" type=""xs:string"" use=""optional"" default=""1"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Catch ex As Exception
            ' The message shows the exception text only; the method does not stop here.
            MsgBox(ex.Message)
        End Try

        Try
            ' Fills LAYOUT and its element tables from PrintLayout.xml in the configuration
            ' folder.
            PrintLayoutDataset.ReadXml([Global].Configuration.ConfigurationDataPath & "PrintLayout.xml")
        Catch ex As Exception
            ' An existing layout file that fails to load is reported, and the editor stays closed.
            If File.Exists([Global].Configuration.ConfigurationDataPath & "PrintLayout.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' With no layout file present, an empty one is created from the DataSet so later opens
            ' can read it.
            PrintLayoutDataset.WriteXml([Global].Configuration.ConfigurationDataPath & "PrintLayout.xml")

        End Try

        Dim ForceFixed As Boolean = False

        '*********************************************
        'Add forced height
        '*********************************************
        For Each addheight As DataRow In PrintLayoutDataset.Tables("TEXT").Rows
            ' TEXT rows read from files that omit the optional forcedheight attribute hold DBNull
            ' in that column, and each such row is set to 0 so the editor gets an integer for
            ' every TEXT row. Rows that already have a value, including 0, are left as they are,
            ' and with no layouts the loop runs zero times. The change is made only in memory and
            ' is not saved to PrintLayout.xml here.
            If (addheight("forcedheight") Is System.DBNull.Value) Then
                addheight("forcedheight") = 0
                ForceFixed = True
            End If
        Next

        ' The editor gets the folder path and the patched DataSet before it is shown.
        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        AdminForm.LayoutDataset = PrintLayoutDataset
        AdminForm.MdiParent = Me
        ' An exception thrown out of Show is caught here. The message box gives the exception text
        ' and stack trace under the title "Fatal Error", and the console itself keeps running.
        Try
            AdminForm.Show()
        Catch ex As Exception
            MsgBox("An error was thrown by the Print Layout Form: '" & ex.Message & "'" & vbCrLf & vbCrLf & ex.StackTrace _
                       , MsgBoxStyle.Exclamation _
                       , "Fatal Error")
        End Try


    End Sub

    ''' <summary>
    ''' Opens the print mapping editor over PrintMapping.xml.
    ''' </summary>
    Private Sub ShowAdminForm_PrintMappings()
        Dim AdminForm As AdministrationPrintMapping = New AdministrationPrintMapping
        Dim PrintMappingDataset As DataSet = New DataSet

        ' PRINTMAPPING rows hold a single name attribute, and their FIELD child rows each hold a
        ' source string and a variable string linked back to their mapping. No key or unique
        ' constraint is declared on either table.
        PrintMappingDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""PRINTMAPPINGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""PRINTMAPPING"">          <xs:complexType>            <xs:sequence>              <xs:element maxOccurs=""unbounded"" name=""FIELD"">                <xs:complexType>                  <xs:attribute name=""source"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""variable"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""name"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Try
            PrintMappingDataset.ReadXml([Global].Configuration.ConfigurationDataPath & "PrintMapping.xml")
        Catch ex As Exception
            ' A mapping file that is present but unreadable is reported, and no editor is opened.
            If File.Exists([Global].Configuration.ConfigurationDataPath & "PrintMapping.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' Creates the missing mapping file from the empty DataSet.
            PrintMappingDataset.WriteXml([Global].Configuration.ConfigurationDataPath & "PrintMapping.xml")
        End Try

        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        ' The editor takes the DataSet through PrintMappingDataset, with the path assigned just
        ' before it.
        AdminForm.PrintMappingDataset = PrintMappingDataset
        AdminForm.MdiParent = Me
        AdminForm.Show()

    End Sub

    ''' <summary>
    ''' Opens the print link editor over PrintLink.xml.
    ''' </summary>
    Private Sub ShowAdminForm_PrintLinks()
        Dim AdminForm As AdministrationPrintLink = New AdministrationPrintLink
        Dim PrintLinkDataset As DataSet = New DataSet

        ' PRINTLINK is one flat table whose columns name a layout, a mapping and a printer,
        ' together with copies, paper, margin, resolution, position and rotation settings. LAYOUT
        ' and MAPPING are plain strings, and this DataSet defines no relation to the layout or
        ' mapping files. SCALEHORIZONTAL and SCALEVERTICAL are optional, so rows from files
        ' without them hold DBNull there.
        PrintLinkDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""PRINTLINKS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""PRINTLINK"">          <xs:complexType>            <xs:sequence>              <xs:element name=""NAME"" type=""xs:string"" />              <xs:element name=""LAYOUT"" type=""xs:string"" />              <xs:element name=""MAPPING"" type=""xs:string"" />              <xs:element name=""PRINTER"" type=""xs:string"" />              <xs:element name=""COLOR"" type=""xs:boolean"" />              <xs:element name=""COPIES"" type=""xs:int"" />              <xs:element name=""PAPERNAME"" type=""xs:string"" />              <xs:element name=""MARGINS"" type=""xs:string"" />              <xs:element name=""RESOLUTION"" type=""xs:string"" />              <xs:element name=""PAPERHEIGHT"" type=""xs:decimal"" />              <xs:element name=""PAPERWIDTH"" type=""xs:decimal"" />              <xs:element name=""ROTATION"" type=""xs:int"" />              <xs:element name=""LANDSCAPE"" type=""xs:boolean"" />              <xs:element name=""PAPERFIT"" type=""xs:int"" />              <xs:element name=""XPOS"" type=""xs:decimal"" />              <xs:element name=""YPOS"" type=""xs:decimal"" />              <xs:element name=""SCALEHORIZONTAL"" type=""xs:boolean"" minOccurs=""0"" />              <xs:element name=""SCALEVERTICAL"" type=""xs:boolean"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Try
            PrintLinkDataset.ReadXml([Global].Configuration.ConfigurationDataPath & "PrintLink.xml")
        Catch ex As Exception
            ' An existing link file that fails to load, for instance with a non-numeric COPIES
            ' value, is reported and the method ends.
            If File.Exists([Global].Configuration.ConfigurationDataPath & "PrintLink.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' The missing link file is created, and the editor opens with no rows.
            PrintLinkDataset.WriteXml([Global].Configuration.ConfigurationDataPath & "PrintLink.xml")
        End Try

        AdminForm.DataPath = [Global].Configuration.ConfigurationDataPath
        ' The editor takes the DataSet through PrintLinkDataset.
        AdminForm.PrintLinkDataset = PrintLinkDataset
        AdminForm.MdiParent = Me
        AdminForm.Show()

    End Sub

    ''' <summary>
    ''' Opens the sister system list through SystemCollection, which takes the DataSet, the folder
    ''' and the file name in one DisplayForm call instead of separate properties.
    ''' </summary>
    Private Sub ShowAdminForm_SisterSystems()
        Dim ParentForm As SystemCollection = New SystemCollection
        ' Holding the file name once keeps the read, the existence check, the write and the
        ' DisplayForm call on the same file.
        Dim XMLFileName As String = "SisterSystem.xml"
        Dim SisterSystemDataset As DataSet = New DataSet
        ' SYSTEM rows hold display name, serial, host name, IP, listen port and system type as
        ' strings. GUID and Line are optional and may be DBNull, and Generation defaults to 1 when
        ' a row omits it.
        SisterSystemDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""SYSTEMS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""SYSTEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""GUID"" type=""xs:string"" />              <xs:element name=""SIQSerial"" type=""xs:string"" />              <xs:element name=""HostName"" type=""xs:string"" />              <xs:element name=""IP"" type=""xs:string"" />              <xs:element name=""ListenPort"" type=""xs:string"" />              <xs:element name=""SystemType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Line"" type=""xs:string"" />              <xs:element name=""Generation"" type=""xs:int"" default=""1"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Try
            SisterSystemDataset.ReadXml([Global].Configuration.ConfigurationDataPath & XMLFileName)
        Catch ex As Exception
            ' An existing sister system file that cannot be read is reported, and DisplayForm is
            ' never called.
            If File.Exists([Global].Configuration.ConfigurationDataPath & XMLFileName) Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' Creates an empty sister system file when none exists yet.
            SisterSystemDataset.WriteXml([Global].Configuration.ConfigurationDataPath & XMLFileName)
        End Try

        ' MdiParent is assigned before DisplayForm, so the form is already a child of this console
        ' when DisplayForm runs.
        ParentForm.MdiParent = Me
        ' The folder and file name are passed separately rather than as one joined path, together
        ' with the loaded DataSet.
        ParentForm.DisplayForm(SisterSystemDataset, [Global].Configuration.ConfigurationDataPath, XMLFileName)
    End Sub
#End Region

#End Region

End Class
