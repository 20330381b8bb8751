' Adds the console form's event handlers, mostly for diagnostic and test tools opened from the
' menu. The Load handler subscribes the form to redirected errors. The Shown handler then reads
' customization flags, reveals or builds the matching menu entries, and starts the bus monitoring
' routines. The Plugins menu is rebuilt from PluginManager each time it opens, and the remaining
' handlers open utility forms or send test requests through the main program's request functions.
' Several forms are opened as MDI children of this form, while others open as free top-level
' windows.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Net.Sockets
Imports System.Deployment
Imports System.IO
Imports BeltadorAdministration.Split
Imports BeltadorCommandLine
Imports BeltadorCycle
Imports BeltadorData
Imports BeltadorData.DB
Imports BeltadorData.History
Imports BeltadorData.SQL
Imports AlveZa.Configuration
Imports BeltadorImport
Imports BeltadorLog
Imports BeltadorManualOperations
Imports BeltadorMessaging
Imports BeltadorNeighborhood
Imports BeltadorParseEngine
Imports BeltadorPlugin
Imports BeltadorPLC
Imports BeltadorPLC.Device.OnOffDevice
Imports BeltadorPLC.Util
Imports BeltadorKeyComponent
Imports BeltadorFileTemplate
Imports BeltadorLookup
Imports BeltadorScanning
Imports BeltadorScheduledTasks
Imports BeltadorSecurity
Imports BeltadorTag
Imports BeltadorTetraCOMM
Imports BeltadorTranslation
Imports AlveZa.Global
Imports AlveZa.Forms.Utility
Imports BeltadorCommunications
Imports BeltadorOptionCodes
Imports AlveZa.Redirect
Imports BeltadorEnvironment
Imports BeltadorSampling
Imports BeltadorCycle.FiniteStateMachine
Imports BeltadorCustomizations
Imports BeltadorNotification
Imports AlveZa.Forms
Imports BeltadorHybridUI
Imports BeltadorWatchdog
Imports AlveZa.DataSet
Imports BeltadorLog.Sql
Imports BeltadorData.History.FailureSignatures
Imports BeltadorGraphics
Imports BeltadorComponents

Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    Private Sub RequestMonitorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RequestMonitorToolStripMenuItem.Click
        ' Opened as a free top-level window rather than an MDI child, so it is not clipped to the
        ' console's client area.
        Dim monitorForm As New RequestMonitor()
        monitorForm.Show()
    End Sub

    Private Sub LeakPromptTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LeakPromptTestToolStripMenuItem.Click
        ' With no leak prompts loaded, the click does nothing.
        If AllBeltadorLeakPrompts.Count > 0 Then
            ' The change below is made on the object returned by Functions.Clone rather than on
            ' the list entry itself.
            Dim lp = DirectCast(Functions.Clone(AllBeltadorLeakPrompts(0)), BeltadorCycle.LeakPrompt)

            ' Forces the test prompt onto circuit 1, whatever circuit the first configured prompt
            ' uses.
            lp.CircuitID = 1

            IssueLeakPromptRequest(lp, Nothing)
        End If

    End Sub

    Private Sub OpenBrirariaTestForm()

        Dim frm = New frmDeleteMeBrirariaTest

        frm.Show()

    End Sub

    ''' <summary>
    ''' Despite its name, this handles Shown, so it runs after frmBeltaDorConsole_Load_1 (bound to
    ''' Load) has already subscribed the form to redirected errors.
    ''' </summary>
    Private Sub frmBeltaDorConsole_Load(sender As Object, e As EventArgs) Handles Me.Shown

        Dim custom = BeltadorCustomizations.CustomizationHandler.GetInstance()
        ' The shared handler is pointed at Customizations.xml in the configuration data path
        ' before any IsEnabled query below.
        custom.FilePath = Path.Combine(AlveZa.Global.Configuration.ConfigurationDataPath, "Customizations.xml")


        ' This flag only reveals three menu items that already exist. The blocks after it create
        ' new entries under the customization utilities menu.
        If custom.IsEnabled("TETRA WINDOW ENABLE") Then
            Me.mnuTetraComms.Visible = True
            Me.mnuOracleTests.Visible = True
            Me.seperatorTetraComms.Visible = True
        End If

        ' Each enabled flag makes the parent menu visible and appends its own entry, so two
        ' enabled flags give two entries under one menu.
        If custom.IsEnabled("ISO_15765_DPA_5") Then
            Me.CustomizationUtilitiesToolStripMenuItem.Visible = True

            Dim items As New ToolStripMenuItem("ISO 15765 DPA-5 Test Form")
            ' The lambda ignores its sender and event arguments and just opens the test form on
            ' each click.
            AddHandler items.Click, New EventHandler(Sub(sender2, e2) modEngineCustomizations.OpenISO15765TestForm())

            Me.CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(items)

        End If

        If custom.IsEnabled("BRIRARIA DB INTERFACE") Then
            Me.CustomizationUtilitiesToolStripMenuItem.Visible = True

            Dim items As New ToolStripMenuItem("BRIRARIA DB INTERFACE")
            AddHandler items.Click, New EventHandler(Sub(sender2, e2) OpenBrirariaTestForm())

            Me.CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(items)
        End If

        If custom.IsEnabled("MISATIX - UseMISATIXInterfaceDLL") Then
            Me.CustomizationUtilitiesToolStripMenuItem.Visible = True

            Dim items As New ToolStripMenuItem("MISATIX - UseMISATIXInterfaceDLL - Test")
            ' The inner lambda is invoked immediately inside the click handler, so every click
            ' runs the test with the fixed argument "123456".
            AddHandler items.Click, New EventHandler(Sub(sender2, e2) Call (Sub() modEngineCustomizations_MISATIX.TestMISATIX("123456"))())

            Me.CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(items)
        End If

        If custom.IsEnabled("Drarivia_AMS") Then
            Me.CustomizationUtilitiesToolStripMenuItem.Visible = True

            Dim items As New ToolStripMenuItem("AMS - Test")
            ' A new test form instance is created and shown on every click, so repeated clicks
            ' give several windows.
            AddHandler items.Click, New EventHandler(Sub(sender2, e2) Call (Sub()

                                                                                Dim frm As New BeltadorCustomizations.Drarivia.Texas.AmsTestForm
                                                                                frm.Show()

                                                                            End Sub)())

            Me.CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(items)
        End If

        If custom.IsEnabled("SubzeroRecipeTest") Then
            Me.mnuStepperValve.Visible = True
        End If


        ' ISO 15765 monitoring is started without a flag check. A failure is logged as a
        ' CustomizationError at Info level so the rest of this handler still runs.
        Try

            modEngineCustomizations.BeginISO15765Monitoring()

        Catch ex As Exception

            AllBeltadorLog.AddLogItem($"Failure in ISO 15765 - {ex.Message}", LogItem.BeltadorEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)

        End Try

        Try

            ' RP1210 monitoring starts only when its flag is set, and it runs on the thread pool
            ' so the UI thread is not held. The Catch covers only the flag check and the
            ' scheduling, because the task is not awaited.
            If (BeltadorCustomizations.CustomizationHandler.GetInstance().IsEnabled("RP1210_DPA_5")) Then

                Dim monitorThread As Task = Task.Run(Sub() modEngineCustomizations_RP1210.BeginRP1210Monitoring())

            End If

        Catch ex As Exception

            AllBeltadorLog.AddLogItem($"Failure in RP1210 - {ex.Message}", LogItem.BeltadorEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)

        End Try

    End Sub

    Private Sub mnuTetraComms_Click(sender As Object, e As EventArgs) Handles mnuTetraComms.Click

        Dim ds As New System.Data.DataSet
        ' The inline schema defines ENVIRONMENT as a list of ENVIRONMENTITEM rows with required
        ' Name, Value, Display and DataType and optional Location, RangeValidationMin and
        ' RangeValidationMax. The schema must be loaded before ReadXml so the table columns follow
        ' it.
        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        ' Plain concatenation is used here instead of Path.Combine, so ConfigurationDataPath must
        ' already end with a directory separator for Environment.xml to be found.
        ds.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "Environment.xml")

        Dim tetra As New BeltadorTetraCOMM.Forms.TetraUtilityForm()
        tetra.MdiParent = Me
        ' Communication events the utility form raises are routed to the customization module's
        ' handler before the form is shown.
        AddHandler tetra.CommEventRequested, AddressOf modEngineCustomizations.DoCustomTetraCommEvent

        tetra.ShowUtilities(ds)

    End Sub

    ''' <summary>
    ''' This has no Handles clause. The customization menu entry instead reaches the same form
    ''' through OpenBrirariaTestForm.
    ''' </summary>
    Private Sub BrirariaTestToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Dim frm = New frmDeleteMeBrirariaTest

        frm.Show()

    End Sub

    Private Sub mnuOracleTests_Click(sender As Object, e As EventArgs) Handles mnuOracleTests.Click
        Dim frm = New FendenoOracleTests()

        frm.MdiParent = Me

        frm.Show()
    End Sub

    Private Sub VideoToolToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles VideoToolToolStripMenuItem.Click
        Dim ds As New System.Data.DataSet
        ' The schema defines a Triggers root holding Trigger elements, each with a Tag and a Val
        ' child, which the recording viewer receives as its table layout.
        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""UTF-8""?><xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" elementFormDefault=""qualified"" attributeFormDefault=""unqualified"">          <!-- XML Schema Generated from XML Document on Fri Jun 23 2017 10:03:50 GMT-0400 (Eastern Daylight Time) -->          <!-- with XmlGrid.net Free Online Service http://xmlgrid.net -->       <xs:element name=""Triggers"">              <xs:complexType>                     <xs:sequence>                            <xs:element name=""Trigger"">                                   <xs:complexType>                                          <xs:sequence>                                                 <xs:element name=""Tag""></xs:element>                                                 <xs:element name=""Val""></xs:element>                                             </xs:sequence>                                      </xs:complexType>                               </xs:element>                        </xs:sequence>                 </xs:complexType>          </xs:element>   </xs:schema>"))
        Try
            ' If Video.xml cannot be read, for example because it does not exist yet, the
            ' still-empty DataSet is written to that path. The next open then finds a file shaped
            ' by the schema.
            ds.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath + "Video.xml")

        Catch ex As Exception
            ds.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath + "Video.xml")

        End Try

        ' The viewer receives both the configuration folder and the trigger DataSet loaded above.
        Dim viewer = New BeltadorComponents.Video.RecordingViewer(AlveZa.Global.Configuration.ConfigurationDataPath, ds)
        viewer.MdiParent = Me
        viewer.Show()
    End Sub

    Private Async Sub LeakLocationsPromptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LeakLocationsPromptToolStripMenuItem.Click

    End Sub

    Private Sub ExpressionDesignerToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ExpressionDesignerToolStripMenuItem.Click
        ' The designer is given GetPLCValue as a delegate, so it reads PLC values through this
        ' program's lookup.
        Dim ExpressionDesign As New ExpressionDesigner(AddressOf GetPLCValue)
        ExpressionDesign.Show()
    End Sub

    Private Async Sub RulesUpdatedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RulesUpdatedToolStripMenuItem.Click

        Dim rulesForm = New BeltadorRulesUpdateForm

        ' The request runs on the thread pool so the UI stays responsive. After Await, the handler
        ' resumes on the UI thread.
        Await Task.Run(Sub() modMainProgram.IssueRulesUpdatedRequest(New RulesUpdateRequest, Nothing))

    End Sub

    Private Sub InputPromptTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InputPromptTestToolStripMenuItem.Click

        Dim BarCodeText As String = "Test Prompt"
        ' One GUID serves both as part of the operation's name and as its CommandGUID, so the two
        ' identify the same test prompt.
        Dim CommandGUID As String = Guid.NewGuid.ToString

        ' The trigger arguments "LITERAL::1" and "1" and the prompt type are passed as-is to the
        ' Operation constructor.
        Dim op As New Operation("Prompt " + CommandGUID, BeltadorCycle.Operation.OperationType.Prompt_OK, BarCodeText, BeltadorCycle.Operation.TriggerTypes.PLCValue, "LITERAL::1", "1", BarCodeText, Prompt.PromptTypes.PasswordYes_No, "")
        op.CommandGUID = CommandGUID

        IssueOperationRequest(op, Nothing)

    End Sub

    Private Sub DropFilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DropFilesToolStripMenuItem.Click

        Dim DropFilesForm = New FileDropForm(AlveZa.Global.Configuration.ConfigurationDataPath)

        DropFilesForm.StartPosition = FormStartPosition.CenterParent

        DropFilesForm.MdiParent = Me
        DropFilesForm.Show()

    End Sub

    Private Sub PerformancePoolToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PerformancePoolToolStripMenuItem.Click
        ' The form is handed the main program's shared PerformanceMonitor, so it shows live pool
        ' data rather than a copy it creates.
        Dim PerformanceMonitorFormObject As New BeltadorComponents.Performance.PerformanceMonitorForm(modMainProgram.PerformanceMonitor)

        PerformanceMonitorFormObject.Show()
    End Sub

    ''' <summary>
    ''' Each error pushed through the redirect channel is logged as a GenericLoggedError at Info
    ''' level, with the general message as the entry text and the detail and stack trace attached.
    ''' </summary>
    Sub DirectedErrorReceived(directedError As DirectedError) Implements IRedirectListener.DirectedErrorReceived

        AllBeltadorLog.AddLogItem(directedError.GeneralMessage, LogItem.BeltadorEvents.GenericLoggedError, directedError.ErrorMessage, directedError.StackTrace, LogLevel.Info)

    End Sub

    Private Sub frmBeltaDorConsole_Load_1(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Because Load fires before Shown, this subscription is in place before the customization
        ' monitoring in the Shown handler starts.
        Redirect.ErrorConsumer.Subscribe(Me)

    End Sub

    Private Async Sub AnalogCalibrationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnalogCalibrationsToolStripMenuItem.Click

        Dim AnalogCalibrationPromptObject = AllBeltadorCalibrationPrompts("TESTCALIB")

        ' The UI thread stays free while the calibration prompt is pending. The handler resumes
        ' when IssueCalibrationPromptRequestWithResponse completes.
        Dim Response As CalibrationPromptResponse = Await modMainProgram.IssueCalibrationPromptRequestWithResponse(AnalogCalibrationPromptObject, Nothing)

    End Sub

    Private Async Sub LegacyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LegacyToolStripMenuItem.Click

        Dim ea As New Prompt
        ea.MESBarcode = True
        ea.MessageDetail = "TEST MESSAGE 1"

    End Sub

    Private Async Sub NewFormToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NewFormToolStripMenuItem.Click

    End Sub

    Private Sub SerialTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SerialTestToolStripMenuItem.Click

        Dim serialTest As New SerialUtil
        serialTest.Show()

    End Sub

    Private Sub PluginViewerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PluginViewerToolStripMenuItem.Click


    End Sub

    Private Sub DataImporterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DataImporterToolStripMenuItem.Click

        Dim importer As New ImporterForm()
        importer.Show()

    End Sub

    Private Async Sub FileTemplateTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileTemplateTestToolStripMenuItem.Click

    End Sub

    Private Sub mnuStepperValve_Click(sender As Object, e As EventArgs) Handles mnuStepperValve.Click
        Dim StepperValve As New BeltadorEngineerTools.Stepper
        StepperValve.MdiParent = Me
        StepperValve.Show()

    End Sub

    Private Sub PluginsToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles PluginsToolStripMenuItem.DropDownOpening

        ' The menu is rebuilt each time it opens. Clearing it and re-adding the fixed viewer item
        ' and separator keeps plugin entries from piling up.
        PluginsToolStripMenuItem.DropDownItems.Clear()
        PluginsToolStripMenuItem.DropDownItems.Add(PluginViewerToolStripMenuItem)
        PluginsToolStripMenuItem.DropDownItems.Add(ToolStripSeparator22)

        PluginManager.Plugins.ForEach(
            Sub(plugin As AbstractPlugin)

                ' The method is looked up on the concrete plugin type. If only a base class
                ' defines OnUserExecute, DeclaringType differs from the plugin type and that
                ' plugin gets no menu entry.
                Dim execMethod = plugin.GetType().GetMethod("OnUserExecute")

                ' Return leaves the lambda for this plugin only, so ForEach carries on with the
                ' next one. For example, a plugin that overrides OnUserExecute and has PluginData
                ' named "Foo" yields a "Foo" item, while one that inherits the method yields none.
                If execMethod.DeclaringType <> plugin.GetType() Then Return

                For Each Attr As Attribute In Attribute.GetCustomAttributes(plugin.GetType)

                    ' Select Case True tests each attribute's type. Only a PluginData attribute
                    ' produces a menu item.
                    Select Case True
                        Case TypeOf Attr Is PluginData

                            Dim pluginInfo = DirectCast(Attr, PluginData)

                            Dim item As New ToolStripMenuItem(pluginInfo.Name)

                            ' The lambda captures this iteration's plugin, so each menu item runs
                            ' its own plugin's OnUserExecute.
                            AddHandler item.Click,
                                Sub(sender2, e2)
                                    plugin.OnUserExecute()
                                End Sub

                            PluginsToolStripMenuItem.DropDownItems.Add(item)

                            ' Returning after the first PluginData attribute limits each plugin to
                            ' one menu entry, even if more matching attributes are present.
                            Return

                    End Select

                Next

            End Sub)


    End Sub

    Private Sub SoundTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SoundTestToolStripMenuItem.Click

        Try
            Dim fileName As String = ""
            Using soundFileDialog As New OpenFileDialog()
                ' If the dialog is cancelled, nothing is sent. Using disposes the dialog on every
                ' path.
                Dim Result = soundFileDialog.ShowDialog()

                If (Result = DialogResult.OK) Then
                    ' The chosen file path goes into a BeltadorSound, and Nothing is passed as the
                    ' second argument of the play request.
                    IssuePlaySound(New BeltadorSound(soundFileDialog.FileName), Nothing)
                End If
            End Using

        Catch ex As Exception

            Dim messageBoxDisplay As New MessageDisplay("Could not issue play sound.", Theme.Themes.Error, ButtonType.Okay, Nothing)
            ' Any failure while picking or issuing the sound is logged at Info level instead of
            ' propagating out of the click handler.
            AllBeltadorLog.AddLogItem("Could not issue play sound.", LogItem.BeltadorEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)

        End Try

    End Sub

    Private Async Sub PeriodicBackupsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PeriodicBackupsToolStripMenuItem.Click

    End Sub

    Private Sub GenerateTranslationCSVToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerateTranslationCSVToolStripMenuItem.Click
        Try

        Catch ex As Exception

        End Try

    End Sub

    Private Sub AnalyticsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnalyticsToolStripMenuItem.Click
        Dim apf As New AnalyticsPrompt
        ' Shown modally, so the console waits until the analytics prompt closes.
        apf.ShowDialog()


    End Sub

    Private Sub DataDumpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DataDumpToolStripMenuItem.Click
        Dim Dump As New DataDump
        ' The dump form is given the port this program listens on.
        Dump.DisplayForm(iListenPort)

    End Sub

    Private Sub HypotSetupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HypotSetupToolStripMenuItem.Click
        Dim Hypot As New BeltadorPLC.Device.Hypot.HypotSetup()
        Hypot.Show()

    End Sub

    Private Sub ScreenGrabTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ScreenGrabTestToolStripMenuItem.Click
        ' The screen request runs on a worker thread. The confirmation box therefore appears only
        ' after RequestScreenFromAllHMI returns, and it is shown from that worker thread.
        Task.Run(
            Sub()

                modMainProgram.RequestScreenFromAllHMI("TEST")

                MessageBox.Show("Request(s) Sent.")

            End Sub)

    End Sub

    Private Async Sub SnifferTestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SnifferTestsToolStripMenuItem.Click

    End Sub


    Private Sub FileUploadTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadTestToolStripMenuItem.Click

        ' A new, default FileUploadRequest is issued with Nothing as the second argument.
        modFileUpload.IssueFileUploadRequest(New AlveZa.Global.Models.FileUploadRequest(), Nothing)

    End Sub

    Private Sub RepairHistoryFromScanItemsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RepairHistoryFromScanItemsToolStripMenuItem.Click
        Dim repair As New frmFixHistoryFromScanItems
        repair.MdiParent = Me
        repair.Show()

    End Sub

    Private Async Sub FileUploadConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadConfigurationToolStripMenuItem.Click

        Try
        ' The schema is located relative to the process working directory, not the configuration
        ' data path, so it depends on where the program was started from.
        Dim s = Directory.GetCurrentDirectory

        Dim scm As String
        Dim result As List(Of String)

        Using fileStream As Stream = File.Open(Path.Combine(s, "CSDUpload.xsd"), FileMode.Open)

            Using reader As New StreamReader(fileStream)

                scm = reader.ReadToEnd()

            End Using

        End Using

        ' A sample upload file at a fixed absolute path is read and parsed with the schema text
        ' loaded above.
        Using fileStream As Stream = File.Open("C:\Beltador\SampleCustomer\reservoir\uploads\0e14bac0-3371-463f-86ff-dbcc5c34a6ce#2018-04-09_20-30-44.xml", FileMode.Open)

            Using reader As New StreamReader(fileStream)

                Dim content = reader.ReadToEnd()
                ' The schema and file content are both passed as strings. The tag list returned is
                ' held in result.
                result = Await modFileUpload.ReadFromStreamToTagListAsync(scm, content, Nothing)

            End Using

        End Using

        Catch ex As Exception

            ' A missing schema or sample file, or a parse failure, ends up here and is logged
            ' instead of escaping the Async Sub.
            AllBeltadorLog.AddLogItem("Could not read file upload configuration.", LogItem.BeltadorEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)

        End Try

    End Sub

    Private Sub FluidCalibrationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FluidCalibrationToolStripMenuItem.Click

        Dim calibrationForm As New AdministrationCalibration
        ' DataPath is set before Show so the calibration form has its folder when it opens.
        calibrationForm.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath
        calibrationForm.MdiParent = Me
        calibrationForm.Show()

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer components are released only on an explicit dispose, not when called from
            ' finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally, so the base form is disposed even if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
