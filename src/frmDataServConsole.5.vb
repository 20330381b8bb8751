' Holds the console's menu handlers, which mostly open administration, test and utility windows,
' some as MDI children of the console and others as free-standing windows, and issue test requests
' (leak prompt, operation prompt, sound, screen grab, file upload) through methods defined
' elsewhere in the class. Two handlers run at startup. On Load, the form subscribes itself to
' ErrorConsumer so redirected errors reach DirectedErrorReceived and the log. On Shown, it reads
' Customizations.xml to reveal menus and add customization test items, then starts ISO 15765 and,
' when enabled, RP1210 monitoring. The Plugins drop-down is rebuilt from the loaded plugins each
' time it opens.
Imports System.IO
Imports DataservComponents
Imports DataservComponents.Performance
Imports DataservComponents.Video
Imports DataservCustomizations
Imports DataservCycle
Imports AlveZa.Redirect
Imports DataservEngineerTools
Imports DataservMessaging
Imports DataservParseEngine
Imports DataservPLC.Util
Imports DataservPlugin
Imports DataservPlugin.PluginManager
Imports DataservTetraCOMM.Forms

Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements IRedirectListener

    Private Sub InficonsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InficonsToolStripMenuItem1.Click
        ' The device administration window gets the configuration data path before it is shown and
        ' is hosted inside the console as an MDI child.
        Dim form As New AdministrationGBIPDevice
        form.DataPath = [Global].Configuration.ConfigurationDataPath
        form.MdiParent = Me
        form.Show()
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles SerialToolStripMenuItem.Click
        ' No MdiParent is set, so the serial tool opens as a free-standing window that can be
        ' moved outside the console.
        Dim serialTool As New DataservEngineerTools.SerialTool
        serialTool.Show()
    End Sub

    Private Sub SendTestMailToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendTestMailToolStripMenuItem.Click
        Dim testMail As New frmTestMail
        testMail.MdiParent = Me
        testMail.Show()
    End Sub

    Private Async Sub MailToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub NotificationMainScreenToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub ExtractBackupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExtractBackupToolStripMenuItem.Click
        Dim form As New BackupZipHandler
        form.Show()
    End Sub

    Private Async Sub DataSourcesToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Async Sub RulesToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Async Sub AliasToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub RestoreFilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestoreFilesToolStripMenuItem.Click
        Dim form As New AdministrationRestore
        form.Show()
    End Sub

    Private Sub RegisterSpyToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim form As New RegisterSpy
        form.Show()
    End Sub

    Private Sub BarCodesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BarCodesToolStripMenuItem.Click
        Dim form As New AdministrationBarCode
        form.Show()
    End Sub

    Private Sub ModbusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ModbusToolStripMenuItem.Click
        ' This form is handed the AllDataservModDevices collection held by the console rather than
        ' a data path.
        Dim form As New AdministrationModbus(AllDataservModDevices)
        form.MdiParent = Me
        form.Show()
    End Sub

    Private Sub RequestMonitorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RequestMonitorToolStripMenuItem.Click
        Dim form As New Global.AlveZa.Forms.Utility.RequestMonitor
        form.Show()
    End Sub

    Private Sub LeakPromptTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LeakPromptTestToolStripMenuItem.Click
        ' The test only runs when at least one leak prompt is configured; the first one is used as
        ' the template.
        If AllDataservLeakPrompts.Count > 0 Then
            ' CircuitID is set on the object returned by [Global].Functions.Clone, cast back to
            ' LeakPrompt, rather than directly on the list entry.
            Dim promptRequest As LeakPrompt = DirectCast([Global].Functions.Clone(AllDataservLeakPrompts(0)), LeakPrompt)
            promptRequest.CircuitID = 1
            IssueLeakPromptRequest(promptRequest, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' This is the target of the BRIRARIA DB INTERFACE item added at load. VB relaxed delegate
    ''' conversion lets this parameterless Sub serve as a Click handler.
    ''' </summary>
    Private Sub OpenBrirariaTestForm()
        Dim brirariaTest As New frmDeleteMeBrirariaTest
        brirariaTest.Show()
    End Sub

    Private Sub frmDataServConsole_Load(sender As Object, e As EventArgs) Handles Me.Shown
        ' FilePath must be set on the shared handler before any IsEnabled query, so that every key
        ' checked below is read from Customizations.xml in the configuration data path.
        Dim handler = CustomizationHandler.GetInstance()
        handler.FilePath = Path.Combine([Global].Configuration.ConfigurationDataPath, "Customizations.xml")
        ' The Tetra key reveals three items together: the Tetra menu, the Oracle tests menu and
        ' their separator. Nothing here hides them again.
        If handler.IsEnabled("TETRA WINDOW ENABLE") = True Then
            Me.mnuTetraComms.Visible = True
            Me.mnuOracleTests.Visible = True
            Me.seperatorTetraComms.Visible = True
        End If

        ' Each customization block below makes the Customization Utilities parent visible and
        ' appends one item, so with several keys enabled the items appear in the order of these
        ' checks. Shown is raised only the first time the form is displayed, so they are not added
        ' twice.
        If handler.IsEnabled("ISO_15765_DPA_5") Then
            CustomizationUtilitiesToolStripMenuItem.Visible = True
            Dim menu2 As New ToolStripMenuItem("ISO 15765 DPA-5 Test Form")
            AddHandler menu2.Click, AddressOf OpenISO15765TestForm
            CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(menu2)
        End If

        If handler.IsEnabled("BRIRARIA DB INTERFACE") Then
            CustomizationUtilitiesToolStripMenuItem.Visible = True
            Dim brirariaTestMenu As New ToolStripMenuItem("BRIRARIA DB INTERFACE")
            AddHandler brirariaTestMenu.Click, AddressOf OpenBrirariaTestForm
            CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(brirariaTestMenu)
        End If

        If handler.IsEnabled("MISATIX - UseMISATIXInterfaceDLL") Then
            CustomizationUtilitiesToolStripMenuItem.Visible = True
            Dim testMenu As New ToolStripMenuItem("MISATIX - UseMISATIXInterfaceDLL - Test")
            ' The lambda passes the fixed argument "123456" to TestMISATIX on every click.
            AddHandler testMenu.Click, Sub()
                                           TestMISATIX("123456")
                                       End Sub
            CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(testMenu)
        End If

        If handler.IsEnabled("Drarivia_AMS") Then
            CustomizationUtilitiesToolStripMenuItem.Visible = True
            Dim testMenu As New ToolStripMenuItem("AMS - Test")
            ' A new AmsTestForm is created on each click and shown without an MDI parent.
            AddHandler testMenu.Click, Sub()
                                           Dim form As New DataservCustomizations.Drarivia.Texas.AmsTestForm
                                           form.Show()
                                       End Sub
            CustomizationUtilitiesToolStripMenuItem.DropDownItems.Add(testMenu)
        End If

        If handler.IsEnabled("BrinenexRecipeTest") Then
            Me.mnuStepperValve.Visible = True
        End If

        ' ISO 15765 monitoring is started whatever the ISO_15765_DPA_5 key says. A failure is
        ' logged as a CustomizationError and does not stop the RP1210 step below.
        Try
            AlveZa.modEngineCustomizations.BeginISO15765Monitoring()
        Catch ex As Exception
            AllDataservLog.AddLogItem($"Failure in ISO 15765 - {ex.Message}", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            If CustomizationHandler.GetInstance().IsEnabled("RP1210_DPA_5") = True Then
                ' HardwareMain_RP1210 is started on a thread-pool task that is not awaited, and
                ' BeginRP1210Monitoring runs immediately afterward on the UI thread. The Catch
                ' below only sees exceptions raised synchronously here, not those thrown inside
                ' the task.
                Task.Run(AddressOf AlveZa.modEngineCustomizations_RP1210.HardwareMain_RP1210)
                AlveZa.modEngineCustomizations_RP1210.BeginRP1210Monitoring()
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem($"Failure in RP1210 - {ex.Message}", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Sub

    Private Sub mnuTetraComms_Click(sender As Object, e As EventArgs) Handles mnuTetraComms.Click

        ' The schema is loaded before the data so that ReadXml fills tables shaped by it:
        ' ENVIRONMENTITEM rows with Name, Value, Display and DataType, plus optional Location and
        ' range limits.
        Dim ds As New DataSet()

        ' Load the XSD...    
        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        ' Load the XML...
        ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")

        Dim form As New TetraUtilityForm
        form.MdiParent = Me
        ' The handler is attached before ShowUtilities runs, so comm events requested by the
        ' utility form reach DoCustomTetraCommEvent from the moment it is displayed.
        AddHandler form.CommEventRequested, AddressOf DoCustomTetraCommEvent
        form.ShowUtilities(ds)
    End Sub

    Private Sub BrirariaTestToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim brirariaTest As New frmDeleteMeBrirariaTest
        brirariaTest.Show()
    End Sub

    Private Sub mnuOracleTests_Click(sender As Object, e As EventArgs) Handles mnuOracleTests.Click
        Dim form As New FendenoOracleTests
        form.MdiParent = Me
        form.Show()

    End Sub

    Private Sub VideoToolToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles VideoToolToolStripMenuItem.Click
        ' create a DataSet and give it a schema
        Dim ds As DataSet = New DataSet()
        ' The schema describes a Triggers root holding Trigger elements, each with a Tag and a
        ' Val, so the viewer gets that table layout even when the file is missing.
        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""UTF-8""?><xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" elementFormDefault=""qualified"" attributeFormDefault=""unqualified"">          <!-- XML Schema Generated from XML Document on Fri Jun 23 2017 10:03:50 GMT-0400 (Eastern Daylight Time) -->          <!-- with XmlGrid.net Free Online Service http://xmlgrid.net -->       <xs:element name=""Triggers"">              <xs:complexType>                     <xs:sequence>                            <xs:element name=""Trigger"">                                   <xs:complexType>                                          <xs:sequence>                                                 <xs:element name=""Tag""></xs:element>                                                 <xs:element name=""Val""></xs:element>                                             </xs:sequence>                                      </xs:complexType>                               </xs:element>                        </xs:sequence>                 </xs:complexType>          </xs:element>   </xs:schema>"))

        Dim recViewer As RecordingViewer
        ' read from an XML file
        Try
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Video.xml")
        Catch ex As Exception
            ' A missing Video.xml is created from the still-empty DataSet. Any other read failure
            ' is logged and the existing file is left in place. The viewer then opens with no
            ' triggers.
            If System.IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Video.xml") Then
                AllDataservLog.AddLogItem("Could not read Video.xml.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
            Else
                ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Video.xml")
            End If
        End Try

        ' The viewer receives the data path and the DataSet, which is empty whenever the read
        ' above failed.
        recViewer = New RecordingViewer([Global].Configuration.ConfigurationDataPath, ds)
        recViewer.MdiParent = Me
        recViewer.Show()
    End Sub

    Private Async Sub LeakLocationsPromptToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub


    Private Sub ExpressionDesignerToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ExpressionDesignerToolStripMenuItem.Click
        ' The designer is given a delegate to modMainProgram.ExpressionAcquireValue, so values
        ' referenced in expressions are resolved through that function.
        Dim expressionForm As New ExpressionDesigner(AddressOf modMainProgram.ExpressionAcquireValue)
        expressionForm.Show()
    End Sub

    Private Async Sub RulesUpdatedToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub InputPromptTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InputPromptTestToolStripMenuItem.Click
        Dim message As String = "Test Prompt"
        ' One new GUID serves as both the operation name suffix and its CommandGUID, so each click
        ' issues a distinct operation. For example, "Prompt 3f2b…" pairs with CommandGUID "3f2b…".
        Dim testOperationGUID As String = Guid.NewGuid.ToString
        Dim testOperation As New Operation("Prompt " & testOperationGUID, Operation.OperationType.Prompt_OK, message, Operation.TriggerTypes.PLCValue, "LITERAL::1", "1", message, Prompt.PromptTypes.PasswordYes_No, "")
        testOperation.CommandGUID = testOperationGUID
        IssueOperationRequest(testOperation, Nothing)
    End Sub

    Private Sub DropFilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DropFilesToolStripMenuItem.Click
        Dim dropForm As New FileDropForm([Global].Configuration.ConfigurationDataPath)
        dropForm.StartPosition = FormStartPosition.CenterParent
        dropForm.MdiParent = Me
        dropForm.Show()
    End Sub

    Private Sub PerformancePoolToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PerformancePoolToolStripMenuItem.Click
        ' The monitor form is given the PerformanceMonitor instance held by the console, so it
        ' shows that pool rather than a new one.
        Dim form As New PerformanceMonitorForm(PerformanceMonitor)
        form.Show()
    End Sub

    ''' <summary>
    ''' Called through IRedirectListener for every error routed by ErrorConsumer once the
    ''' subscription on Load is made. The general message becomes the log text, while the detailed
    ''' message and stack trace are kept with it, at Info level.
    ''' </summary>
    Public Sub DirectedErrorReceived(directedError As DirectedError) Implements IRedirectListener.ErrorReceived
        AllDataservLog.AddLogItem(directedError.GeneralMessage, LogItem.DataservEvents.GenericLoggedError, directedError.ErrorMessage, directedError.StackTrace, LogLevel.Info)
    End Sub

    Private Sub frmDataServConsole_Load_1(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load is raised before Shown, so this listener is registered before the customization
        ' startup in the Shown handler runs.
        ErrorConsumer.Subscribe(Me)
    End Sub

    Private Async Sub AnalogCalibrationsToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Async Sub LegacyToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Async Sub NewFormToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub SerialTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SerialTestToolStripMenuItem.Click
        Dim util As New SerialUtil()
        util.Show()
    End Sub

    Private Async Sub PluginViewerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PluginViewerToolStripMenuItem.Click
        ' The plugin folder is the configuration path with "/Scripts/" appended, the same folder
        ' the review item uses.
        Dim pluginViewer As New PluginForm(AlveZa.Global.Configuration.ConfigurationDataPath & ("/Scripts/"))
        pluginViewer.MdiParent = Me
        pluginViewer.Show()
    End Sub

    Private Async Sub PluginReviewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PluginReviewToolStripMenuItem.Click
        ' Nothing happens when permission is denied. Otherwise the tracking store is initialized
        ' before the change monitor is started, and both run before the review dialog opens, each
        ' time this item is chosen.
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerPlugins", Me) Then
            Dim folder As String = String.Concat(Global.AlveZa.Global.Configuration.ConfigurationDataPath, "/Scripts/")
            BeltadorPlugin.PluginTrackingStore.EnsureInitialized(folder)
            BeltadorPlugin.PluginChangeMonitor.Start(folder)
            ' Using disposes the review form once the modal dialog closes.
            Using frmReview As New BeltadorPlugin.PluginReviewForm(folder, Nothing)
                frmReview.ShowDialog(Me)
            End Using

        End If
    End Sub

    Private Sub DataImporterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DataImporterToolStripMenuItem.Click
        Dim form As New DataservImport.ImporterForm
        form.Show()
    End Sub

    Private Async Sub FileTemplateTestToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub mnuStepperValve_Click(sender As Object, e As EventArgs) Handles mnuStepperValve.Click

        Dim form As New Stepper()
        form.MdiParent = Me
        form.Show()

    End Sub

    Private Sub PluginsToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles PluginsToolStripMenuItem.DropDownOpening

        ' The list is rebuilt on every opening. Clearing first keeps plugin items from
        ' accumulating, and re-adding the viewer, review and separator keeps them at the top, with
        ' plugin items after.
        PluginsToolStripMenuItem.DropDownItems.Clear() ' Get the default items off here...
        PluginsToolStripMenuItem.DropDownItems.Add(PluginViewerToolStripMenuItem)
        PluginsToolStripMenuItem.DropDownItems.Add(PluginReviewToolStripMenuItem)
        PluginsToolStripMenuItem.DropDownItems.Add(ToolStripSeparator22)

        Plugins.ForEach(Sub(plugin As AbstractPlugin)

                            ' GetMethod returns the most-derived public OnUserExecute, so
                            ' DeclaringType equals the plugin's own type only when that exact
                            ' class declares it. For example, for C inheriting B's override,
                            ' DeclaringType is B, and C gets no menu item.
                            If Not (plugin.GetType().GetMethod("OnUserExecute").DeclaringType = plugin.GetType()) Then
                                Return ' The derived class does not implement this method...
                            End If

                            ' Only the first PluginData attribute found names the item. Exit For
                            ' stops the scan there, so a plugin gets at most one item, and a
                            ' plugin without PluginData gets none.
                            For Each attr In Attribute.GetCustomAttributes(plugin.GetType())

                                Dim pluginDataAttr = TryCast(attr, PluginData)

                                If pluginDataAttr IsNot Nothing Then

                                    Dim menuItem As New ToolStripMenuItem(pluginDataAttr.Name)
                                    ' The lambda captures this iteration's plugin and attribute.
                                    ' Any exception from OnUserExecute is logged under the
                                    ' plugin's name instead of reaching the menu's click dispatch.
                                    AddHandler menuItem.Click, Sub()
                                                                   Try ' The plugin-writer may throw anything, ensure safety here...
                                                                       plugin.OnUserExecute()
                                                                   Catch ex As Exception
                                                                       AllDataservLog.AddLogItem($"Plugin user action failed - {pluginDataAttr.Name}", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                                                                   Finally

                                                                   End Try
                                                               End Sub

                                    PluginsToolStripMenuItem.DropDownItems.Add(menuItem)

                                    Exit For

                                End If

                            Next

                        End Sub)
    End Sub

    Private Sub SoundTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SoundTestToolStripMenuItem.Click
        Try
            Dim message As String = ""
            ' Process the request
            Using openFileDialogBrowse As New OpenFileDialog()
                ' Any dialog result other than OK leaves without issuing a sound.
                Dim response As DialogResult = openFileDialogBrowse.ShowDialog()
                If response = Windows.Forms.DialogResult.OK Then
                    IssuePlaySound(New DataservSound(openFileDialogBrowse.FileName), Nothing)
                End If
            End Using
        Catch ex As Exception
            ' Failures in the dialog or in IssuePlaySound are logged and reported with an error
            ' message instead of propagating.
            Dim errorMessage As New MessageDisplay("Could not issue play sound.", DataservMessaging.Theme.Themes.Error, DataservMessaging.ButtonType.Okay, Nothing)
            AllDataservLog.AddLogItem("Could not issue play sound.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    Private Async Sub PeriodicBackupsToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub GenerateTranslationCSVToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerateTranslationCSVToolStripMenuItem.Click
        Try
            ' WriteTranslationCSV returns the path it wrote, and the success message reports that
            ' path. On failure, the exception message is both logged and shown to the user.
            Dim csvPath As String = WriteTranslationCSV()
            Dim done As New MessageDisplay("Translation CSV", "The translations were written to '" & csvPath & "'.", DataservMessaging.Theme.Themes.Informative, DataservMessaging.ButtonType.Okay, Me)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Could not generate the translation CSV.", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
            Dim failed As New MessageDisplay("Could not generate the translation CSV: " & ex.Message, DataservMessaging.Theme.Themes.Error, DataservMessaging.ButtonType.Okay, Me)
        End Try
    End Sub

    Private Sub AnalyticsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnalyticsToolStripMenuItem.Click
        Dim form As New DataservAnalytics.AnalyticsPrompt
        ' ShowDialog blocks the console until the analytics prompt is closed.
        form.ShowDialog()
    End Sub

    Private Sub DataDumpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DataDumpToolStripMenuItem.Click
        Dim form As New AlveZa.DataDump
        ' DataDump is given the console's iListenPort value when it is displayed.
        form.DisplayForm(iListenPort)
    End Sub

    Private Sub HypotSetupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HypotSetupToolStripMenuItem.Click
        Dim form As New DataservPLC.Device.Hypot.HypotSetup
        form.Show()
    End Sub

    Private Sub ScreenGrabTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ScreenGrabTestToolStripMenuItem.Click
        ' The request runs on a thread-pool task so the click returns at once. The message box
        ' appears from that task after RequestScreenFromAllHMI returns, with "TEST" passed as its
        ' argument.
        Task.Run(Sub()
                     RequestScreenFromAllHMI("TEST")
                     MessageBox.Show("Request(s) Sent.")
                 End Sub)
    End Sub

    Private Async Sub SnifferTestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SnifferTestsToolStripMenuItem.Click
        ' The permission check is awaited first. The administration dialog is disposed explicitly
        ' after it closes, since ShowDialog does not dispose the form.
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerSnifferTests", Me) Then
            Dim objSnifferTestAdministration As New DataservAdministration.AdministrationSnifferTest([Global].Configuration.ConfigurationDataPath)
            objSnifferTestAdministration.ShowDialog()
            objSnifferTestAdministration.Dispose()
        End If
    End Sub

    Private Sub FileUploadTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadTestToolStripMenuItem.Click
        ' A default-constructed FileUploadRequest is issued, with no fields set here.
        IssueFileUploadRequest(New [Global].Models.FileUploadRequest, Nothing)
    End Sub

    Private Sub RepairHistoryFromScanItemsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RepairHistoryFromScanItemsToolStripMenuItem.Click
        ' The repair form is hosted inside the console as an MDI child, like the other
        ' administration windows.
        Dim form As New frmFixHistoryFromScanItems
        form.MdiParent = Me
        form.Show()
    End Sub

End Class
