' Menu handlers and helpers of the MDI console form open child editor, viewer and log windows
' inside it. Every Async designer handler first calls CheckPermissionAndHandleRedirect with a
' redirect object, the ViewOptions privilege and this form, and opens its window only when that
' call returns True. The flow meter, task, PLC and tag helpers load an inline XML schema into a
' DataSet and fill it from an XML file under [Global].Configuration.ConfigurationDataPath. They
' write that file when it is missing, then give the DataSet and data path to the editor before
' showing it as an MDI child. Tag edits come back through the Taglist_Dataset_Accepted event to
' Handle_TagUpdateSuccessful, which refreshes tags unless the data path starts with HTTP.
#Region " References "


Imports DataservAdministration
Imports DataservAnalytics
Imports DataservAutoDiscovery
Imports DataservCommandLine
Imports DataservCustomizations
Imports DataservData
Imports DataservDesktopStream.Session
Imports DataservEngineerTools
Imports DataservEnvironment
Imports DataservFileTemplate
Imports DataservGraphics
Imports DataservHybridUI
Imports DataservImport
Imports DataservKeyComponent
Imports DataservLog
Imports DataservLookup
Imports DataservHybridUI.frmDayView
Imports DataservManualOperations
Imports DataservMessaging
Imports DataservNotification
Imports DataservParseEngine
Imports DataservPlugin
Imports DataservSampling
Imports DataservScanning
Imports DataservScheduledTasks
Imports DataservSecurity
Imports DataservTag
Imports DataservTranslation
Imports DataservWatchdog
Imports AlveZa.DataservData
Imports AlveZa.AdministrationConfiguration

Imports DataservOptioncodes.LicensingUtility
Imports DataservSystemUESecurity.SecurityFunctions
Imports DataservTetraCOMM

Imports Oracle.ManagedDataAccess
Imports System.IO
#End Region

Partial Public Class frmDataServConsole


    Implements Redirect.IRedirectListener

#Region " Inputs/Outputs "

    Public Delegate Sub ClosedByUserEventHandler(frm As Form)
    Public Event ClosedByUser As ClosedByUserEventHandler

#End Region

#Region " Event Handlers (objects) "

    ''' <summary>
    ''' Bound through Handles to XMLToMultilineStringDeclarationToolStripMenuItem, not to an item
    ''' named mnuSchema, so renaming that menu item in the designer means changing this clause too.
    ''' </summary>
    Private Sub mnuSchema_Click(sender As Object, e As EventArgs) Handles XMLToMultilineStringDeclarationToolStripMenuItem.Click

        ShowSchemaForm()

    End Sub

    Private Sub mnuDataMonitor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDataMonitor.Click

        ShowMonitorForm()

    End Sub

    Private Sub mnuLog_Click(sender As Object, e As EventArgs) Handles mnuLog.Click

        ShowLogForm()

    End Sub

    Private Async Sub mnuDesigner_PLC_Click(sender As Object, e As EventArgs) Handles mnuDesigner_PLC.Click

        ' ShowAdminForm_PLC runs only when CheckPermissionAndHandleRedirect returns True for
        ' PLCLRedirect with the ViewOptions privilege; on False this handler does nothing more.
        ' The designer handlers below follow the same gate, each with its own redirect object.
        If CheckPermissionAndHandleRedirect(PLCLRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_PLC()
        End If

    End Sub

    Private Async Sub mnuDesigner_Tag_Click(sender As Object, e As EventArgs) Handles mnuDesigner_Tag.Click

        If CheckPermissionAndHandleRedirect(TagRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_Tag()
        End If

    End Sub

    Private Async Sub mnuDesigner_Table_Click(sender As Object, e As EventArgs) Handles mnuDesigner_Table.Click

        If CheckPermissionAndHandleRedirect(TableRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminTable As New AdministrationTable
            Dim DS As New DataSet
            ' The schema declares only an empty TABLELIST root element. Reading it first means
            ' ReadXml works against a DataSet that already has a schema, instead of inferring one
            ' from the file.
            DS.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""TABLELIST""><xs:complexType></xs:complexType></xs:element></xs:schema>"))
            ' A missing or unreadable Table.xml is logged, and the editor still opens.
            Try
                ' Path.Combine adds a separator when ConfigurationDataPath lacks one, unlike the
                ' plain concatenation used by the Show helpers further down.
                DS.ReadXml(Global.System.IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "Table.xml"))
            Catch ex As Exception
                ' Logged at LogLevel.Info with the exception message and stack trace, then
                ' execution goes on to the editor setup below.
                AllDataservLog.AddLogItem("Failed to load Table.xml", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

            Dim sNonDisplayFields As New List(Of String)
            ' The list is assigned before Show, so the editor already holds an empty, non-null
            ' NonDisplayFields list when it loads.
            AdminTable.NonDisplayFields = sNonDisplayFields

            AdminTable.DataPath = [Global].Configuration.ConfigurationDataPath
            ' MdiParent must be set before Show for the editor to open inside this console.
            ' Assigning a parent that is not an MDI container raises ArgumentException, so this
            ' form has to remain an MDI container.
            AdminTable.MdiParent = Me
            ' The cursor takes the new editor's cursor while Show runs and is restored afterwards;
            ' this restore uses Cursors.Arrow, while the other handlers use Cursors.Default.
            SetCursor(AdminTable.Cursor)
            AdminTable.Show()
            SetCursor(Cursors.Arrow)

        End If

    End Sub


    Private Async Sub mnuDesigner_WorkOrders_Click(sender As Object, e As EventArgs) Handles mnuDesigner_WorkOrders.Click

        If CheckPermissionAndHandleRedirect(WorkOrderRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminWorkOrder As New AdministrationWorkOrderDesigner
            ' Work orders receive only the data path; no DataSet is loaded or passed to this
            ' editor here.
            AdminWorkOrder.DataPath = [Global].Configuration.ConfigurationDataPath
            SetCursor(AdminWorkOrder.Cursor)
            AdminWorkOrder.MdiParent = Me
            AdminWorkOrder.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub



    Private Async Sub mnuRecipe_Click(sender As Object, e As EventArgs) Handles mnuRecipe.Click

        If CheckPermissionAndHandleRedirect(RecipeRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_Recipe()
        End If
        ' Sits outside the If block, so the cursor is reset to Default whatever the permission
        ' result, including when the recipe editor was refused.
        SetCursor(Cursors.Default)

    End Sub

    Private Async Sub mnuOutputMappings_Click(sender As Object, e As EventArgs) Handles mnuOutputMappings.Click

        If CheckPermissionAndHandleRedirect(OutputMapsRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_OutputMapping()
        End If

    End Sub

    Private Async Sub mnuDesignerEnvironment_Click(sender As Object, e As EventArgs) Handles mnuDesignerEnvironment.Click

        If CheckPermissionAndHandleRedirect(EnvironmentRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_Environment()
        End If

    End Sub

    Private Async Sub mnuCycles_Click(sender As Object, e As EventArgs) Handles mnuCycles.Click

        If CheckPermissionAndHandleRedirect(CycleRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_Cycles()
        End If

    End Sub

    Private Async Sub mnuCircuits_Click(sender As Object, e As EventArgs) Handles mnuCircuits.Click

        ' Circuits, ID lookups, generic serial devices, scan items and file templates all pass
        ' CycleRedirect, the same object the cycles entry checks, so a change to CycleRedirect
        ' affects all six menu entries.
        If CheckPermissionAndHandleRedirect(CycleRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_Circuits()
        End If

    End Sub

    Private Async Sub mnuIdLookup_Click(sender As Object, e As EventArgs) Handles mnuIdLookup.Click

        If CheckPermissionAndHandleRedirect(CycleRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_IDLookups()
        End If

    End Sub

    Private Async Sub mnuGenericSerialDevices_Click(sender As Object, e As EventArgs) Handles mnuGenericSerialDevices.Click

        If CheckPermissionAndHandleRedirect(CycleRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ' Opening goes through GenericSerialDeviceManager rather than a helper of this form,
            ' and this handler passes it no parent form.
            GenericSerialDeviceManager.ShowAdminForm_GenericSerialDeviceEditor()
        End If

    End Sub

    Private Async Sub mnuScanItems_Click(sender As Object, e As EventArgs) Handles mnuScanItems.Click

        If CheckPermissionAndHandleRedirect(CycleRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_ScanItems()
        End If

    End Sub

    Private Async Sub mnuDesignerFileTemplates_Click(sender As Object, e As EventArgs) Handles FileTemplatesToolStripMenuItem.Click

        If CheckPermissionAndHandleRedirect(CycleRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_FileTemplates()
        End If

    End Sub

    Private Async Sub mnuDesignerStreamSamplings_Click(sender As Object, e As EventArgs) Handles StreamSamplingsToolStripMenuItem.Click

        If CheckPermissionAndHandleRedirect(DesignerSamplingRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ShowAdminForm_StreamSamplings()
        End If

    End Sub

    ''' <summary>
    ''' There is no Handles clause, so this runs only if AddHandler wires it to a menu item. The
    ''' same holds for the print mapping, print link, watchdog, sister system and key component
    ''' handlers.
    ''' </summary>
    Private Async Sub mnuDesignerPrintLayouts_Click(sender As Object, e As EventArgs)

        If CheckPermissionAndHandleRedirect(PrintLayoutRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminPrintLayout As New AdministrationPrintLayout
            SetCursor(AdminPrintLayout.Cursor)
            ' MDIParent is the same property as MdiParent, because Visual Basic names are not
            ' case-sensitive.
            AdminPrintLayout.MDIParent = Me
            AdminPrintLayout.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Async Sub mnuDesignerPrintMappings_Click(sender As Object, e As EventArgs)

        If CheckPermissionAndHandleRedirect(PrintMapRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminPrintMapping As New AdministrationPrintMapping
            AdminPrintMapping.MDIParent = Me
            SetCursor(AdminPrintMapping.Cursor)
            AdminPrintMapping.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Async Sub mnuDesignerPrintLinks_Click(sender As Object, e As EventArgs)

        If CheckPermissionAndHandleRedirect(PrintLinkRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminPrintLink As New AdministrationPrintLink
            SetCursor(AdminPrintLink.Cursor)
            AdminPrintLink.MDIParent = Me
            AdminPrintLink.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Async Sub mnuDesignerWatchdog_Click(sender As Object, e As EventArgs)

        If CheckPermissionAndHandleRedirect(DesignerWatchdogRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminWatchdog As New AdministrationWatchdog
            SetCursor(AdminWatchdog.Cursor)
            AdminWatchdog.MDIParent = Me
            AdminWatchdog.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Async Sub TagRewritesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TagRewritesToolStripMenuItem.Click

        ' The tag rewrite editor is gated with PrintLinkRedirect, the same object the print link
        ' handler checks.
        If CheckPermissionAndHandleRedirect(PrintLinkRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            ' Unlike the other designers, this editor gets the data path through its constructor
            ' instead of a DataPath property.
            Dim TagRewriteAdmin As New AdministrationTagRewrite([Global].Configuration.ConfigurationDataPath)
            ' Subscribed before Show so that each save made in the editor calls
            ' TagRewriteManager.Reload. No RemoveHandler follows, so every opened editor keeps its
            ' own subscription.
            AddHandler TagRewriteAdmin.TagRewritesSaved, AddressOf TagRewriteManager.Reload
            SetCursor(TagRewriteAdmin.Cursor)
            TagRewriteAdmin.MDIParent = Me
            TagRewriteAdmin.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Async Sub mnuSisterSystems_Click(sender As Object, e As EventArgs)

        If CheckPermissionAndHandleRedirect(SisterSystemsRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim DataservSisterAdmin As New AdministrationSisterSystem

            SetCursor(DataservSisterAdmin.Cursor)
            DataservSisterAdmin.MdiParent = Me
            DataservSisterAdmin.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Async Sub mnuDesignerKeyComponent_Click(sender As Object, e As EventArgs)

        ' The key component editor reuses TagRedirect, the same object the tag designer checks.
        If CheckPermissionAndHandleRedirect(TagRedirect, Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim KeyComponents As New AdministrationKeyComponent()
            KeyComponents.Theme = modMain.Theme
            SetCursor(KeyComponents.Cursor)
            KeyComponents.MdiParent = Me
            KeyComponents.Show()
            SetCursor(Cursors.Default)
        End If

    End Sub

    Private Sub mnuData_Click(sender As Object, e As EventArgs) Handles mnuData.Click
        ' The viewer gets no MdiParent here. DisplayForm receives only the configuration data path
        ' and decides how the viewer is shown.
        Dim frmView As New DataservDataViewer
        frmView.DisplayForm([Global].Configuration.ConfigurationDataPath)

    End Sub
#End Region

#Region " Methods (Display) "

    Private Sub ShowMonitorForm()

        Dim MonitorFrm As New frmMonitor
        MonitorFrm.MdiParent = Me
        MonitorFrm.Show()

    End Sub

    Private Sub ShowSchemaForm()
        Dim SchemaForm As New frmSchema
        SchemaForm.MdiParent = Me
        SchemaForm.Show()

    End Sub

    ''' <summary>
    ''' Builds a typed flow meter DataSet, fills it from Flowmeter.xml, and gives both the DataSet
    ''' and the data path to the editor, which then opens as an MDI child.
    ''' </summary>
    Private Sub ShowAdminForm_FlowMeter()

        Dim AdminFlowMeter As New AdministrationFlowmeter
        Dim ds As New DataSet
        ' The schema makes FLOWMETER a table with typed columns, and every element is required
        ' except Fluid. NodeAddress is xs:byte, which a DataSet maps to a signed byte (-128 to
        ' 127), so a stored address of 200 fails the read and lands in the Catch below.
        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""FLOWMETERS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""FLOWMETER"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""NodeAddress"" type=""xs:byte"" />              <xs:element name=""CommPort"" type=""xs:int"" />              <xs:element name=""BaudRate"" type=""xs:int"" />              <xs:element name=""StopBits"" type=""xs:int"" />              <xs:element name=""DataBits"" type=""xs:int"" />              <xs:element name=""Parity"" type=""xs:int"" />              <xs:element name=""TagPrefix"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Fluid"" type=""xs:int"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' The file name is appended straight to ConfigurationDataPath, so that path must
            ' already end in a separator. "Config\" gives "Config\Flowmeter.xml", but "Config"
            ' would give "ConfigFlowmeter.xml".
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml")
        Catch ex As Exception
            ' Any read failure lands here, not only a missing file: malformed XML or a value that
            ' does not fit its column type. Only a missing file is then written with what the
            ' DataSet holds, normally just the empty structure. A failed write is not caught.
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml") Then ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml")
        End Try

        ' The DataSet is passed on whether or not the read succeeded, so after a failure the
        ' editor opens with whatever rows were loaded, often none.
        AdminFlowMeter.FlowMeterDataSet = ds
        AdminFlowMeter.DataPath = [Global].Configuration.ConfigurationDataPath

        AdminFlowMeter.MdiParent = Me
        AdminFlowMeter.Show()


    End Sub

    ''' <summary>
    ''' Uses the same load pattern as the flow meter helper, here for ScheduledTask.xml. Show is
    ''' wrapped, so a failure while opening the editor is logged and reported instead of leaving the
    ''' method.
    ''' </summary>
    Private Sub ShowAdminForm_Tasks()

        Dim AdminTask As New AdministrationTask
        Dim TaskDs As New DataSet
        ' Each nested complex element becomes its own DataTable, joined to its parent by a
        ' relation that the DataSet adds when it reads the schema. These are PLCWriteTag,
        ' ManualFunction with ManualFunctionParameter, FileCopy, TableCopy with
        ' TableMappingCriterion, and CommandLine.
        TaskDs.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""DATASERVSCHEDULEDTASKS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Task"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Mode"" type=""xs:int"" />              <xs:element name=""RepeatingMode"" type=""xs:int"" />              <xs:element name=""DayOfWeek"" type=""xs:int"" />              <xs:element name=""Action"" type=""xs:int"" />              <xs:element name=""TriggerType"" type=""xs:int"" />              <xs:element name=""PLCWriteTag"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Tag"" type=""xs:string"" />                    <xs:element name=""PLCWriteValueSource"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""ManualFunction"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""FunctionName"" type=""xs:string"" />                    <xs:element name=""ManualFunctionParameter"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""ManualFunctionValueSource"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""FileCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceType"" type=""xs:int"" />                    <xs:element name=""SourcePath"" type=""xs:string"" />                    <xs:element name=""DestinationType"" type=""xs:int"" />                    <xs:element name=""DestinationPath"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""TableCopy"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""SourceTable"" type=""xs:string"" />                    <xs:element name=""DestinationTable"" type=""xs:string"" />                    <xs:element name=""TableMappingCriterion"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""FieldName"" type=""xs:string"" />                          <xs:element name=""CriterionType"" type=""xs:int"" />                          <xs:element name=""Operand1"" type=""xs:string"" />                          <xs:element name=""Operand2"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""CommandLine"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""CommandText"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            TaskDs.ReadXml([Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml")
        Catch ex As Exception
            ' A missing ScheduledTask.xml is written with the current DataSet content; a malformed
            ' file is kept.
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml") Then TaskDs.WriteXml([Global].Configuration.ConfigurationDataPath & "ScheduledTask.xml")
        End Try

        AdminTask.TaskDataSet = TaskDs
        AdminTask.DataPath = [Global].Configuration.ConfigurationDataPath

        AdminTask.MdiParent = Me
        Try
            AdminTask.Show()
        Catch ex As Exception
            ' Logged at LogLevel.Error with message and stack trace; the text shown to the user is
            ' fixed and separate from ex.Message.
            AllDataservLog.AddLogItem("Failure Running AdministrationTask.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Error)
            ' Built with the Error theme, an Okay button and Nothing as the last argument. No Show
            ' call follows here, so any display comes from the constructor itself.
            Dim md As New DataservMessaging.MessageDisplay("Failure Running AdministartionTask.",
                                                           DataservMessaging.Theme.Themes.Error,
                                                           DataservMessaging.ButtonType.Okay,
                                                           Nothing)
        End Try


    End Sub

    Private Sub ShowLogForm()

        ' The log viewer is parented to the console before DisplayForm runs and receives the
        ' shared AllDataservLog, the same log the table handler writes to.
        Dim x As New LogForm
        x.MdiParent = Me
        x.DisplayForm(AllDataservLog)

    End Sub

    Private Sub ShowAdminForm_PLC()


        ' Same load pattern for PLC.XML, whose schema requires PLCName, PLCType, DriverType and IP
        ' on every PLC element.
        Dim AdminPLC As New AdministrationPLC
        Dim PLCDs As New DataSet
        PLCDs.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""PLCS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""PLC"">          <xs:complexType>            <xs:sequence>              <xs:element name=""PLCName"" type=""xs:string"" />              <xs:element name=""PLCType"" type=""xs:int"" />              <xs:element name=""DriverType"" type=""xs:int"" />              <xs:element name=""IP"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' Unlike the Table.xml case, a read failure here is not logged; the Catch below only
            ' creates a missing file.
            PLCDs.ReadXml([Global].Configuration.ConfigurationDataPath & "PLC.XML")
        Catch ex As Exception

            ' Reached on any read failure, not only a missing file. Only a missing PLC.XML is
            ' written with the DataSet content.
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "PLC.XML") Then PLCDs.WriteXml([Global].Configuration.ConfigurationDataPath & "PLC.XML")
        End Try

        AdminPLC.PLCDataset = PLCDs
        AdminPLC.DataPath = [Global].Configuration.ConfigurationDataPath

        AdminPLC.MdiParent = Me
        AdminPLC.Show()

    End Sub

    ''' <summary>
    ''' Loads two DataSets, tag groups and tags, each with its own schema and file, and shows a
    ''' single editor over both. A failure reading the group file does not stop the tag file from
    ''' loading.
    ''' </summary>
    Private Sub ShowAdminForm_Tag()

        Dim AdminTag As New AdministrationTag
        Dim TagGroupDs As New DataSet
        ' PollFrequency is xs:long and so maps to a 64-bit column. GroupName matches the GroupName
        ' element that each TAG row carries in the tag schema below.
        TagGroupDs.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGGROUPS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAGGROUP"">          <xs:complexType>            <xs:sequence>              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""GroupSource"" type=""xs:string"" />              <xs:element name=""PollFrequency"" type=""xs:long"" />              <xs:element name=""Designator"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' A read failure here writes a missing TagGroup.XML and still goes on to load Tag.XML.
            TagGroupDs.ReadXml([Global].Configuration.ConfigurationDataPath & "TagGroup.XML")
        Catch ex As Exception

            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "TagGroup.XML") Then TagGroupDs.WriteXml([Global].Configuration.ConfigurationDataPath & "TagGroup.XML")
        End Try

        Dim TagDs As New DataSet
        ' Alias and InitialValue are optional (minOccurs 0), so a TAG without them still loads,
        ' with DBNull in those columns. TagType and BitPos must parse as integers, or the whole
        ' read fails.
        TagDs.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""TAGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""TAG"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""GroupName"" type=""xs:string"" />              <xs:element name=""Source"" type=""xs:string"" />              <xs:element name=""TagType"" type=""xs:int"" />              <xs:element name=""BitPos"" type=""xs:int"" />              <xs:element name=""Alias"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""InitialValue"" type=""xs:string"" minOccurs=""0"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            TagDs.ReadXml([Global].Configuration.ConfigurationDataPath & "Tag.XML")
        Catch ex As Exception

            ' A missing Tag.XML is written with the current DataSet content.
            If Not File.Exists([Global].Configuration.ConfigurationDataPath & "Tag.XML") Then TagDs.WriteXml([Global].Configuration.ConfigurationDataPath & "Tag.XML")
        End Try


        ' Subscribed before Show so an accepted tag list reaches Handle_TagUpdateSuccessful. Each
        ' opened tag editor adds its own subscription on this form.
        AddHandler AdminTag.Taglist_Dataset_Accepted, AddressOf Handle_TagUpdateSuccessful

        ' Both DataSets go to the editor even after a failed read, so it may open with partial or
        ' empty tables.
        AdminTag.TagGroupDataset = TagGroupDs
        AdminTag.TaglistDataset = TagDs
        AdminTag.DataPath = [Global].Configuration.ConfigurationDataPath

        AdminTag.MdiParent = Me
        AdminTag.Show()

    End Sub

    ''' <summary>
    ''' Only sDataPath is used; the two DataSets carried by the event are ignored, and tags are
    ''' reloaded through RefreshTags instead. A path of Nothing would throw at ToUpper before the
    ''' check.
    ''' </summary>
    Private Sub Handle_TagUpdateSuccessful(sender As Object, dsTagGroup As DataSet, dsTaglist As DataSet, sDataPath As String)

        'check if config is over http
        If sDataPath.ToUpper.StartsWith("HTTP") Then

            ' Upper-casing first makes the test case-insensitive. A path starting "http" or
            ' "Https" becomes "HTTP..." and leaves here without refreshing, while a local path
            ' such as "Config\" falls through to RefreshTags.
            Exit Sub

        End If

        'Tags were altered successfully
        RefreshTags()

    End Sub

#End Region

End Class
