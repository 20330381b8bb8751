' Opens the console's administration editors, each as an MDI child of this form. Most entry points
' follow one pattern: build an empty DataSet from an inline XSD, fill it from the matching XML
' file in the configuration data path, write that file out when loading fails, then hand the data
' path and dataset to the editor and show it. The scanner editor is also wired so that accepting
' its data sends ScannerConfig.xml to every client, and that wiring is removed when the form
' closes. The print layout entry also patches loaded TEXT rows before showing, and the tree-based
' operations form takes only the path and a shared tag list.
Partial Public Class frmDataServConsole

#Region "Entry Point Menu"

    ''' <summary>
    ''' Loads ScannerConfig.xml into a schema-typed DataSet and opens the scanner editor on it. The
    ''' event wiring comes first, so the editor is tied to client distribution before it can raise
    ''' anything. When the file exists but cannot be read, the method returns without showing the
    ''' form.
    ''' </summary>
    Private Sub ShowAdminForm_ScanItems()
        Dim objForm As New AdministrationScannerConfiguration
        ' Each time the editor raises Scanner_Dataset_Accepted, the scanner file is sent again to
        ' all clients. The form's event now holds a delegate back to this console, and the close
        ' handler removes it.
        AddHandler objForm.Scanner_Dataset_Accepted, AddressOf SendScannerFileToAllClients
        ' The close handler detaches the accept subscription and disposes the form, so each opened
        ' scanner editor undoes its own wiring when it closes.
        AddHandler objForm.Closed, Sub(sender As Object, e As FormClosedEventArgs)
                                       RemoveScannerFormEventHandlers(sender, e)
                                   End Sub
        ' The DataSet starts with no tables; its tables and columns come only from the schema
        ' below, and its rows only from the file.
        Dim objClientConfiguration As New DataSet
        ' Each ScanItem element becomes a row of a ScanItem table whose simple child elements
        ' become columns, and the optional nested Validation element becomes a separate table
        ' related to ScanItem. Display defaults to an empty string and EarlyScan to false, so new
        ' rows created in the editor get those values instead of DBNull.
        Dim sSchemaString As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""SCANNERCONFIG"">" & _
             "    <xs:complexType>" & _
             "      <xs:sequence>" & _
             "        <xs:element maxOccurs=""unbounded"" name=""ScanItem"">" & _
             "          <xs:complexType>" & _
             "            <xs:sequence>" & _
             "              <xs:element name=""Name"" type=""xs:string"" />" & _
             "              <xs:element name=""Display"" default="""" type=""xs:string"" />" & _
             "              <xs:element name=""Type"" type=""xs:string"" />" & _
             "              <xs:element name=""SubstringType"" minOccurs=""0"" type=""xs:int""/>" & _
            "              <xs:element name=""BranchConditional"" minOccurs=""0"" type=""xs:string""/>" & _
             "              <xs:element name=""Source"" />" & _
             "              <xs:element name=""Start"" type=""xs:string"" />" & _
             "              <xs:element name=""Stop"" />" & _
             "              <xs:element name=""Length"" />" & _
             "              <xs:element name=""ShowManual"" type=""xs:boolean"" />" & _
             "              <xs:element name=""EarlyScan"" type=""xs:boolean"" default=""false"" />" & _
             "              <xs:element minOccurs=""0"" name=""Validation"">" & _
             "                <xs:complexType>" & _
             "                  <xs:sequence>" & _
             "                    <xs:element name=""Rule"" type=""xs:string"" />" & _
             "                    <xs:element name=""Action"" type=""xs:int"" />" & _
             "                  </xs:sequence>" & _
             "                </xs:complexType>" & _
             "              </xs:element>" & _
             "            </xs:sequence>" & _
             "          </xs:complexType>" & _
             "        </xs:element>" & _
             "      </xs:sequence>" & _
             "    </xs:complexType>" & _
             "  </xs:element>" & _
             "</xs:schema>"
        ' Loading the schema before the data fixes the table and column names and their types, so
        ' values in the file are converted to int or boolean as declared instead of being inferred
        ' as strings. A value that cannot be converted makes ReadXml throw, and that is handled
        ' like any other load failure below.
        objClientConfiguration.ReadXmlSchema(New IO.StringReader(sSchemaString))
        ' Any failure to load lands in the catch, whether the file is missing or the XML is
        ' malformed. The catch writes a new file only when none exists; an existing file that
        ' fails to load is left untouched and the editor is not opened.
        Try
            ' The file name is joined to ConfigurationDataPath by plain concatenation, so that
            ' path must already end with a directory separator. The same holds for every file
            ' opened in this region.
            objClientConfiguration.ReadXml([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml")
        Catch ex As Exception
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml") Then
                ' The exception text is the only feedback the user gets about the unreadable file.
                MsgBox(ex.Message)
                ' The editor was created and wired above but never shown, so it is disposed
                ' directly here instead of through its close handler.
                objForm.Dispose()
                Exit Sub
            End If
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objClientConfiguration.WriteXml([Global].Configuration.ConfigurationDataPath & "ScannerConfig.xml")
        End Try

        ' The editor gets the folder, and the path it later passes with its accept event is the
        ' one SendScannerFileToAllClients sends from.
        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        ' DataSet is a reference type, so the editor works on the very object loaded here, not on
        ' a copy.
        objForm.ScannerDataset = objClientConfiguration
        ' Setting MdiParent requires this console to be an MDI container. Show is non-modal, so
        ' this method returns at once while the editor stays open.
        objForm.MdiParent = Me
        objForm.Show()
    End Sub

    ''' <summary>
    ''' Handles the editor's accept event. The dataset argument is not used: what reaches the
    ''' clients is whatever ScannerConfig.xml holds in the folder sDataPath at the moment of the
    ''' call, so the file has to be written before the event is raised.
    ''' </summary>
    Private Sub SendScannerFileToAllClients(ByVal sender As Object, ByVal dsNew As DataSet, ByVal sDataPath As String)
        SendFileToAllClients(sDataPath, "ScannerConfig.xml")
    End Sub
    ''' <summary>
    ''' Runs when the scanner editor closes. RemoveHandler must name the same method used in the
    ''' AddHandler call in ShowAdminForm_ScanItems, or nothing is detached. DirectCast throws if
    ''' sender is not a scanner editor, so this handler belongs only on that form.
    ''' </summary>
    Private Sub RemoveScannerFormEventHandlers(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        RemoveHandler DirectCast(sender, AdministrationScannerConfiguration).Scanner_Dataset_Accepted, AddressOf SendScannerFileToAllClients
        ' The form is disposed as soon as it has closed and is not used again afterwards.
        CType(sender, Form).Dispose()
    End Sub

    ''' <summary>
    ''' Opens the tree-based manual operations editor. No DataSet is built here; the configuration
    ''' data path goes straight to the form's constructor.
    ''' </summary>
    Private Sub ShowAdminForm_TreeManualOperations()
        Dim objForm As New DataservComponents.Engine.ManualOperation.OperationsForm([Global].Configuration.ConfigurationDataPath)
        ' TagList is set through the type name, so it is a shared value seen by every
        ' OperationsForm instance. It is assigned after the constructor has run and before Show,
        ' and each opening overwrites it with the current AllDataservTaglist.
        DataservComponents.Engine.ManualOperation.OperationsForm.TagList = modMainProgram.AllDataservTaglist

        ' As with the other editors, the form becomes an MDI child and is shown without blocking.
        objForm.MdiParent = Me
        objForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the list-based manual operation editor on ManualOperation.xml, using the same
    ''' load-or-create steps as the other entry points.
    ''' </summary>
    Private Sub ShowAdminForm_ManualOperations()
        Dim objForm As New AdministrationManualOperation
        Dim objClientConfiguration As New DataSet
        ' SEQUENCE, OPERATION and the OPERATION children Table, ReadTag, ReadTagGroup, WriteTag,
        ' WriteTagGroup, OperationField, SpawnOperation and Prompt, with its Field, each become a
        ' table related to its parent, so the editor sees a set of linked tables. The xs:unique at
        ' the end spans literal line breaks inside the string. It selects every OPERATION under
        ' the root, so it becomes a unique constraint on the OPERATION table's Name column: two
        ' operations with the same Name cannot both be held, even in different sequences.
        Dim sSchemaString As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""SEQUENCEOFOPERATIONS"">" & _
             "    <xs:complexType>" & _
             "      <xs:sequence>" & _
             "        <xs:element maxOccurs=""unbounded"" name=""SEQUENCE"">" & _
             "          <xs:complexType>" & _
             "            <xs:sequence>" & _
             "              <xs:element minOccurs=""0"" name=""Name"" type=""xs:string"" />" & _
             "              <xs:element minOccurs=""0"" name=""EntryPoint"" type=""xs:string"" />" & _
             "              <xs:element name=""OPERATION"">" & _
             "                <xs:complexType>" & _
             "                  <xs:sequence>" & _
             "                    <xs:element name=""Name"" type=""xs:string"" />" & _
             "                    <xs:element name=""Type"" type=""xs:int"" />" & _
             "                    <xs:element name=""Display"" type=""xs:string"" />" & _
             "                    <xs:element name=""TriggerType"" type=""xs:int"" />" & _
             "                    <xs:element name=""Trigger"" type=""xs:string"" />" & _
             "                    <xs:element name=""TriggerValue"" type=""xs:string"" />" & _
             "                    <xs:element name=""SpecificScreen"" type=""xs:string"" default="""" />" & _
             "                    <xs:element minOccurs=""0"" name=""Table"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element minOccurs=""0"" name=""ReadTag"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element minOccurs=""0"" name=""ReadTagGroup"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element minOccurs=""0"" name=""WriteTag"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element name=""WriteTagGroup"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element maxOccurs=""unbounded"" name=""OperationField"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                          <xs:element name=""Display"" type=""xs:string"" />" & _
             "                          <xs:element name=""DataType"" type=""xs:string"" />" & _
             "                          <xs:element name=""LookupList"" type=""xs:string"" />" & _
             "                          <xs:element name=""Required"" type=""xs:boolean"" />" & _
             "                          <xs:element name=""Direction"" type=""xs:int"" />" & _
             "                          <xs:element name=""Source"" type=""xs:string"" />" & _
             "                          <xs:element name=""Destination"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""SpawnOperation"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Name"" type=""xs:string"" />" & _
             "                          <xs:element name=""TriggerType"" type=""xs:string"" />" & _
             "                          <xs:element name=""Trigger"" type=""xs:string"" />" & _
             "                          <xs:element name=""TriggerValue"" type=""xs:string"" />" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                    <xs:element minOccurs=""0"" name=""Prompt"">" & _
             "                      <xs:complexType>" & _
             "                        <xs:sequence>" & _
             "                          <xs:element name=""Display"" type=""xs:string"" />" & _
             "                          <xs:element name=""PromptType"" type=""xs:int"" />" & _
             "                          <xs:element name=""Field"">" & _
             "                            <xs:complexType>" & _
             "                              <xs:sequence>" & _
             "                                <xs:element name=""Name"" type=""xs:string"" />" & _
             "                                <xs:element name=""Display"" type=""xs:string"" />" & _
             "                                <xs:element name=""DataType"" type=""xs:string"" />" & _
             "                                <xs:element name=""Required"" type=""xs:boolean"" />" & _
             "                              </xs:sequence>" & _
             "                            </xs:complexType>" & _
             "                          </xs:element>" & _
             "                        </xs:sequence>" & _
             "                      </xs:complexType>" & _
             "                    </xs:element>" & _
             "                  </xs:sequence>" & _
             "                </xs:complexType>" & _
             "              </xs:element>" & _
             "            </xs:sequence>" & _
             "          </xs:complexType>" & _
             "        </xs:element>" & _
             "      </xs:sequence>" & _
             "    </xs:complexType> <xs:unique name=""Constraint2"">
              <xs:selector xpath="".//OPERATION"" />
              <xs:field xpath=""Name"" />
              </xs:unique>" & _
             "  </xs:element>" & _
             "</xs:schema>"
        ' Unlike the print layout entry, this schema load is not wrapped, so a schema that fails
        ' to parse raises out of this method before any file is touched.
        objClientConfiguration.ReadXmlSchema(New IO.StringReader(sSchemaString))
        Try
            ' Every exception from this read leads to the write in the catch. Unlike the scanner
            ' entry, there is no check for an existing file first.
            objClientConfiguration.ReadXml([Global].Configuration.ConfigurationDataPath & "ManualOperation.xml")
        Catch ex As Exception
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objClientConfiguration.WriteXml([Global].Configuration.ConfigurationDataPath & "ManualOperation.xml")
        End Try

        ' The editor receives the configuration folder and the dataset loaded above, the same
        ' handover every editor in this region gets.
        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        objForm.ManualOperationDataset = objClientConfiguration
        objForm.MdiParent = Me
        objForm.Show()
    End Sub
    ''' <summary>
    ''' Opens the stream sampling editor on StreamSampling.xml with the same load-or-create steps.
    ''' </summary>
    Private Sub ShowAdminForm_StreamSamplings()
        Dim objForm As New AdministrationStreamSample
        Dim objClientConfiguration As New DataSet
        ' SAMPLING rows carry their trigger, indexing and interval settings as typed columns.
        ' OUTPUTMAPPING becomes a child table linked to SAMPLING, so output names are stored as
        ' separate rows, not as a column of SAMPLING.
        Dim sSchemaString As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""STREAMSAMPLINGS"">" & _
             "    <xs:complexType>" & _
             "      <xs:sequence>" & _
             "        <xs:element name=""SAMPLING"">" & _
             "          <xs:complexType>" & _
             "            <xs:sequence>" & _
             "              <xs:element name=""Name"" type=""xs:string"" />" & _
             "              <xs:element name=""TriggerTag"" type=""xs:string"" />" & _
             "              <xs:element name=""TriggerValue"" type=""xs:string"" />" & _
             "              <xs:element name=""IndexingTag"" type=""xs:string"" />" & _
             "              <xs:element name=""SampleType"" type=""xs:int"" />" & _
             "              <xs:element name=""SampleInterval"" type=""xs:int"" />" & _
             "              <xs:element name=""OUTPUTMAPPING"">" & _
             "                <xs:complexType>" & _
             "                  <xs:sequence>" & _
             "                    <xs:element name=""Name"" type=""xs:string"" />" & _
             "                  </xs:sequence>" & _
             "                </xs:complexType>" & _
             "              </xs:element>" & _
             "            </xs:sequence>" & _
             "          </xs:complexType>" & _
             "        </xs:element>" & _
             "      </xs:sequence>" & _
             "    </xs:complexType>" & _
             "  </xs:element>" & _
             "</xs:schema>"
        objClientConfiguration.ReadXmlSchema(New IO.StringReader(sSchemaString))
        Try
            ' When the file is missing, the dataset still has no rows at this point, so the catch
            ' creates the file from an empty dataset.
            objClientConfiguration.ReadXml([Global].Configuration.ConfigurationDataPath & "StreamSampling.xml")
        Catch ex As Exception
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objClientConfiguration.WriteXml([Global].Configuration.ConfigurationDataPath & "StreamSampling.xml")
        End Try

        ' The dataset, possibly empty, is handed to the editor either way, so the editor always
        ' opens, even when there is no saved configuration yet.
        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        objForm.StreamSampleDataset = objClientConfiguration
        objForm.MdiParent = Me
        objForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the file template editor on FileTemplate.xml.
    ''' </summary>
    Private Sub ShowAdminForm_FileTemplates()
        Dim objForm As New AdministrationFileTemplate

        Dim objClientConfiguration As New DataSet
        ' Each FileTemplate element is one row. TemplateMapping and ChildTableMapping become child
        ' tables of FileTemplate, so each template owns its own field mappings and child table
        ' settings. WordOutputFormat, PrinterName, Printed, PrintConditional and DecimalPlaces are
        ' optional, so a file may leave them out, and those cells then load as DBNull.
        Dim sSchemaString As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
           "            <xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
           "               <xs:element name=""DATASERVFILETEMPLATES"">" & _
           "                 <xs:complexType>" & _
           "                   <xs:sequence>" & _
           "                     <xs:element name=""FileTemplate"">" & _
           "                       <xs:complexType>" & _
           "                         <xs:sequence>" & _
           "                           <xs:element name=""TemplateType"" type=""xs:int"" />" & _
           "                           <xs:element name=""TemplateFilePath"" type=""xs:string"" />" & _
           "                           <xs:element name=""Description"" type=""xs:string"" />" & _
           "                           <xs:element name=""TemplateDestinationPath"" type=""xs:string"" />" & _
           "                          <xs:element name=""ReadSchema"" type=""xs:boolean"" />" & _
           "                           <xs:element name=""WriteSchema"" type=""xs:boolean"" />" & _
           "                           <xs:element minOccurs=""0"" name=""WordOutputFormat"" type=""xs:int"" />" & _
           "                           <xs:element minOccurs=""0"" name=""PrinterName"" type=""xs:string"" />" & _
           "                           <xs:element minOccurs=""0"" name=""Printed"" type=""xs:boolean"" />" & _
           "                           <xs:element minOccurs=""0"" name=""PrintConditional"" type=""xs:string"" />" & _
           "                           <xs:element default=""0"" name=""AvailableAsUnitReport"" type=""xs:boolean"" />" & _
           "                           <xs:element name=""TemplateMapping"">" & _
           "                             <xs:complexType>" & _
           "                               <xs:sequence>" & _
           "                                 <xs:element name=""Source"" type=""xs:string"" />" & _
           "                                 <xs:element name=""DestinationIdentifier"" type=""xs:string"" />" & _
           "                                 <xs:element name=""DestinationIndex"" type=""xs:int"" />" & _
           "                                 <xs:element name=""Destination"" type=""xs:string"" />" & _
           "                                 <xs:element name=""SampleValue"" type=""xs:string"" />" & _
           "                                 <xs:element minOccurs=""0"" name=""DecimalPlaces"" type=""xs:int"" />" & _
           "                                 <xs:element default=""0"" name=""CanDisable"" type=""xs:boolean"" />" & _
           "                                 <xs:element default=""0"" name=""CanUserOverride"" type=""xs:boolean"" />" & _
           "                               </xs:sequence>" & _
           "                             </xs:complexType>" & _
           "                           </xs:element>" & _
           "                           <xs:element name=""ChildTableMapping"">" & _
           "                             <xs:complexType>" & _
           "                               <xs:sequence>" & _
           "                                 <xs:element name=""ChildTable"" type=""xs:string"" />" & _
           "                                 <xs:element name=""ChildTableLinkField"" type=""xs:string"" />" & _
           "                                 <xs:element name=""CircuitIDTag"" type=""xs:string"" />" & _
           "                                 <xs:element name=""GraphOptionsFile"" type=""xs:string"" />" & _
           "                                 <xs:element name=""OverrideHeight"" type=""xs:int"" />" & _
           "                                 <xs:element name=""OverrideWidth"" type=""xs:int"" />" & _
           "                                 <xs:element name=""ImageTitle"" type=""xs:string"" />" & _
           "                               </xs:sequence>" & _
           "                             </xs:complexType>" & _
           "                           </xs:element>" & _
           "                         </xs:sequence>" & _
           "                       </xs:complexType>" & _
           "                     </xs:element>" & _
           "                   </xs:sequence>" & _
           "                 </xs:complexType>" & _
           "               </xs:element>" & _
           "             </xs:schema>"
        objClientConfiguration.ReadXmlSchema(New IO.StringReader(sSchemaString))
        Try
            ' A non-numeric TemplateType or DestinationIndex, or a non-boolean ReadSchema, cannot
            ' be converted to its declared type and so counts as a failed load.
            objClientConfiguration.ReadXml([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml")
        Catch ex As Exception
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objClientConfiguration.WriteXml([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml")
        End Try

        ' From here on the steps match the other editors: folder, dataset, MDI parent, non-modal
        ' show.
        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        objForm.FileTemplates = objClientConfiguration
        objForm.MdiParent = Me
        objForm.Show()
    End Sub

    ''' <summary>
    ''' Opens the print layout editor on PrintLayout.xml. Unlike the other entry points, it catches
    ''' schema errors, patches loaded rows and guards the form's Show.
    ''' </summary>
    Private Sub ShowAdminForm_PrintLayouts()
        Dim objForm As New AdministrationPrintLayout
        Dim objLayout As New DataSet

        ' Everything inside a layout is stored as XML attributes, which the DataSet maps to
        ' columns just as it maps child elements. LAYOUT becomes a table with name, size, dpi,
        ' backcolor and revision columns, and TEXT, BARCODE, IMAGE, SHAPE and VARIABLE become
        ' child tables of LAYOUT. Only three attributes are optional: forcedheight on TEXT, type
        ' on VARIABLE with default Normal, and revision on LAYOUT with default 1.
        Dim sSchemaString = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""LAYOUTS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LAYOUT"">          <xs:complexType>            <xs:sequence>              <xs:element name=""TEXT"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""basetext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""fontsize"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""fontfamily"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""fontstyle"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""forcedheight"" type=""xs:int"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""BARCODE"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""basetext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""labeltext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""symbology"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""textforecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""textbackcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""textlocation"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""barheight"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""unitsize"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""fontsize"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""fontfamily"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""fontstyle"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""checkdigit"" type=""xs:boolean"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""IMAGE"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""height"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""width"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""sourcetype"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""source"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""SHAPE"">                <xs:complexType>                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""height"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""width"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""shapetype"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""lineweight"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""bordercolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""color"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""VARIABLE"">                <xs:complexType>                  <xs:attribute name=""name"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""sampletext"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""type"" type=""xs:string"" default=""Normal"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""name"" type=""xs:string"" use=""required"" />            <xs:attribute name=""height"" type=""xs:decimal"" use=""required"" />            <xs:attribute name=""width"" type=""xs:decimal"" use=""required"" />            <xs:attribute name=""dpi"" type=""xs:int"" use=""required"" />            <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />            <xs:attribute name=""revision"" type=""xs:string"" use=""optional"" default=""1"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"
        Try
            ' A schema error is shown in a message box but not rethrown, so the method goes on to
            ' read the file with whatever schema the DataSet then holds.
            objLayout.ReadXmlSchema(New IO.StringReader(sSchemaString))
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            ' Any failure here, as elsewhere, leads to the dataset being written to
            ' PrintLayout.xml in the catch.
            objLayout.ReadXml([Global].Configuration.ConfigurationDataPath & "PrintLayout.xml")
        Catch ex As Exception
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objLayout.WriteXml([Global].Configuration.ConfigurationDataPath & "PrintLayout.xml")
        End Try

        'Update this to be backward compatible with old records
        Dim blnWasUpdated As Boolean = False
        ' Files written before forcedheight existed have no such attribute, so their TEXT rows
        ' load with DBNull there. For example, a TEXT element carrying x, y, basetext and the
        ' other required attributes but no forcedheight enters this loop with DBNull and leaves it
        ' with 0, while one with forcedheight="12" keeps 12.
        Dim objRow As DataRow
        ' The TEXT table is looked up by name, so this relies on the schema having created it.
        ' With no TEXT rows the loop does nothing.
        For Each objRow In objLayout.Tables("TEXT").Rows
            If objRow.Item("forcedheight") Is System.DBNull.Value Then
                ' The change is made only in memory; nothing in this method writes PrintLayout.xml
                ' back, so the file on disk still lacks the attribute.
                objRow.Item("forcedheight") = 0
                blnWasUpdated = True
            End If
        Next


        ' The patched dataset, not the raw file contents, is what the layout editor starts from.
        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        objForm.LayoutDataset = objLayout
        objForm.MdiParent = Me
        ' Show raises the Load event of a new form, so errors from the editor's own setup surface
        ' here and are reported instead of leaving this method.
        Try
            objForm.Show()
        Catch ex As Exception
            ' The message shows both the exception text and its stack trace, so the failing spot
            ' inside the layout form can be found from the dialog alone.
            MsgBox("An error was thrown by the Print Layout Form: '" & ex.Message & "'" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "Fatal Error")
        End Try

    End Sub
    ''' <summary>
    ''' Opens the print mapping editor on PrintMapping.xml.
    ''' </summary>
    Private Sub ShowAdminForm_PrintMappings()
        Dim objForm As New AdministrationPrintMapping
        Dim objMapping As New DataSet

        ' Each PRINTMAPPING row carries its name as an attribute. Its FIELD children become a
        ' child table whose rows each pair a source with a variable name, one row per mapped
        ' variable.
        Dim sSchemaString As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                        "  <xs:element name=""PRINTMAPPINGS"">" & _
                        "    <xs:complexType>" & _
                        "      <xs:sequence>" & _
                        "        <xs:element name=""PRINTMAPPING"">" & _
                        "          <xs:complexType>" & _
                        "            <xs:sequence>" & _
                        "              <xs:element maxOccurs=""unbounded"" name=""FIELD"">" & _
                        "                <xs:complexType>" & _
                        "                  <xs:attribute name=""source"" type=""xs:string"" use=""required"" />" & _
                        "                  <xs:attribute name=""variable"" type=""xs:string"" use=""required"" />" & _
                        "                </xs:complexType>" & _
                        "              </xs:element>" & _
                        "            </xs:sequence>" & _
                        "            <xs:attribute name=""name"" type=""xs:string"" use=""required"" />" & _
                        "          </xs:complexType>" & _
                        "        </xs:element>" & _
                        "      </xs:sequence>" & _
                        "    </xs:complexType>" & _
                        "  </xs:element>" & _
                        "</xs:schema>"
        objMapping.ReadXmlSchema(New IO.StringReader(sSchemaString))
        Try
            ' Any load failure ends in the write below, as in the other unguarded entry points.
            objMapping.ReadXml([Global].Configuration.ConfigurationDataPath & "PrintMapping.xml")
        Catch ex As Exception
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objMapping.WriteXml([Global].Configuration.ConfigurationDataPath & "PrintMapping.xml")
        End Try

        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        objForm.PrintMappingDataset = objMapping
        objForm.MdiParent = Me
        objForm.Show()
    End Sub
    ''' <summary>
    ''' Opens the print link editor on PrintLink.xml.
    ''' </summary>
    Private Sub ShowAdminForm_PrintLinks()
        Dim objForm As New AdministrationPrintLink
        Dim objLink As New DataSet


        ' Each PRINTLINK is a single flat row with no child tables. LAYOUT and MAPPING are plain
        ' strings, and nothing in this method checks them against entries in PrintLayout.xml or
        ' PrintMapping.xml. SCALEHORIZONTAL and SCALEVERTICAL are optional, so files without them
        ' load those cells as DBNull, and no patching pass like the one for layouts is done here.
        Dim sSchemaString As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                   "  <xs:element name=""PRINTLINKS"">" & _
                   "    <xs:complexType>" & _
                   "      <xs:sequence>" & _
                   "        <xs:element name=""PRINTLINK"">" & _
                   "          <xs:complexType>" & _
                   "            <xs:sequence>" & _
                   "              <xs:element name=""NAME"" type=""xs:string"" />" & _
                   "              <xs:element name=""LAYOUT"" type=""xs:string"" />" & _
                   "              <xs:element name=""MAPPING"" type=""xs:string"" />" & _
                   "              <xs:element name=""PRINTER"" type=""xs:string"" />" & _
                   "              <xs:element name=""COLOR"" type=""xs:boolean"" />" & _
                   "              <xs:element name=""COPIES"" type=""xs:int"" />" & _
                   "              <xs:element name=""PAPERNAME"" type=""xs:string"" />" & _
                   "              <xs:element name=""MARGINS"" type=""xs:string"" />" & _
                   "              <xs:element name=""RESOLUTION"" type=""xs:string"" />" & _
                   "              <xs:element name=""PAPERHEIGHT"" type=""xs:decimal"" />" & _
                   "              <xs:element name=""PAPERWIDTH"" type=""xs:decimal"" />" & _
                   "              <xs:element name=""ROTATION"" type=""xs:int"" />" & _
                   "              <xs:element name=""LANDSCAPE"" type=""xs:boolean"" />" & _
                   "              <xs:element name=""PAPERFIT"" type=""xs:int"" />" & _
                   "              <xs:element name=""XPOS"" type=""xs:decimal"" />" & _
                   "              <xs:element name=""YPOS"" type=""xs:decimal"" />" & _
                   "              <xs:element name=""SCALEHORIZONTAL"" type=""xs:boolean"" minOccurs=""0"" />" & _
                   "              <xs:element name=""SCALEVERTICAL"" type=""xs:boolean"" minOccurs=""0"" />" & _
                   "            </xs:sequence>" & _
                   "          </xs:complexType>" & _
                   "        </xs:element>" & _
                   "      </xs:sequence>" & _
                   "    </xs:complexType>" & _
                   "  </xs:element>" & _
                   "</xs:schema>"

        ' The schema is loaded outside any Try, so a parse error here leaves the method before the
        ' file is read.
        objLink.ReadXmlSchema(New IO.StringReader(sSchemaString))


        Try
            ' PAPERHEIGHT, PAPERWIDTH, XPOS and YPOS are read as decimals, so a value that is not
            ' a valid number there causes a failed load.
            objLink.ReadXml([Global].Configuration.ConfigurationDataPath & "PrintLink.xml")
        Catch ex As Exception
            'this will pick up if the xml file does not exist or it is not valid, for now we will just write out a schema
            objLink.WriteXml([Global].Configuration.ConfigurationDataPath & "PrintLink.xml")
        End Try

        ' The link editor gets the same handover as the others: the configuration folder, the
        ' dataset loaded above, this console as MDI parent, and a non-modal Show.
        objForm.DataPath = [Global].Configuration.ConfigurationDataPath
        objForm.PrintLinkDataset = objLink
        objForm.MdiParent = Me
        objForm.Show()
    End Sub


#End Region


End Class
