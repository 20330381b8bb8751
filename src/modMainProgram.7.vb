' Loads the program's XML configuration files into module-level collections and carries out
' scheduled task actions. Each Load method parses a fixed inline XSD into a fresh DataSet. It then
' reads the matching file under the configuration data path, or writes an empty one if the file is
' absent. Each resulting row is wrapped in a domain object and added to a collection exposed
' through the AllBeltador properties. LoadScheduledTasks attaches ExecuteScheduledTask to
' event-triggered tasks, and that handler performs the tag write, command line, table copy or file
' copy prepared at load. LoadKeyComponents needs AllBeltadorRecipes filled first, because it
' copies each master recipe's models to the recipes that name it.
Imports System.IO
Imports System.Threading
Imports AlveZa.Components.Acquisition
Imports AlveZa.Components.OperatorInterface
Imports AlveZa.Components.Parsing
Imports AlveZa.Components.Tags

Imports AlveZa.Utilities
Imports DataservData

Partial Public Module modMainProgram
  ''' <summary>
  ''' Read-only alias: each of these properties returns the matching AllDataserv member as is, so
  ''' callers can use either name.
  ''' </summary>
  Public ReadOnly Property AllBeltadorTables As DataservData.TableCollection
      Get
          Return AllDataservTables
      End Get
  End Property

  Public ReadOnly Property AllBeltadorScheduledTasks As DataservScheduledTasks.ScheduledTaskCollection
      Get
          Return AllDataservScheduledTasks
      End Get
  End Property
  Public ReadOnly Property AllBeltadorFileTemplates As DataservFileTemplate.FileTemplateCollection
      Get
          Return AllDataservFileTemplates
      End Get
  End Property
  Public ReadOnly Property AllBeltadorAutoStarts As DataservCycle.AutoStartCollection
      Get
          Return AllDataservAutoStarts
      End Get
  End Property
  Public ReadOnly Property AllBeltadorTableAnnotations As DataservData.TableAnnotationCollection
      Get
          Return AllDataservTableAnnotations
      End Get
  End Property
  Public ReadOnly Property AllBeltadorRecipes As DataservCycle.RecipeCollection
      Get
          Return AllDataservRecipes
      End Get
  End Property
  ''' <summary>
  ''' The only settable alias; assigning it replaces the backing AllDataservKeyComponentModels,
  ''' which LoadKeyComponents does on every call.
  ''' </summary>
  Public Property AllBeltadorKeyComponentModels As ObjectModel.ObservableCollection(Of DataservKeyComponent.KeyComponentModel)
      Get
          Return AllDataservKeyComponentModels
      End Get
      Set(value As ObjectModel.ObservableCollection(Of DataservKeyComponent.KeyComponentModel))
          AllDataservKeyComponentModels = value
      End Set
  End Property

  ''' <summary>
  ''' Fills AllBeltadorTableAnnotations with one TableAnnotation per ANNOTATION element in the table
  ''' annotations file.
  ''' </summary>
  Private Sub LoadTableAnnotations()

    With New DataSet()
      ' Loading the schema before the data fixes the layout, so ReadXml fills an ANNOTATION table
      ' with twelve string columns; every column except Name declares an empty-string default,
      ' used when the element is absent from a row.
      .ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TABLEANNOTATIONS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""ANNOTATION"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" default="""" />              <xs:element name=""SourceTable"" type=""xs:string"" default="""" />              <xs:element name=""SourceLookupField"" type=""xs:string"" default="""" />              <xs:element name=""SourceSortField"" type=""xs:string"" default="""" />              <xs:element name=""AnnotationTable"" type=""xs:string"" default="""" />              <xs:element name=""AnnotationField"" type=""xs:string"" default="""" />              <xs:element name=""AnnotationLookupField"" type=""xs:string"" default="""" />              <xs:element name=""AnnotationSortField"" type=""xs:string"" default="""" />              <xs:element name=""AnnotationSourceTableField"" type=""xs:string"" default="""" />              <xs:element name=""AnnotationNameField"" type=""xs:string"" default="""" />              <xs:element name=""SourceDisplayColumns"" type=""xs:string"" default="""" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

      ' Path.Combine adds a separator when the configuration path lacks one; the other loaders
      ' join the file name by plain concatenation instead.
      Dim fileName As String = Path.Combine([Global].Configuration.ConfigurationDataPath, Files.TABLEANNOTATIONS)
      ' A missing file is created from the empty DataSet and then read straight back, so a first
      ' run ends with no annotations rather than an error.
      If Not IO.File.Exists(fileName) Then .WriteXml(fileName)

      .ReadXml(fileName)
      For Each dr As DataRow In .Tables("ANNOTATION").Rows
        ' AllBeltadorTableAnnotations must already exist, because this only adds to it. The same
        ' holds for the other collections filled by the Load methods.
        AllBeltadorTableAnnotations.Add(New TableAnnotation(dr))
      Next
    End With

  End Sub

  ''' <summary>
  ''' Same flow as LoadTableAnnotations, but the file name is concatenated onto
  ''' ConfigurationDataPath, so that path must already end with a directory separator.
  ''' </summary>
  Private Sub LoadAutoStarts()
    With New DataSet()
      ' The nested WRITEBACK and repeated SCANITEMSOURCETAG elements become child tables linked to
      ' AUTOSTARTSOURCE through generated id columns; only the AUTOSTARTSOURCE rows are iterated
      ' here, and each is handed to an AutoStart.
      .ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""BELTADORAUTOSTART"">    <xs:complexType>      <xs:sequence>        <xs:element name=""AUTOSTARTSOURCE"">          <xs:complexType>            <xs:sequence>              <xs:element name=""NAME"" type=""xs:string"" />              <xs:element name=""EVALUATIONTAG"" type=""xs:string"" />              <xs:element name=""EVALUATIONVALUE"" type=""xs:string"" />              <xs:element name=""TRIGGERTAG"" type=""xs:string"" />              <xs:element name=""TRIGGERVALUE"" type=""xs:string"" />              <xs:element name=""WRITEBACK"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""WRITEBACKTAG"" type=""xs:string"" />                    <xs:element name=""WRITEBACKVALUE"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""SCANITEMASSIGNMENT"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""SCANITEMSOURCETAG"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SCANITEM"" type=""xs:string"" />                    <xs:element name=""SOURCETAG"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

      If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "AutoStart.xml") Then
        Try
          ' A read failure propagates to the caller before the loop runs, so nothing is added from
          ' a file that cannot be read.
          .ReadXml([Global].Configuration.ConfigurationDataPath & "AutoStart.xml")
        Catch ex As Exception
          Throw
        End Try
      Else
        ' After the empty file is written, the loop below finds no rows and adds nothing.
        .WriteXml([Global].Configuration.ConfigurationDataPath & "AutoStart.xml")
      End If

      ' Load Auto-Start sources from AutoStart XML file
      For Each dr As DataRow In .Tables("AUTOSTARTSOURCE").Rows
        AllBeltadorAutoStarts.Add(New BeltadorCycle.AutoStart(dr))
      Next
    End With

  End Sub

  ''' <summary>
  ''' Each FileTemplate row is passed to the FileTemplate constructor; its TemplateMapping and
  ''' ChildTableMapping child rows remain reachable from it through the DataSet relations.
  ''' </summary>
  Private Sub LoadFileTemplates()
    With New DataSet()
      ' The xs:int and xs:boolean columns make ReadXml convert the text, so a non-numeric value
      ' fails the whole read. The minOccurs 0 elements may be absent and then hold DBNull, while
      ' AvailableAsUnitReport and the two Can flags default to false.
      .ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>            <xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">               <xs:element name=""BELTADORFILETEMPLATES"">                 <xs:complexType>                   <xs:sequence>                     <xs:element name=""FileTemplate"">                       <xs:complexType>                         <xs:sequence>                           <xs:element name=""TemplateType"" type=""xs:int"" />                           <xs:element name=""TemplateFilePath"" type=""xs:string"" />                           <xs:element name=""Description"" type=""xs:string"" />                           <xs:element name=""TemplateDestinationPath"" type=""xs:string"" />                          <xs:element name=""ReadSchema"" type=""xs:boolean"" />                           <xs:element name=""WriteSchema"" type=""xs:boolean"" />                           <xs:element minOccurs=""0"" name=""WordOutputFormat"" type=""xs:int"" />                           <xs:element minOccurs=""0"" name=""PrinterName"" type=""xs:string"" />                           <xs:element minOccurs=""0"" name=""Printed"" type=""xs:boolean"" />                           <xs:element minOccurs=""0"" name=""PrintConditional"" type=""xs:string"" />                           <xs:element default=""0"" name=""AvailableAsUnitReport"" type=""xs:boolean"" />                           <xs:element name=""TemplateMapping"">                             <xs:complexType>                               <xs:sequence>                                 <xs:element name=""Source"" type=""xs:string"" />                                 <xs:element name=""DestinationIdentifier"" type=""xs:string"" />                                 <xs:element name=""DestinationIndex"" type=""xs:int"" />                                 <xs:element name=""Destination"" type=""xs:string"" />                                 <xs:element name=""SampleValue"" type=""xs:string"" />                                 <xs:element minOccurs=""0"" name=""DecimalPlaces"" type=""xs:int"" />                                 <xs:element default=""0"" name=""CanDisable"" type=""xs:boolean"" />                                 <xs:element default=""0"" name=""CanUserOverride"" type=""xs:boolean"" />                               </xs:sequence>                             </xs:complexType>                           </xs:element>                           <xs:element name=""ChildTableMapping"">                             <xs:complexType>                               <xs:sequence>                                 <xs:element name=""ChildTable"" type=""xs:string"" />                                 <xs:element name=""ChildTableLinkField"" type=""xs:string"" />                                 <xs:element name=""CircuitIDTag"" type=""xs:string"" />                                 <xs:element name=""GraphOptionsFile"" type=""xs:string"" />                                 <xs:element name=""OverrideHeight"" type=""xs:int"" />                                 <xs:element name=""OverrideWidth"" type=""xs:int"" />                                 <xs:element name=""ImageTitle"" type=""xs:string"" />                               </xs:sequence>                             </xs:complexType>                           </xs:element>                         </xs:sequence>                       </xs:complexType>                     </xs:element>                   </xs:sequence>                 </xs:complexType>               </xs:element>             </xs:schema>"))

      If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml") Then
        Try
          .ReadXml([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml")
        Catch ex As Exception
          Throw
        End Try
      Else
        .WriteXml([Global].Configuration.ConfigurationDataPath & "FileTemplate.xml")
      End If

      For Each dr As DataRow In .Tables("FileTemplate").Rows
        AllBeltadorFileTemplates.Add(New BeltadorFileTemplate.FileTemplate(dr))
      Next
    End With
  End Sub

  ''' <summary>
  ''' Unlike the other loaders, tasks come only from an existing file; each one is built, given its
  ''' action-specific child data, added to AllBeltadorScheduledTasks and started, in that order.
  ''' </summary>
  Private Sub LoadScheduledTasks()
    With New DataSet
      ' Each nested element (PLCWriteTag, ManualFunction, FileCopy, TableCopy,
      ' TableMappingCriterion, CommandLine) becomes a child table carrying its parent's generated
      ' id, such as Task_Id or TableCopy_Id, and the Select filters below match on those ids.
      .ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""BELTADORSCHEDULEDTASKS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Task"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Mode"" type=""xs:int"" />              <xs:element name=""RepeatingMode"" type=""xs:int"" />              <xs:element name=""DayOfWeek"" type=""xs:int"" />              <xs:element name=""Action"" type=""xs:int"" />              <xs:element name=""TriggerType"" type=""xs:int"" />              <xs:element name=""PLCWriteTag"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Tag"" type=""xs:string"" />                    <xs:element name=""PLCWriteValueSource"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""ManualFunction"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""FunctionName"" type=""xs:string"" />                    <xs:element name=""ManualFunctionParameter"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""ManualFunctionValueSource"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""FileCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceType"" type=""xs:int"" />                    <xs:element name=""SourcePath"" type=""xs:string"" />                    <xs:element name=""DestinationType"" type=""xs:int"" />                    <xs:element name=""DestinationPath"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""TableCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceTable"" type=""xs:string"" />                    <xs:element name=""DestinationTable"" type=""xs:string"" />                    <xs:element name=""TableMappingCriterion"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""FieldName"" type=""xs:string"" />                          <xs:element name=""CriterionType"" type=""xs:int"" />                          <xs:element name=""Operand1"" type=""xs:string"" />                          <xs:element name=""Operand2"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""CommandLine"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""CommandText"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
      Dim filePath As String = [Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml"
      If IO.File.Exists(filePath) Then
        .ReadXml(filePath)

        For Each drTask As DataRow In .Tables("Task").Rows
          Dim task As New BeltadorScheduledTasks.ScheduledTask(drTask)
          ' The handler is attached before Start, so a firing raised right after Start already
          ' reaches ExecuteScheduledTask; tasks with any other trigger mode get no handler here.
          If task.TriggerMode = BeltadorScheduledTasks.ScheduledTask.TriggerType.RaisedEvent Then AddHandler task.ScheduledTaskFired, AddressOf ExecuteScheduledTask
          ' Only PLCWrite, ExecuteCommandLine and TableCopy read extra rows here; any other action
          ' gets only what the ScheduledTask constructor takes from its own row.
          Select Case task.Action
            Case BeltadorScheduledTasks.ScheduledTask.ActionType.PLCWrite
              ' drTask.Table.DataSet is the DataSet just read, so this picks the PLCWriteTag rows
              ' belonging to this task; for example, a task with Task_Id 3 gets every row matched
              ' by the filter Task_Id=3.
              For Each drWriteValue As DataRow In drTask.Table.DataSet.Tables("PLCWriteTag").Select("Task_Id=" & drTask("Task_Id"))
                Dim t As Object = AlveZa.RegularExpression.Parse(CStr(drWriteValue("Tag")), Nothing)
                Dim TagForWrite As Components.Tags.Tag = AlveZa.Global.Functions.Clone(t)
                ' The Tag text is parsed and passed through Clone before it is stored, while
                ' PLCWriteValueSource is kept as raw text and parsed only when the task fires.
                task.WriteTags.Add(New BeltadorScheduledTasks.WriteTag(drWriteValue("PLCWriteValueSource"), AlveZa.Global.Functions.Clone(AlveZa.RegularExpression.Parse(CStr(drWriteValue("Tag")), Nothing))))
              Next
            Case BeltadorScheduledTasks.ScheduledTask.ActionType.ExecuteCommandLine
              For Each drCmd As DataRow In drTask.Table.DataSet.Tables("CommandLine").Select("Task_Id=" & drTask("Task_Id"))
                ' Each CommandLine row adds one command; several rows give several commands, each
                ' run in its own cmd process when the task fires.
                task.CommandLines.Add(drCmd("CommandText"))
              Next
            Case BeltadorScheduledTasks.ScheduledTask.ActionType.TableCopy
              Dim TableCopyRows() As DataRow = drTask.Table.DataSet.Tables("TableCopy").Select("Task_Id=" & drTask("Task_Id"))
              ' The mapping is set only when exactly one TableCopy row belongs to the task; zero
              ' or several rows leave TableMapping as the constructor left it.
              If TableCopyRows.Count = 1 Then
                ' Criterion rows hang under the TableCopy row rather than the task, so they are
                ' found by the TableCopy row's own generated id.
                Dim TableMappingRows() As DataRow = drTask.Table.DataSet.Tables("TableMappingCriterion").Select("TableCopy_ID=" & TableCopyRows(0)("TableCopy_ID"))
                task.TableMapping = New BeltadorScheduledTasks.TableMapping(CStr(TableCopyRows(0)("SourceTable")), CStr(TableCopyRows(0)("DestinationTable")), TableMappingRows)
              End If
          End Select
          AllBeltadorScheduledTasks.Add(task)
          task.Start()

        Next
      Else
        ' With no file, an empty one is written and no tasks are created or started.
        .WriteXml(filePath)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Handles ScheduledTaskFired for raised-event tasks; the sender is the task, and its Action
  ''' decides which of the data prepared by LoadScheduledTasks is used.
  ''' </summary>
  Private Sub ExecuteScheduledTask(sender As Object, e As EventArgs)
    Dim task As BeltadorScheduledTasks.ScheduledTask = CType(sender, BeltadorScheduledTasks.ScheduledTask)
    Select Case task.Action
      Case BeltadorScheduledTasks.ScheduledTask.ActionType.FileCopy
        ' Copies by pushing the task's file source to its file destination.
        Dim success As Boolean = task.FileDestination.Push(task.FileSource)
      Case BeltadorScheduledTasks.ScheduledTask.ActionType.PLCWrite
        For Each wTag As BeltadorScheduledTasks.WriteTag In task.WriteTags
          Try
            ' The value is set on the object returned by Clone rather than on wTag.Tag itself.
            Dim WriteTag As Components.Tags.Tag = CType(AlveZa.Global.Functions.Clone(wTag.Tag), Components.Tags.Tag)
            ' The value source is parsed at fire time, so a source that refers to a tag picks up
            ' that tag's value as it is at this moment.
            Dim ValueSrc As Object = AlveZa.RegularExpression.Parse(wTag.ValueSource, Nothing)
            ' When the source resolves to a tag, its Value is written; otherwise the parsed result
            ' itself is written.
            If TypeOf ValueSrc Is Components.Tags.Tag Then
              WriteTag.Value = CType(ValueSrc, Components.Tags.Tag).Value
            Else
              WriteTag.Value = ValueSrc
            End If
            WriteSpecificTag(WriteTag)
          Catch ex As Exception
            ' A failure on one tag is logged at Info level and the loop continues with the next
            ' tag, so one bad tag does not stop the rest from being written.
            AllBeltadorLog.AddLogItem("Failed to write tag from scheduled task.", LogItem.DataservEvents.PLCWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
          End Try
        Next
      Case BeltadorScheduledTasks.ScheduledTask.ActionType.ExecuteCommandLine
        For Each s As String In task.CommandLines
          ' Each command is queued on the thread pool, so commands run concurrently and this
          ' handler returns without waiting for them; the output RunCmd returns is not kept.
          ThreadPool.QueueUserWorkItem(Sub() RunCmd(s))
        Next
      Case BeltadorScheduledTasks.ScheduledTask.ActionType.TableCopy

        ' Both tables are looked up by name in AllBeltadorTables, so the names stored in the
        ' mapping must match registered tables.
        Dim SourceTable As DataservData.Table = AllBeltadorTables(task.TableMapping.SourceTable)
        Dim DestinationTable As DataservData.Table = AllBeltadorTables(task.TableMapping.DestinationTable)
        ' Criteria are resolved against the destination table's fields. An empty criteria set
        ' comes back as Nothing, which selects the unfiltered GetData call.
        Dim MappingCriteria As CriterionCollection = BuildMappingCriterion(task.TableMapping.TableMappingCriteria, DestinationTable)
        Dim SourceDataTable As DataTable
        ' Either way, the source rows come back sorted ascending by the source table's first
        ' field, so that table needs at least one field.
        If MappingCriteria Is Nothing Then SourceDataTable = SourceTable.Database.GetData(SourceTable, SourceTable.Fields(0).Name, ComponentModel.ListSortDirection.Ascending) Else SourceDataTable = SourceTable.Database.GetData(SourceTable, MappingCriteria, SourceTable.Fields(0).Name, ComponentModel.ListSortDirection.Ascending)
        Select Case DestinationTable.StorageType
          Case DataservData.Table.DataStoreType.XML
            With New DataSet
              ' For an XML destination, the connection string after ParseInserts is used as the
              ' file path, and the file is read and written together with its schema.
              .ReadXml(RegularExpression.ParseInserts(DestinationTable.ConnectionString), XmlReadMode.ReadSchema)
              ' The destination table is cleared before the import, so a copy replaces its
              ' contents rather than appending; for example, 10 old rows and 4 source rows leave 4
              ' rows.
              .Tables(DestinationTable.DatabaseName).Clear()
              For Each dr As DataRow In SourceDataTable.Rows
                ' ImportRow copies values by column name into the destination table's schema and
                ' keeps each row's state.
                .Tables(DestinationTable.DatabaseName).ImportRow(dr)
              Next
              .WriteXml(RegularExpression.ParseInserts(DestinationTable.ConnectionString), XmlWriteMode.WriteSchema)
            End With
          Case Else
            ' Any other storage type throws out of the event handler to whatever raised
            ' ScheduledTaskFired.
            Throw New NotImplementedException("Only XML Table Mapping Destinations are currently supported")
        End Select

    End Select

  End Sub

  ''' <summary>
  ''' Turns TableMappingCriterion rows into a CriterionCollection, looking up each FieldName among
  ''' the fields of the registered table that has t's name.
  ''' </summary>
  Private Function BuildMappingCriterion(drCriteria() As DataRow, t As Table) As CriterionCollection

    ' Zero rows give Nothing rather than an empty collection; ExecuteScheduledTask tests for
    ' Nothing to skip filtering.
    If drCriteria.Length = 0 Then Return Nothing

    Dim lTableMappingCriterion As New CriterionCollection

    For Each drCriterion As DataRow In drCriteria
      ' CriterionType is read as an integer and cast to Criterion.CompareType, and both operands
      ' are passed as read from the XML; for example, two criterion rows yield two Criterion
      ' objects in row order.
      Dim c As New Criterion(AllBeltadorTables(t.Name).Fields(drCriterion.Item("FieldName")), CType(drCriterion.Item("CriterionType"), Criterion.CompareType), drCriterion.Item("Operand1"), drCriterion.Item("Operand2"))
      lTableMappingCriterion.Add(c)
    Next

    Return lTableMappingCriterion
  End Function

  ''' <summary>
  ''' Runs the given lines through a single hidden cmd process fed on standard input and returns
  ''' everything it wrote to standard output; standard error is not captured.
  ''' </summary>
  Private Function RunCmd(ParamArray commands() As String) As String
    Dim ReturnValue As String = String.Empty
    Dim psi As New ProcessStartInfo("cmd")
    psi.UseShellExecute = False
    ' Redirection requires UseShellExecute to be off; it is what lets the commands be written in
    ' and the output read back.
    psi.RedirectStandardInput = True
    psi.RedirectStandardOutput = True
    psi.CreateNoWindow = True
    Using p As Process = Process.Start(psi)
      Dim sin As StreamWriter = p.StandardInput
      Dim sout As StreamReader = p.StandardOutput
      For Each cmd As String In commands
        sin.WriteLine(cmd)
      Next
      ' Closing standard input ends cmd's input so it exits after the last command; without this,
      ' cmd would keep waiting for input and ReadToEnd would never return.
      sin.Close()
      ' ReadToEnd blocks until cmd closes its output stream, so RunCmd returns only after that
      ' point.
      ReturnValue = sout.ReadToEnd()
    End Using
    Return ReturnValue
  End Function

  ''' <summary>
  ''' Replaces AllBeltadorKeyComponentModels on every call. AllBeltadorRecipes must already be
  ''' loaded, because reconciling reads each recipe's KeyComponentMaster.
  ''' </summary>
  Public Sub LoadKeyComponents()

    Dim dsKeyComponents As New DataSet()
    dsKeyComponents.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""BELTADORKEYCOMPONENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""COMPONENT"">          <xs:complexType>            <xs:sequence>              <xs:element name=""NAME"" type=""xs:string"" />              <xs:element name=""DISPLAY"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""PARTNUMBER"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""NUMBER"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>        <xs:element maxOccurs=""unbounded"" name=""MODEL"">          <xs:complexType>            <xs:sequence>              <xs:element name=""RECIPE"" type=""xs:string"" />              <xs:element name=""MODELNUMBER"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""KEYCOMPONENT"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""NAME"" type=""xs:string"" />                    <xs:element maxOccurs=""unbounded"" name=""VALIDVALUE"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""PARTNUMBER"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

    ' The collection is replaced before the file check, so a missing file leaves it empty and a
    ' repeat call discards earlier models.
    AllBeltadorKeyComponentModels = New ObjectModel.ObservableCollection(Of BeltadorKeyComponent.KeyComponentModel)

    If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "KeyComponent.xml") Then

      dsKeyComponents.ReadXml([Global].Configuration.ConfigurationDataPath & "KeyComponent.xml")

      ' Reconciling runs before models are built, so the master copies are included in
      ' AllBeltadorKeyComponentModels.
      ReconcileKeyComponentMasters(dsKeyComponents)

      ' One KeyComponentModel is built per MODEL row after reconciling; for example, a master with
      ' 2 models named by 3 recipes yields 2 + 6 = 8 models.
      For i As Integer = 0 To dsKeyComponents.Tables("MODEL").Rows.Count - 1
        AllBeltadorKeyComponentModels.Add(New BeltadorKeyComponent.KeyComponentModel(dsKeyComponents.Tables("MODEL").Rows(i)))
      Next

    Else
      ' A new empty file is written, and with no data no models are built.
      dsKeyComponents.WriteXml([Global].Configuration.ConfigurationDataPath & "KeyComponent.xml")
    End If

  End Sub

  ''' <summary>
  ''' For every recipe with a KeyComponentMaster, copies each MODEL row recorded under that master
  ''' name, with its KEYCOMPONENT and VALIDVALUE children, under the recipe's own name. The copies
  ''' exist only in this DataSet, since nothing here writes back to KeyComponent.xml.
  ''' </summary>
  Private Sub ReconcileKeyComponentMasters(ByRef dsKeyComponents As DataSet)

    For Each r As BeltadorCycle.Recipe In AllBeltadorRecipes
      ' In Visual Basic, comparing with "" also treats Nothing as empty, so recipes without a
      ' master are skipped.
      If r.KeyComponentMaster = "" Then Continue For
      ' Single quotes are doubled for the filter expression, so a master named A'1 is matched by
      ' RECIPE='A''1'. Matches are gathered before copies are added, but a later recipe whose
      ' master was filled earlier in this loop also copies those added rows, so recipe order can
      ' change the result.
      Dim dr1() As DataRow = dsKeyComponents.Tables("MODEL").Select("RECIPE='" & r.KeyComponentMaster.Replace("'", "''") & "'")
      For Each dr1R As DataRow In dr1
        Dim drNewModel As DataRow = dsKeyComponents.Tables("MODEL").NewRow
        drNewModel("RECIPE") = r.Name
        drNewModel("MODELNUMBER") = dr1R("MODELNUMBER")
        ' Adding the row assigns the next generated MODEL_Id, which the copied KEYCOMPONENT rows
        ' below use as their parent id.
        dsKeyComponents.Tables("MODEL").Rows.Add(drNewModel)
        ' AcceptChanges only marks the added rows as unchanged; the generated ids already assigned
        ' are unaffected.
        dsKeyComponents.AcceptChanges()
        ' Children are found through the master row's MODEL_Id, not the copy's, so each copy gets
        ' the same key components as its source.
        Dim drCompRows() As DataRow = dsKeyComponents.Tables("KEYCOMPONENT").Select("MODEL_Id=" & dr1R("MODEL_Id"))
        For Each drCompR As DataRow In drCompRows
          Dim drNewComp As DataRow = dsKeyComponents.Tables("KEYCOMPONENT").NewRow
          drNewComp("MODEL_Id") = drNewModel("MODEL_Id")
          drNewComp("NAME") = drCompR("NAME")
          dsKeyComponents.Tables("KEYCOMPONENT").Rows.Add(drNewComp)
          dsKeyComponents.AcceptChanges()
          Dim drValueRows() As DataRow = dsKeyComponents.Tables("VALIDVALUE").Select("KEYCOMPONENT_Id=" & drCompR("KEYCOMPONENT_Id"))
          For Each drValueR As DataRow In drValueRows
            Dim drNewValue As DataRow = dsKeyComponents.Tables("VALIDVALUE").NewRow
            ' Each valid part number is linked to the copied key component's new id, completing a
            ' tree that mirrors the master's.
            drNewValue("KEYCOMPONENT_Id") = drNewComp("KEYCOMPONENT_Id")
            drNewValue("PARTNUMBER") = drValueR("PARTNUMBER")
            dsKeyComponents.Tables("VALIDVALUE").Rows.Add(drNewValue)
          Next
          dsKeyComponents.AcceptChanges()
        Next
      Next
    Next

  End Sub


End Module
