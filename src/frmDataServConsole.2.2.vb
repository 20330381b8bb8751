' Opens the console's configuration editors as MDI child windows, one for each XML configuration
' file under [Global].Configuration.ConfigurationDataPath. Most ShowAdminForm_ routines follow the
' same path: build an empty DataSet from an inline XSD, load the matching file into it, create the
' file if it is missing, then give the path and DataSet to a new editor form and show it under
' this console. The ID lookup and scanner editors also send events back here. A saved lookup list
' leads to LoadLookups, and a saved scanner file goes to all clients through SendFileToAllClients.
' Their close handlers detach those save events again. Each call builds a fresh DataSet, so two
' open editors for one file hold separate copies.
Imports System.ComponentModel
Imports DataservComponents
Imports System.Drawing.Printing
Imports System.IO
Imports System.ServiceProcess
Imports DataservCommunications
Imports DataservComponents.IDBase
Imports DataservEngineerTools
Imports DataservEngineerTools.Configurations
Imports DataservEngineerTools.Configurations.Templates
Imports DataservLocalization
Imports DataservLog
Imports DataservNetworking
Imports DataservTranslation
Imports DataservCommunications.dscConnections


Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form


#Region "DATASERV Configuration IDE"

#Region "Configuration"

    ''' <summary>
    ''' Loads Cycle.xml into a DataSet shaped by the inline schema and opens it in an
    ''' AdministrationCycle window. Unlike the other loaders, the whole body sits inside one Try. A
    ''' schema that fails to parse, a failed write of a new file, or a failure while setting up or
    ''' showing the form all end in a message box instead of reaching the caller. In each of those
    ''' cases no window appears.
    ''' </summary>
    Private Sub ShowAdminForm_Cycles()

        Try
            ' The form is created before anything is loaded, so if loading fails it is simply left
            ' unshown.
            Dim fCycles As New AdministrationCycle
            Dim dsCycles As New DataSet

            ' The schema gives the DataSet its tables and columns before any data arrives. CYCLE
            ' rows have WATCHDOGRULE and DATASERVINFICON as nested elements that may repeat or be
            ' absent, and one AUTOSTART. The three string pieces of the xmlns value join into the
            ' standard XML Schema namespace, which ReadXmlSchema needs in order to treat the xs:
            ' elements as schema. Constraint2 makes Name unique over CYCLE rows only, so two
            ' watchdog rules may share a name. Unique checks follow the DataSet's CaseSensitive
            ' setting, which is False by default, so "Press" and "PRESS" count as the same cycle.
            dsCycles.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>" + _
                                                    "<xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " + _
                                                    "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" + _
                                                    "  <xs:element name=""CYCLES"">" + _
                                                    "    <xs:complexType>" + _
                                                    "      <xs:sequence>" + _
                                                    "        <xs:element name=""CYCLE"">" + _
                                                    "          <xs:complexType>" + _
                                                    "            <xs:sequence>" + _
                                                    "              <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""StringModeTag"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""NumericModeTag"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""BarcodePermissionTag"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""StartCycleIdentity"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""WATCHDOGRULE"" maxOccurs=""unbounded"" minOccurs=""0"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "                    <xs:element name=""Action"" type=""xs:int"" />" + _
                                                    "                    <xs:element name=""Prompt"" type=""xs:string"" />" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "              <xs:element name=""AUTOSTART"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "             <xs:element name=""DATASERVINFICON"" maxOccurs=""unbounded"" minOccurs=""0"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "            </xs:sequence>" + _
                                                    "          </xs:complexType>" + _
                                                    "        </xs:element>" + _
                                                    "      </xs:sequence>" + _
                                                    "    </xs:complexType> " +
                                                    "<xs:unique name=""Constraint2"">" & vbNewLine &
                                                    "              <xs:selector xpath="".//CYCLE"" />" & vbNewLine &
                                                    "              <xs:field xpath=""Name"" />" & vbNewLine &
                                                    "              </xs:unique>  </xs:element>" + _
                                                    "</xs:schema>"))
            ' Any exception from the read lands in the catch, not only a missing file. That
            ' includes XML that will not parse, text that will not convert to a typed column (such
            ' as a non-integer WATCHDOGRULE Action), and two CYCLE rows with the same Name
            ' breaking Constraint2. If the file exists, the exception goes to the outer handler and
            ' the file is kept; only a missing file is written with what the dataset holds.
            Try
                dsCycles.ReadXml([Global].Configuration.ConfigurationDataPath & "Cycle.xml")
            Catch ex As Exception
                ' The check runs after the failure, so it separates a file that could not be read
                ' from one that is absent. File.Exists also returns False when the path cannot be
                ' checked, for example without permission on the folder. In that case the code
                ' goes on to the write below.
                If File.Exists([Global].Configuration.ConfigurationDataPath & "Cycle.xml") Then Throw
                ' If the folder itself does not exist, WriteXml throws and the outer catch reports
                ' it; otherwise the new file becomes the editor's starting point.
                dsCycles.WriteXml([Global].Configuration.ConfigurationDataPath + "Cycle.xml") 'doesnt exist yet. make a new one.
            End Try
            ' DataPath and the DataSet are assigned before Show, so both are already in place when
            ' the form's Load event runs during its first Show.
            fCycles.DataPath = [Global].Configuration.ConfigurationDataPath
            fCycles.CycleDataset = dsCycles
            ' Assigning MdiParent needs this console to be an MDI container (IsMdiContainer True).
            ' Otherwise WinForms throws ArgumentException, which here lands in the outer catch.
            fCycles.MdiParent = Me
            ' Show is not modal, so the method returns at once and the editor works on dsCycles
            ' from then on. Calling this again opens a second window with its own DataSet read
            ' from the same file.
            fCycles.Show()
        Catch ex As Exception
            ' Both the message and the stack trace are shown and the exception ends here, so the
            ' caller cannot tell that no window opened.
            MsgBox(ex.Message & System.Environment.NewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Loads Circuit.xml and opens it in an AdministrationCircuit window. There is no outer Try. A
    ''' schema that will not parse or a failed write of a new file raises to the caller. A read
    ''' failure on an existing file shows only its message and returns without opening the window.
    ''' </summary>
    Private Sub ShowAdminForm_Circuits()
        Dim fCircuit As New AdministrationCircuit
        Dim dsCircuit As New DataSet
        ' Besides the CIRCUIT columns, the schema defines OUTPUTMAPPING and SPAWNEDCIRCUIT as
        ' repeating children, and PRINTLINK and FILETEMPLATE each with one nested condition
        ' element. The defaults become column default values, so rows giving no ErrorStepNumberTag
        ' take an empty string and rows giving no CaptureManualCircuits take False. XML names are
        ' case sensitive: under PRINTLINK and FILETEMPLATE the column is lower-case name, and an
        ' element spelled Name does not fill it. Constraint2 covers only CIRCUIT Name, so two
        ' spawned circuits may share a name, yet "Line1" and "line1" clash as circuit names while
        ' CaseSensitive is False.
        dsCircuit.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>" + _
                                                    "<xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " + _
                                                    "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" + _
                                                    "  <xs:element name=""CIRCUITS"">" + _
                                                    "    <xs:complexType>" + _
                                                    "      <xs:sequence>" + _
                                                    "        <xs:element name=""CIRCUIT"">" + _
                                                    "          <xs:complexType>" + _
                                                    "            <xs:sequence>" + _
                                                    "              <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""Cycle"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""StartOn"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""FinalDataTrigger"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""FinalDataWriteback"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""StepNumberTag"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""ErrorStepNumberTag"" type=""xs:string"" default="""" />" + _
                                                    "              <xs:element name=""CaptureManualCircuits"" type=""xs:boolean"" default=""false"" />" + _
                                                    "              <xs:element name=""SkipConditional"" type=""xs:string"" minOccurs=""0"" />" + _
                                                    "              <xs:element name=""Recipe"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""SerialScanItem"" minOccurs=""0"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""CircuitIDTag"" type=""xs:string"" default="""" />" + _
                                                    "              <xs:element name=""FailedToWriteHistoryPromptTag"" type=""xs:string"" default="""" />" + _
                                                    "              <xs:element name=""FailedToWriteHistoryPromptValue"" type=""xs:string"" default="""" />" + _
                                                    "              <xs:element name=""FailedToWriteHistoryPromptFunction"" type=""xs:string"" default="""" />" + _
                                                    "              <xs:element maxOccurs=""unbounded"" name=""OUTPUTMAPPING"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "              <xs:element name=""PRINTLINK"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""name"" type=""xs:string"" />" + _
                                                    "                    <xs:element name=""PRINTCONDITION"">" + _
                                                    "                      <xs:complexType>" + _
                                                    "                        <xs:sequence>" + _
                                                    "                          <xs:element name=""condition"" type=""xs:string"" />" + _
                                                    "                        </xs:sequence>" + _
                                                    "                      </xs:complexType>" + _
                                                    "                    </xs:element>" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "              <xs:element name=""FILETEMPLATE"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""name"" type=""xs:string"" />" + _
                                                    "                    <xs:element name=""FILESAVECONDITION"">" + _
                                                    "                      <xs:complexType>" + _
                                                    "                        <xs:sequence>" + _
                                                    "                          <xs:element name=""condition"" type=""xs:string"" />" + _
                                                    "                        </xs:sequence>" + _
                                                    "                      </xs:complexType>" + _
                                                    "                    </xs:element>" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "              <xs:element maxOccurs=""unbounded"" name=""SPAWNEDCIRCUIT"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "                    <xs:element name=""SpawnStyle"" type=""xs:int"" />" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "            </xs:sequence>" + _
                                                    "          </xs:complexType>" + _
                                                    "        </xs:element>" + _
                                                    "      </xs:sequence>" + _
                                                    "    </xs:complexType> " +
                                                    "<xs:unique name=""Constraint2"">" & vbNewLine &
                                                    "              <xs:selector xpath="".//CIRCUIT"" />" & vbNewLine &
                                                    "              <xs:field xpath=""Name"" />" & vbNewLine &
                                                    "              </xs:unique> </xs:element>" + _
                                                    "</xs:schema>"))
        Try
            ' The file path is a plain concatenation, so ConfigurationDataPath must end with a
            ' folder separator. A path of D:\Data\ gives D:\Data\Circuit.xml, while D:\Data would
            ' give D:\DataCircuit.xml.
            dsCircuit.ReadXml([Global].Configuration.ConfigurationDataPath + "Circuit.xml")

        Catch ex As Exception
            ' The colon joins two statements into the Then branch, so the message box and Exit Sub
            ' both run only when the file exists; a missing file falls through to the write.
            If File.Exists([Global].Configuration.ConfigurationDataPath + "Circuit.xml") Then MsgBox(ex.Message) : Exit Sub
            ' At this point the DataSet holds the schema and no rows, so the new file lists no
            ' circuits. WriteXml with only a path writes data without the schema, so later reads
            ' rely on the inline schema above to type the columns.
            dsCircuit.WriteXml([Global].Configuration.ConfigurationDataPath + "Circuit.xml") 'doesnt exist yet. make a new one.
        End Try
        fCircuit.DataPath = [Global].Configuration.ConfigurationDataPath
        fCircuit.CircuitDataset = dsCircuit
        fCircuit.MdiParent = Me
        fCircuit.Show()
    End Sub

    ''' <summary>
    ''' Loads IdLookups.xml into an AdministrationIDLookups window and subscribes to two of its
    ''' events. A save of the lookup list runs IDLookupsUpdated, and closing the window runs
    ''' IDLookupFormClosed, which removes both subscriptions. Schema or write failures raise to the
    ''' caller. A read failure on an existing file is shown, and the method returns before any
    ''' handler is attached.
    ''' </summary>
    Private Sub ShowAdminForm_IDLookups()
        Dim fIDLookups As New AdministrationIDLookups
        Dim dsIDLookups As New DataSet
        ' Here the data sits in XML attributes rather than child elements, so each attribute
        ' becomes a column of the UNKNOWNSTATE, SOURCE, ITEM or LOOKUPLIST table. The utf-16
        ' declaration has no effect because an XML reader over a TextReader such as StringReader
        ' ignores the encoding declaration. On ITEM rows, isDefault is False and isSubmitable is
        ' True when no value is given. No unique constraint is declared, so two ITEM rows with the
        ' same value both load.
        dsIDLookups.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-16""?>" + _
                                                    "<xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " + _
                                                    "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" + _
                                                    "  <xs:element name=""ROOT"">" + _
                                                    "    <xs:complexType>" + _
                                                    "      <xs:sequence>" + _
                                                    "        <xs:element name=""LOOKUPLIST"">" + _
                                                    "          <xs:complexType>" + _
                                                    "            <xs:sequence>" + _
                                                    "              <xs:element name=""UNKNOWNSTATE"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "              <xs:element name=""SOURCE"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "              <xs:element maxOccurs=""unbounded"" name=""ITEM"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" + _
                                                    "                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />" + _
                                                    "                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "            </xs:sequence>" + _
                                                    "            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />" + _
                                                    "          </xs:complexType>" + _
                                                    "        </xs:element>" + _
                                                    "      </xs:sequence>" + _
                                                    "    </xs:complexType> " +
                                                    " </xs:element>" + _
                                                    "</xs:schema>"))
        ' A value attribute that is not a decimal (for example "2.5" loads, "two" does not) or a
        ' color that is not an integer fails the whole read. The catch then reports it and keeps the file.
        Try
            dsIDLookups.ReadXml([Global].Configuration.ConfigurationDataPath + "IdLookups.xml")

        Catch ex As Exception
            ' Exit Sub here leaves before the AddHandler calls below, so a form that is never
            ' shown never holds handlers into this console.
            If File.Exists([Global].Configuration.ConfigurationDataPath + "IdLookups.xml") Then MsgBox(ex.Message) : Exit Sub
            dsIDLookups.WriteXml([Global].Configuration.ConfigurationDataPath + "IdLookups.xml") 'doesnt exist yet. make a new one.
        End Try
        fIDLookups.DataPath = [Global].Configuration.ConfigurationDataPath
        fIDLookups.IDLookupDataset = dsIDLookups
        fIDLookups.MdiParent = Me
        ' The event passes the accepted DataSet and the data path, but IDLookupsUpdated reads
        ' neither.
        AddHandler fIDLookups.IDLookup_Dataset_Accepted, AddressOf IDLookupsUpdated
        ' Each call attaches this pair to its own new form exactly once, so each close removes
        ' exactly the pair added here.
        AddHandler fIDLookups.FormClosed, AddressOf IDLookupFormClosed
        fIDLookups.Show()
    End Sub

    ''' <summary>
    ''' Handles a save from the lookup editor by logging an Info entry and calling LoadLookups.
    ''' Neither dsIDLookups nor sDataPath is read. The refresh therefore depends only on what
    ''' LoadLookups itself loads, not on the DataSet the editor just accepted.
    ''' </summary>
    Private Sub IDLookupsUpdated(sender As System.Object, dsIDLookups As System.Data.DataSet, sDataPath As String)
        ' The entry is written before LoadLookups runs, so the attempt is logged even when
        ' LoadLookups then throws.
        AllDataservLog.AddLogItem("Updating ID Lookups from User Save", LogItem.DataservEvents.OnTheFlyConfigAdjustmentAttempted, LogLevel.Info)
        LoadLookups()
    End Sub

    ''' <summary>
    ''' Runs when an ID lookup editor closes and removes the two handlers that
    ''' ShowAdminForm_IDLookups attached. ShowAdminForm_IDLookups attaches it only to
    ''' AdministrationIDLookups forms; any other sender makes CType throw InvalidCastException.
    ''' Removing the FormClosed handler inside its own event is allowed, because the delegate list
    ''' being invoked is fixed when the event is raised.
    ''' </summary>
    Private Sub IDLookupFormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs)
        RemoveHandler CType(sender, AdministrationIDLookups).IDLookup_Dataset_Accepted, AddressOf IDLookupsUpdated
        RemoveHandler CType(sender, AdministrationIDLookups).FormClosed, AddressOf IDLookupFormClosed
    End Sub

    ''' <summary>
    ''' Opens the scanner configuration editor; when that editor saves, ScannerConfig.xml is sent to
    ''' all clients through SendScannerFileToAllClients. Unlike the lookup editor, the handlers here
    ''' are attached as soon as the form exists, before the schema and file are read.
    ''' </summary>
    Private Sub ShowAdminForm_ScanItems()
        Dim fScanItems As New AdministrationScannerConfiguration
        ' Each raise of Scanner_Dataset_Accepted sends the file once more to every client.
        AddHandler fScanItems.Scanner_Dataset_Accepted, AddressOf SendScannerFileToAllClients
        ' On close, RemoveScannerFormEventHandlers detaches the save handler and disposes the
        ' form.
        AddHandler fScanItems.Closed, AddressOf RemoveScannerFormEventHandlers
        Dim dsScanItems As New DataSet
        ' Each ScanItem may carry an optional Validation child with one Rule and an integer
        ' Action. SubstringType and BranchConditional may be absent. EarlyScan and Display take
        ' False and an empty string when no value is given. Source, Stop and Length declare no
        ' type, unlike Start. ShowManual is xs:boolean, so 1 reads as True while Yes fails the
        ' read. No uniqueness is declared on Name, so duplicate scan item names load.
        dsScanItems.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>" +
                                                    "<xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " +
                                                    "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" +
                                                    "  <xs:element name=""SCANNERCONFIG"">" +
                                                    "    <xs:complexType>" +
                                                    "      <xs:sequence>" +
                                                    "        <xs:element maxOccurs=""unbounded"" name=""ScanItem"">" +
                                                    "          <xs:complexType>" +
                                                    "            <xs:sequence>" +
                                                    "              <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "              <xs:element name=""Display"" default="""" type=""xs:string"" />" +
                                                    "              <xs:element name=""Type"" type=""xs:string"" />" +
                                                    "              <xs:element name=""SubstringType"" minOccurs=""0"" type=""xs:int""/>" +
                                                    "              <xs:element name=""BranchConditional"" minOccurs=""0"" type=""xs:string""/>" +
                                                    "              <xs:element name=""Source"" />" +
                                                    "              <xs:element name=""Start"" type=""xs:string"" />" +
                                                    "              <xs:element name=""Stop"" />" +
                                                    "              <xs:element name=""Length"" />" +
                                                    "              <xs:element name=""ShowManual"" type=""xs:boolean"" />" +
                                                    "              <xs:element name=""EarlyScan"" type=""xs:boolean"" default=""false"" />" +
                                                    "              <xs:element minOccurs=""0"" name=""Validation"">" +
                                                    "                <xs:complexType>" +
                                                    "                  <xs:sequence>" +
                                                    "                    <xs:element name=""Rule"" type=""xs:string"" />" +
                                                    "                    <xs:element name=""Action"" type=""xs:int"" />" +
                                                    "                  </xs:sequence>" +
                                                    "                </xs:complexType>" +
                                                    "              </xs:element>" +
                                                    "            </xs:sequence>" +
                                                    "          </xs:complexType>" +
                                                    "        </xs:element>" +
                                                    "      </xs:sequence>" +
                                                    "    </xs:complexType> " + " </xs:element>" +
                                                    "</xs:schema>"))
        Try
            ' Only a missing file leads to the write below; any other read failure is reported and
            ' the file is kept. A failed write is not caught and reaches the caller.
            dsScanItems.ReadXml([Global].Configuration.ConfigurationDataPath + "ScannerConfig.xml")

        Catch ex As Exception
            If File.Exists([Global].Configuration.ConfigurationDataPath + "ScannerConfig.xml") Then MsgBox(ex.Message) : Exit Sub
            ' The created file holds no scan items, and nothing is sent to clients here; sending
            ' happens only through the save event.
            dsScanItems.WriteXml([Global].Configuration.ConfigurationDataPath + "ScannerConfig.xml") 'doesnt exist yet. make a new one.
        End Try
        fScanItems.DataPath = [Global].Configuration.ConfigurationDataPath
        fScanItems.ScannerDataset = dsScanItems
        fScanItems.MdiParent = Me
        fScanItems.Show()
    End Sub

    ''' <summary>
    ''' Forwards a scanner save to SendFileToAllClients with the path the event carries and the
    ''' fixed name ScannerConfig.xml. dsNew is not passed on. What reaches the clients is whatever
    ''' SendFileToAllClients takes from that path and name, not the DataSet in memory.
    ''' </summary>
    Private Sub SendScannerFileToAllClients(sender As System.Object, dsNew As System.Data.DataSet, sDataPath As String)
        SendFileToAllClients(sDataPath, "ScannerConfig.xml")
    End Sub

    ''' <summary>
    ''' Runs when a scanner editor closes. It first removes the save handler, so no later raise
    ''' reaches SendScannerFileToAllClients. It then disposes the form, which releases its window
    ''' resources, and the form cannot be shown again. The cast throws InvalidCastException for a
    ''' sender that is not an AdministrationScannerConfiguration.
    ''' </summary>
    Private Sub RemoveScannerFormEventHandlers(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs)
        RemoveHandler CType(sender, AdministrationScannerConfiguration).Scanner_Dataset_Accepted, AddressOf SendScannerFileToAllClients
        CType(sender, Form).Dispose()
    End Sub

    ''' <summary>
    ''' Opens the tree-based manual operation editor. It gets the configuration path through its
    ''' constructor instead of a DataSet loaded here, so this method does no schema setup, file
    ''' check or file creation.
    ''' </summary>
    Private Sub ShowAdminForm_TreeManualOperations()
        Dim fOperations As New DataservComponents.Engine.ManualOperation.OperationsForm([Global].Configuration.ConfigurationDataPath)
        ' TagList is set through the class name, so it is shared by every OperationsForm, not just
        ' fOperations. It is assigned after the constructor has run. The constructor therefore
        ' sees whatever list an earlier call left there, while the new list is in place before
        ' Show raises Load.
        DataservComponents.Engine.ManualOperation.OperationsForm.TagList = AllDataservTaglist

        fOperations.MdiParent = Me
        fOperations.Show()
    End Sub


    ''' <summary>
    ''' Loads ManualOperation.xml and opens it in an AdministrationManualOperation window. A read
    ''' failure on an existing file is shown and ends the method, while schema or write failures
    ''' raise to the caller.
    ''' </summary>
    Private Sub ShowAdminForm_ManualOperations()
        Dim fOperations As New AdministrationManualOperation
        Dim dsOperations As New DataSet

        ' Each SEQUENCE holds one OPERATION. An OPERATION holds optional Table, ReadTag,
        ' ReadTagGroup, WriteTag and Prompt children, a WriteTagGroup without minOccurs, repeating
        ' OperationField rows and optional repeating SpawnOperation rows. Type and TriggerType are
        ' integers on OPERATION, as are Direction on OperationField and PromptType on Prompt, but
        ' TriggerType on SpawnOperation is a string. Constraint2 keys the OPERATION Name column,
        ' which holds operations from every sequence, so two sequences cannot both contain an
        ' operation named Start.
        dsOperations.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>" +
                                                    "<xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " +
                                                    "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" +
                                                    "  <xs:element name=""SEQUENCEOFOPERATIONS"">" +
                                                    "    <xs:complexType>" +
                                                    "      <xs:sequence>" +
                                                    "        <xs:element maxOccurs=""unbounded"" name=""SEQUENCE"">" +
                                                    "          <xs:complexType>" +
                                                    "            <xs:sequence>" +
                                                    "              <xs:element minOccurs=""0"" name=""Name"" type=""xs:string"" />" +
                                                    "              <xs:element minOccurs=""0"" name=""EntryPoint"" type=""xs:string"" />" +
                                                    "              <xs:element name=""OPERATION"">" +
                                                    "                <xs:complexType>" +
                                                    "                  <xs:sequence>" +
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                    <xs:element name=""Type"" type=""xs:int"" />" +
                                                    "                    <xs:element name=""Display"" type=""xs:string"" />" +
                                                    "                    <xs:element name=""TriggerType"" type=""xs:int"" />" +
                                                    "                    <xs:element name=""Trigger"" type=""xs:string"" />" +
                                                    "                    <xs:element name=""TriggerValue"" type=""xs:string"" />" +
                                                    "                    <xs:element name=""SpecificScreen"" type=""xs:string"" default="""" />" +
                                                    "                    <xs:element minOccurs=""0"" name=""Table"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element minOccurs=""0"" name=""ReadTag"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element minOccurs=""0"" name=""ReadTagGroup"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element minOccurs=""0"" name=""WriteTag"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element name=""WriteTagGroup"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element maxOccurs=""unbounded"" name=""OperationField"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""Display"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""DataType"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""LookupList"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""Required"" type=""xs:boolean"" />" +
                                                    "                          <xs:element name=""Direction"" type=""xs:int"" />" +
                                                    "                          <xs:element name=""Source"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""Destination"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""SpawnOperation"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""TriggerType"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""Trigger"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""TriggerValue"" type=""xs:string"" />" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                    <xs:element minOccurs=""0"" name=""Prompt"">" +
                                                    "                      <xs:complexType>" +
                                                    "                        <xs:sequence>" +
                                                    "                          <xs:element name=""Display"" type=""xs:string"" />" +
                                                    "                          <xs:element name=""PromptType"" type=""xs:int"" />" +
                                                    "                          <xs:element name=""Field"">" +
                                                    "                            <xs:complexType>" +
                                                    "                              <xs:sequence>" +
                                                    "                                <xs:element name=""Name"" type=""xs:string"" />" +
                                                    "                                <xs:element name=""Display"" type=""xs:string"" />" +
                                                    "                                <xs:element name=""DataType"" type=""xs:string"" />" +
                                                    "                                <xs:element name=""Required"" type=""xs:boolean"" />" +
                                                    "                              </xs:sequence>" +
                                                    "                            </xs:complexType>" +
                                                    "                          </xs:element>" +
                                                    "                        </xs:sequence>" +
                                                    "                      </xs:complexType>" +
                                                    "                    </xs:element>" +
                                                    "                  </xs:sequence>" +
                                                    "                </xs:complexType>" +
                                                    "              </xs:element>" +
                                                    "            </xs:sequence>" +
                                                    "          </xs:complexType>" +
                                                    "        </xs:element>" +
                                                    "      </xs:sequence>" +
                                                    "    </xs:complexType> " +
                                                    "<xs:unique name=""Constraint2"">" & vbNewLine &
                                                    "              <xs:selector xpath="".//OPERATION"" />" & vbNewLine &
                                                    "              <xs:field xpath=""Name"" />" & vbNewLine &
                                                    "              </xs:unique>  </xs:element>" +
                                                    "</xs:schema>"))
        ' A duplicate operation Name or a bad integer sends the read here; the error is reported
        ' and ManualOperation.xml is kept. A failed write is not caught.
        Try
            dsOperations.ReadXml([Global].Configuration.ConfigurationDataPath + "ManualOperation.xml")

        Catch ex As Exception
            If File.Exists([Global].Configuration.ConfigurationDataPath + "ManualOperation.xml") Then MsgBox(ex.Message) : Exit Sub
            ' The created file contains no sequences, and the editor starts from the empty tables
            ' the schema defined.
            dsOperations.WriteXml([Global].Configuration.ConfigurationDataPath + "ManualOperation.xml") 'doesnt exist yet. make a new one.
        End Try
        fOperations.DataPath = [Global].Configuration.ConfigurationDataPath
        fOperations.ManualOperationDataset = dsOperations
        fOperations.MdiParent = Me
        fOperations.Show()
    End Sub

    ''' <summary>
    ''' Loads StreamSampling.xml into an AdministrationStreamSample window with the same read,
    ''' create-if-missing and show steps as the other editors.
    ''' </summary>
    Private Sub ShowAdminForm_StreamSamplings()
        Dim fSamples As New AdministrationStreamSample
        Dim dsStreamSamples As New DataSet

        ' Each SAMPLING row keeps its trigger and indexing tags and trigger value as text, and
        ' SampleType and SampleInterval as integers, so an interval written as 2.5 or 10s fails
        ' the read. The schema allows one OUTPUTMAPPING per sampling. No unique constraint is
        ' declared, so two samplings with the same Name both load.
        dsStreamSamples.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>" + _
                                                    "<xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " + _
                                                    "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" + _
                                                    "  <xs:element name=""STREAMSAMPLINGS"">" + _
                                                    "    <xs:complexType>" + _
                                                    "      <xs:sequence>" + _
                                                    "        <xs:element name=""SAMPLING"">" + _
                                                    "          <xs:complexType>" + _
                                                    "            <xs:sequence>" + _
                                                    "              <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""TriggerTag"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""TriggerValue"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""IndexingTag"" type=""xs:string"" />" + _
                                                    "              <xs:element name=""SampleType"" type=""xs:int"" />" + _
                                                    "              <xs:element name=""SampleInterval"" type=""xs:int"" />" + _
                                                    "              <xs:element name=""OUTPUTMAPPING"">" + _
                                                    "                <xs:complexType>" + _
                                                    "                  <xs:sequence>" + _
                                                    "                    <xs:element name=""Name"" type=""xs:string"" />" + _
                                                    "                  </xs:sequence>" + _
                                                    "                </xs:complexType>" + _
                                                    "              </xs:element>" + _
                                                    "            </xs:sequence>" + _
                                                    "          </xs:complexType>" + _
                                                    "        </xs:element>" + _
                                                    "      </xs:sequence>" + _
                                                    "    </xs:complexType> " + " </xs:element>" + _
                                                    "</xs:schema>"))
        Try
            ' As with the other files, only a missing file leads to the write below, and an exception
            ' from that write reaches the caller.
            dsStreamSamples.ReadXml([Global].Configuration.ConfigurationDataPath + "StreamSampling.xml")

        Catch ex As Exception
            ' When the file exists, the reader's message is shown and the sampling editor is never
            ' displayed.
            If File.Exists([Global].Configuration.ConfigurationDataPath + "StreamSampling.xml") Then MsgBox(ex.Message) : Exit Sub
            dsStreamSamples.WriteXml([Global].Configuration.ConfigurationDataPath + "StreamSampling.xml") 'doesnt exist yet. make a new one.
        End Try

        ' The sampling editor gets its path and DataSet before Show, so they exist when its Load
        ' event runs.
        fSamples.DataPath = [Global].Configuration.ConfigurationDataPath
        fSamples.StreamSampleDataset = dsStreamSamples
        fSamples.MdiParent = Me

        fSamples.Show()
    End Sub


    ''' <summary>
    ''' Loads FileTemplate.xml and opens it in an AdministrationFileTemplate window, using the same
    ''' read-or-create steps as the other loaders. The DataSet is handed over through the
    ''' FileTemplates property.
    ''' </summary>
    Private Sub ShowAdminForm_FileTemplates()

        Dim frmFileTemplates As New AdministrationFileTemplate

        Dim dsTemplate As New DataSet
        ' Each FileTemplate has TemplateMapping and ChildTableMapping nested beneath it. The
        ' spaces at the start of the string pieces are whitespace between markup and do not affect
        ' parsing. A default of 0 on the xs:boolean columns AvailableAsUnitReport, CanDisable and
        ' CanUserOverride is the XML Schema form of False. TemplateType, DestinationIndex,
        ' OverrideHeight and OverrideWidth must be integers. WordOutputFormat, PrinterName,
        ' Printed, PrintConditional and DecimalPlaces may be left out. No unique constraint
        ' exists, so duplicate templates are not rejected on load.
        dsTemplate.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?>" +
                                            "            <xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" " +
                                            "xmlns:xs=""http:" + "//www.w3" + ".org/2001/XMLSchema"">" +
                                            "               <xs:element name=""DATASERVFILETEMPLATES"">" +
                                            "                 <xs:complexType>" +
                                            "                   <xs:sequence>" +
                                            "                     <xs:element name=""FileTemplate"">" +
                                            "                       <xs:complexType>" +
                                            "                         <xs:sequence>" +
                                            "                           <xs:element name=""TemplateType"" type=""xs:int"" />" +
                                            "                           <xs:element name=""TemplateFilePath"" type=""xs:string"" />" +
                                            "                           <xs:element name=""Description"" type=""xs:string"" />" +
                                            "                           <xs:element name=""TemplateDestinationPath"" type=""xs:string"" />" +
                                            "                          <xs:element name=""ReadSchema"" type=""xs:boolean"" />" +
                                            "                           <xs:element name=""WriteSchema"" type=""xs:boolean"" />" +
                                            "                           <xs:element minOccurs=""0"" name=""WordOutputFormat"" type=""xs:int"" />" +
                                            "                           <xs:element minOccurs=""0"" name=""PrinterName"" type=""xs:string"" />" +
                                            "                           <xs:element minOccurs=""0"" name=""Printed"" type=""xs:boolean"" />" +
                                            "                           <xs:element minOccurs=""0"" name=""PrintConditional"" type=""xs:string"" />" +
                                            "                           <xs:element default=""0"" name=""AvailableAsUnitReport"" type=""xs:boolean"" />" +
                                            "                           <xs:element name=""TemplateMapping"">" +
                                            "                             <xs:complexType>" +
                                            "                               <xs:sequence>" +
                                            "                                 <xs:element name=""Source"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""DestinationIdentifier"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""DestinationIndex"" type=""xs:int"" />" +
                                            "                                 <xs:element name=""Destination"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""SampleValue"" type=""xs:string"" />" +
                                            "                                 <xs:element minOccurs=""0"" name=""DecimalPlaces"" type=""xs:int"" />" +
                                            "                                 <xs:element default=""0"" name=""CanDisable"" type=""xs:boolean"" />" +
                                            "                                 <xs:element default=""0"" name=""CanUserOverride"" type=""xs:boolean"" />" +
                                            "                               </xs:sequence>" +
                                            "                             </xs:complexType>" +
                                            "                           </xs:element>" +
                                            "                           <xs:element name=""ChildTableMapping"">" +
                                            "                             <xs:complexType>" +
                                            "                               <xs:sequence>" +
                                            "                                 <xs:element name=""ChildTable"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""ChildTableLinkField"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""CircuitIDTag"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""GraphOptionsFile"" type=""xs:string"" />" +
                                            "                                 <xs:element name=""OverrideHeight"" type=""xs:int"" />" +
                                            "                                 <xs:element name=""OverrideWidth"" type=""xs:int"" />" +
                                            "                                 <xs:element name=""ImageTitle"" type=""xs:string"" />" +
                                            "                               </xs:sequence>" +
                                            "                             </xs:complexType>" +
                                            "                           </xs:element>" +
                                            "                         </xs:sequence>" +
                                            "                       </xs:complexType>" +
                                            "                     </xs:element>" +
                                            "                   </xs:sequence>" +
                                            "                 </xs:complexType>" +
                                            "               </xs:element>             </xs:schema>"))
        Try
            ' A read failure, such as a TemplateType or DestinationIndex that is not an integer,
            ' is reported and FileTemplate.xml is kept.
            dsTemplate.ReadXml([Global].Configuration.ConfigurationDataPath + "FileTemplate.xml")

        Catch ex As Exception
            If File.Exists([Global].Configuration.ConfigurationDataPath + "FileTemplate.xml") Then MsgBox(ex.Message) : Exit Sub
            ' The created file lists no templates, so the editor opens with empty tables.
            dsTemplate.WriteXml([Global].Configuration.ConfigurationDataPath + "FileTemplate.xml") 'doesnt exist yet. make a new one.
        End Try
        frmFileTemplates.DataPath = [Global].Configuration.ConfigurationDataPath
        frmFileTemplates.FileTemplates = dsTemplate
        frmFileTemplates.MdiParent = Me
        frmFileTemplates.Show()
    End Sub

#End Region 'Configuration


#End Region 'End DATASERV Configuration IDE


End Class
