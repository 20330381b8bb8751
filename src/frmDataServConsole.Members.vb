' Gathers the console's remaining behaviour: a privilege gate for its designer menus, handlers
' that open editor windows as MDI children pointed at the configuration data folder,
' software-update routines, the exit/close/tray/HMI/restart handling, and admin tools. The gate
' turns an enum privilege into a permission name, asks the sign-in window, and sends any refusal
' or failure to an IRedirectListener, here the console itself. The update routines run on a
' thread-pool thread. OnUiThread and OnUiThreadDo send permission prompts, dialogs, the status
' window and menu changes to the UI thread. AllRunningCycles blocks both the update and a restart
' while any cycle runs.
Imports System.IO
Imports AlveZa.Redirect
Imports DataservAdministration
Imports DataservMessaging

' Members of the console that its built pieces call and no piece holds, and the handlers of its
' menu items that no copy of the console has a method for.
Partial Public Class frmDataServConsole
    Implements IRedirectListener

#Region " Designer permission check "

    ' What each designer menu opens, named in the refusal handed to the redirect listener.
    Private Const PLCLRedirect As String = "the PLC designer"
    ''' <summary>
    ''' Each value is set into a sentence, e.g. AutoStartRedirect gives "Opening the Auto Start
    ''' designer was refused.", so the wording must read after "Opening" and "open".
    ''' </summary>
    Private Const TagRedirect As String = "the Tag designer"
    Private Const TableRedirect As String = "the Table designer"
    Private Const WorkOrderRedirect As String = "the Work Order designer"
    Private Const RecipeRedirect As String = "the Recipe designer"
    Private Const CycleRedirect As String = "the Cycle designer"
    Private Const OutputMapsRedirect As String = "the Output Mapping designer"
    Private Const EnvironmentRedirect As String = "the Environment designer"
    Private Const DesignerSamplingRedirect As String = "the Stream Sampling designer"
    Private Const DesignerWatchdogRedirect As String = "the Watchdog designer"
    Private Const PrintLayoutRedirect As String = "the Print Layout designer"
    Private Const PrintMapRedirect As String = "the Print Mapping designer"
    Private Const PrintLinkRedirect As String = "the Print Link designer"
    Private Const SisterSystemsRedirect As String = "the Sister Systems designer"
    Private Const AutoStartRedirect As String = "the Auto Start designer"
    Private Const CustomizationsRedirect As String = "the Customizations"

    ''' <summary>
    ''' True when the signed-in user holds the privilege, or a user who holds it signs in through
    ''' the sign-in window. Otherwise the listener receives a DirectedError saying what was refused
    ''' and why, and the result is False.
    ''' </summary>
    Private Function CheckPermissionAndHandleRedirect(redirectValue As String, privilege As DataservLookup.Lookup.LookupPrivilege.UserPrivileges, listener As IRedirectListener) As Boolean
        ' An enum's ToString yields the member's name, so ViewOptions is checked as the permission
        ' "ViewOptions", the same kind of text the update routines pass literally as
        ' "UpdateSoftware".
        Dim permission As String = privilege.ToString()
        Dim allowed As Boolean
        ' TryCast gives Nothing when the listener is not a window, so the sign-in window then has
        ' no owner.
        Try
            ' The sign-in window answers at once (its task is already complete), so the Async
            ' handlers that call this need no Await.
            allowed = DataservComponents.LoginScreen.HasPermissions(permission, TryCast(listener, IWin32Window)).Result
        Catch ex As Exception
            ' A failed check reports the exception and counts as a refusal. The "was refused"
            ' message below is not sent as well, because of the early Return.
            listener?.ErrorReceived(New DirectedError("Could not check the permission '" & permission & "' to open " & redirectValue & ".", ex))
            Return False
        End Try

        ' The current user is read only on refusal. For a user named Op lacking ViewOptions, the
        ' reason reads "User 'Op' does not hold the permission 'ViewOptions'."
        If Not allowed Then
            Dim user As DataservSecurity.DataservUser = DataservSecurity.SecurityManager.getInstance().CurrentUser
            Dim reason As String = If(user Is Nothing, "No user is signed in", "User '" & user.Name & "' does not hold") & " the permission '" & permission & "'."
            ' The listener is optional: with Nothing the refusal is silent and only the False
            ' result tells the caller.
            listener?.ErrorReceived(New DirectedError("Opening " & redirectValue & " was refused.", reason, ""))
        End If
        Return allowed
    End Function

    ''' <summary>The console's cursor (the editor's own while it loads, Nothing for the default).</summary>
    Private Sub SetCursor(cursor As Cursor)
        ' Passing Nothing restores Cursors.Default rather than leaving the form with no cursor.
        Me.Cursor = If(cursor, Cursors.Default)
    End Sub

#End Region

#Region " Editors "

    ''' <summary>
    ''' Opens with no privilege check. DataPath is set before Show so the window has its folder from
    ''' the start, and MdiParent keeps it inside the console.
    ''' </summary>
    Private Sub ShowAdminForm_Watchdog()
        Dim AdminWatchdog As New AdministrationWatchdog
        AdminWatchdog.DataPath = [Global].Configuration.ConfigurationDataPath
        AdminWatchdog.MdiParent = Me
        AdminWatchdog.Show()
    End Sub

    Private Sub ShowAdminForm_KeyComponent()
        Dim KeyComponents As New AdministrationKeyComponent
        ' Unlike the other editors this one also takes modMain.Theme: the console's back colour,
        ' or SystemColors.Control when that form is gone.
        KeyComponents.Theme = modMain.Theme
        KeyComponents.DataPath = [Global].Configuration.ConfigurationDataPath
        KeyComponents.MdiParent = Me
        KeyComponents.Show()
    End Sub

    Private Async Sub AutoStartsToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles AutoStartsToolStripMenuItem1.Click
        ' Both option editors need ViewOptions. Each permitted click creates a new window, so
        ' repeated clicks open several copies.
        If CheckPermissionAndHandleRedirect(AutoStartRedirect, DataservLookup.Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminAutoStart As New AdministrationAutoStart
            AdminAutoStart.DataPath = [Global].Configuration.ConfigurationDataPath
            AdminAutoStart.MdiParent = Me
            AdminAutoStart.Show()
        End If
    End Sub

    Private Async Sub CustomizationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CustomizationsToolStripMenuItem.Click
        ' The same gate and privilege as Auto Start, with only the refusal text differing.
        If CheckPermissionAndHandleRedirect(CustomizationsRedirect, DataservLookup.Lookup.LookupPrivilege.UserPrivileges.ViewOptions, Me) Then
            Dim AdminCustomization As New AdministrationCustomization
            AdminCustomization.DataPath = [Global].Configuration.ConfigurationDataPath
            AdminCustomization.MdiParent = Me
            AdminCustomization.Show()
        End If
    End Sub

#End Region

#Region " Software update (run on the thread pool; window work goes to the UI thread) "

    ''' <summary>
    ''' Control.Invoke blocks the worker until the UI thread has run the delegate and returns its
    ''' result as Object, hence the DirectCast. On the UI thread the work simply runs inline.
    ''' </summary>
    Private Function OnUiThread(Of T)(work As Func(Of T)) As T
        If InvokeRequired Then Return DirectCast(Invoke(work), T)
        Return work()
    End Function

    ''' <summary>
    ''' The same marshalling for work with no result. Invoke waits for it to finish, so the caller
    ''' continues only after the UI change is done.
    ''' </summary>
    Private Sub OnUiThreadDo(work As Action)
        If InvokeRequired Then Invoke(work) Else work()
    End Sub

    Private Sub IgnoreAllUpdates()
        ' The permission prompt may show the sign-in window owned by the console, so it must be
        ' made on the UI thread.
        If OnUiThread(Function() DataservComponents.LoginScreen.HasPermissions("UpdateSoftware", Me).Result) Then
            ' The literal "All" is passed where a version number otherwise goes, which is how
            ' every update is ignored rather than one version.
            Dim IsDsVersionUpdateIgnored As Boolean = IgnoreDSVersionUpdate("All") 'All updates will now be ignored.
            Dim IgnoreVersionUpdateResult As String = If(IsDsVersionUpdateIgnored = True, "All Version Updates Ignored", "Error Ignoring Update")
            OnUiThreadDo(Sub()
                             Select Case IgnoreVersionUpdateResult
                                 Case "All Version Updates Ignored"
                                     MessageBox.Show("All updates will now be ignored.", "Update Ignored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                 Case "Error Ignoring Update"
                                     MessageBox.Show("An error occurred while trying to ignore the update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                 Case Else
                                     MessageBox.Show("Unexpected response from update service.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                             End Select
                             ' The update item is hidden whatever the outcome, so a failed attempt
                             ' also removes it until something shows it again.
                             mnuUpdateDS.Visible = False
                         End Sub)
        End If
    End Sub

    Private Sub IgnoreCurrentUpdate()
        If OnUiThread(Function() DataservComponents.LoginScreen.HasPermissions("UpdateSoftware", Me).Result) Then
            ' The version to ignore is fetched at the moment of ignoring, not remembered from when
            ' the update was offered.
            Dim strLatestDSVer As String = GetRemoteVersion()
            ' With no remote version nothing is recorded as ignored. The failure is logged at Info
            ' level, the menu item is hidden and StopTimer runs, and the user sees no dialog.
            If String.IsNullOrEmpty(strLatestDSVer) Then
                AllDataservLog.AddLogItem("Could not retrieve the remote version.", LogItem.DataservEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
                OnUiThreadDo(Sub() mnuUpdateDS.Visible = False)
                StopTimer()
            Else
                ' Unlike IgnoreAllUpdates this passes the fetched version, e.g. "5.2", so a later
                ' newer version can be offered again.
                Dim IsDsVersionUpdateIgnored As Boolean = IgnoreDSVersionUpdate(strLatestDSVer)
                Dim IgnoreVersionUpdateResult As String = If(IsDsVersionUpdateIgnored = True, "Current Version Update Ignored", "Error Ignoring Update")
                OnUiThreadDo(Sub()
                                 Select Case IgnoreVersionUpdateResult
                                     Case "Current Version Update Ignored"
                                         MessageBox.Show("The current update will now be ignored.", "Update Ignored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                     Case "Error Ignoring Update"
                                         MessageBox.Show("An error occurred while trying to ignore the update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                     Case Else
                                         MessageBox.Show("Unexpected response from update service.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                 End Select
                                 mnuUpdateDS.Visible = False
                             End Sub)
            End If
        End If
    End Sub

    Private Sub ApplyUpdate()
        If OnUiThread(Function() DataservComponents.LoginScreen.HasPermissions("UpdateSoftware", Me).Result) Then
            ' No update may start while any cycle is running. The count is read on the worker
            ' thread before the confirmation is asked.
            If AllRunningCycles.Count > 0 Then
                OnUiThreadDo(Sub()
                                 Dim msg As New DataservMessaging.MessageDisplay("Cannot start update process while cycles are running.", DataservMessaging.Theme.Themes.Error, DataservMessaging.ButtonType.Okay, Nothing)
                             End Sub)
                Exit Sub
            End If
            Dim UpdateResult As DialogResult = OnUiThread(Function() New DataservMessaging.MessageDisplay("Confirm Update", "Do you want to start the update process?", DataservMessaging.Theme.Themes.Question, DataservMessaging.ButtonType.YesNo, Nothing).DialogResult)
            ' Only an explicit No cancels, so any other DialogResult from the confirmation goes on
            ' with the update.
            If UpdateResult = DialogResult.No Then Exit Sub

            ' The status window is created and shown on the UI thread so that thread owns it. Its
            ' reference comes back here only so it can be closed later, again through the UI
            ' thread.
            Dim DSUpdateStatusForm As Form = OnUiThread(Function()
                                                            ' Create and configure a new Form
                                                            Dim statusForm As New Form With {
                                                                .Text = "Update Process",
                                                                .StartPosition = FormStartPosition.CenterScreen,
                                                                .Size = New System.Drawing.Size(340, 120),
                                                                .FormBorderStyle = FormBorderStyle.FixedDialog,
                                                                .ControlBox = False ' Disable the control box
                                                            }

                                                            ' Create and configure a new Label for the message
                                                            Dim DSUpdateLabel As New Label With {
                                                                .Text = "Update in progress, please wait...",
                                                                .AutoSize = True,
                                                                .Location = New System.Drawing.Point(10, 10)
                                                            }

                                                            ' Add the Label to the Form
                                                            statusForm.Controls.Add(DSUpdateLabel)

                                                            ' Display the Form
                                                            statusForm.Show(Me)

                                                            ' Hiding the item here stops a second update from
                                                            ' being chosen while this one runs.
                                                            Me.mnuUpdateDS.Visible = False

                                                            Dim msgStart As New DataservMessaging.MessageDisplay("Update process started!", "Update Started", DataservMessaging.Theme.Themes.Informative, DataservMessaging.ButtonType.Okay, Nothing)
                                                            ' The status form is the lambda's result, so
                                                            ' OnUiThread returns it typed as Form.
                                                            Return statusForm
                                                        End Function)

            ' This routine already runs on a thread-pool thread, so the UI stays responsive.
            Dim success As Boolean
            ' Any exception from UpdateSoftware is logged with its full text and counts as
            ' failure. The status window is therefore closed and FinishUpdate is called on every
            ' path.
            Try
                success = UpdateSoftware()
            Catch ex As Exception
                AllDataservLog.AddLogItem("Software update failed: " & ex.ToString(), LogItem.DataservEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
                success = False
            End Try

            ' Closing and finishing happen in one UI-thread call, in that order. FinishUpdate
            ' receives the form already closed, along with the success flag.
            OnUiThreadDo(Sub()
                             Me.Enabled = True

                             ' Close the update status form
                             DSUpdateStatusForm.Close()

                             ' Finish the update process
                             FinishUpdate(DSUpdateStatusForm, success)
                         End Sub)
        End If
    End Sub

#End Region

#Region " File menu and the console's own window "

    ''' <summary>
    ''' Ends the program: Application.Exit closes the windows and raises ApplicationExit, whose
    ''' handler (ClearResources) releases the devices and the listener. The tray's Exit comes here
    ''' too, with Nothing for sender and e.
    ''' </summary>
    Public Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' The checkpoint is logged before Application.Exit starts the shutdown described above.
        AllDataservLog.AddLogItem("Exit requested from the console.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Closing the console by its close box only hides it (ClosedByUser: the tray menu then offers
    ''' Show); Exit and Windows closing the program close it for real.
    ''' </summary>
    Private Sub frmDataServConsole_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only UserClosing is intercepted. Closes for other reasons, such as Application.Exit or
        ' Windows shutting down, go ahead.
        If e.CloseReason = CloseReason.UserClosing Then
            ' Cancelling keeps the form and its state alive. ClosedByUser tells listeners the
            ' console is now hidden.
            e.Cancel = True
            RaiseEvent ClosedByUser(Me)
        End If
    End Sub

    ''' <summary>
    ''' Shows the console when forceShow is set or it is hidden, else hides it, and keeps the tray
    ''' menu's Show/Hide text in step. Callable from any thread.
    ''' </summary>
    Public Sub ToggleVisibility(forceShow As Boolean)
        ' A call from another thread re-enters this method on the UI thread with the same argument
        ' and waits for it, so the body below always runs on the UI thread.
        If InvokeRequired Then
            Invoke(New Action(Of Boolean)(AddressOf ToggleVisibility), forceShow)
            Return
        End If

        ' forceShow True always shows. False hides a visible console and shows a hidden one, e.g.
        ' a tray toggle while hidden brings it back.
        Dim showIt As Boolean = forceShow OrElse Not Visible
        If showIt Then
            ' A minimized window is restored first, or Show and Activate would leave it on the
            ' taskbar.
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Show()
            Activate()
        Else
            Hide()
        End If

        If myNotifier IsNot Nothing AndAlso myNotifier.ContextMenu IsNot Nothing Then
            ' The tray item is looked up by its name, and the lookup gives Nothing when no item
            ' has that name, hence the check. Its text names the next action: after showing it
            ' reads "Hide".
            Dim mnuItem As MenuItem = myNotifier.ContextMenu.MenuItems("mnuShowHide")
            If mnuItem IsNot Nothing Then mnuItem.Text = If(showIt, "Hide", "Show")
        End If
    End Sub

    Private Sub mnuShowHMI_Click(sender As Object, e As EventArgs) Handles mnuShowHMI.Click
        LaunchHMI()
    End Sub

    ''' <summary>
    ''' Closes the operator panels this engine started while any runs, else starts them again.
    ''' </summary>
    Private Sub HideAndShowHMIToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HideAndShowHMIToolStripMenuItem.Click
        ' Only panels whose process still runs count: null entries, entries without a process and
        ' exited processes are skipped. When none run, the click launches them instead.
        Dim running As List(Of DataservHMIProcess) = pHMI.Where(Function(h) h IsNot Nothing AndAlso h.Process IsNot Nothing AndAlso Not h.Process.HasExited).ToList
        If running.Count = 0 Then
            LaunchHMI()
            Return
        End If
        For Each hmi As DataservHMIProcess In running
            Try
                ' CloseMainWindow asks the panel to close and returns False when it has no main
                ' window to ask, and only then is the process killed.
                If Not hmi.Process.CloseMainWindow() Then hmi.Process.Kill()
            Catch ex As Exception
                ' A failure with one panel is logged and the loop goes on to the next.
                AllDataservLog.AddLogItem("Could not close the HMI (process " & hmi.Process.Id & ").", LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next
    End Sub

    ''' <summary>Starts the program anew with its command line and ends this instance.</summary>
    Private Sub RestartToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestartToolStripMenuItem.Click
        ' A restart is refused while any cycle runs, with the console as the message's owner.
        If AllRunningCycles.Count > 0 Then
            Dim msg As New MessageDisplay("Cannot restart while cycles are running.", DataservMessaging.Theme.Themes.Error, ButtonType.Okay, Me)
            Return
        End If
        AllDataservLog.AddLogItem("Engine Restart Requested from the console.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        ' Application.Restart shuts this instance down and starts a new one with the same command
        ' line.
        Application.Restart()
    End Sub

#End Region

#Region " Admin menu "

    ''' <summary>
    ''' Each admin tool below opens a fresh instance as an MDI child of the console, with no
    ''' permission check.
    ''' </summary>
    Private Sub EncapsulateImageToBase64StringToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles EncapsulateImageToBase64StringToolStripMenuItem1.Click
        Dim imageForm As New frmImage
        imageForm.MdiParent = Me
        imageForm.Show()
    End Sub

    Private Sub TernaryTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TernaryTestToolStripMenuItem.Click
        Dim ternaryForm As New TernaryExpressionDesign
        ternaryForm.MdiParent = Me
        ternaryForm.Show()
    End Sub

    Private Sub ParseTestToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ParseTestToolStripMenuItem2.Click
        Dim parseForm As New frmEngineParseTest
        parseForm.MdiParent = Me
        parseForm.Show()
    End Sub

    ''' <summary>
    ''' The customizations can change while the engine runs, so the items they switch are set again
    ''' each time the Admin menu opens.
    ''' </summary>
    Private Sub mnuAdmin_DropDownOpening(sender As Object, e As EventArgs) Handles mnuAdmin.DropDownOpening
        ' The customization flags are read on every opening, so a change shows up the next time
        ' the menu drops down.
        Dim handler = DataservCustomizations.CustomizationHandler.GetInstance()
        ' One flag drives three items together: the Tetra comms item, the Oracle tests item and
        ' their separator.
        Dim tetraEnabled As Boolean = handler.IsEnabled("TETRA WINDOW ENABLE")
        mnuTetraComms.Visible = tetraEnabled
        mnuOracleTests.Visible = tetraEnabled
        seperatorTetraComms.Visible = tetraEnabled
        mnuStepperValve.Visible = handler.IsEnabled("BrinenexRecipeTest")
    End Sub

    ''' <summary>
    ''' Tries each configured flowmeter's port and tells which could not be opened.
    ''' </summary>
    Private Sub FlowTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FlowTestToolStripMenuItem.Click
        ' With no meters the test ends after the notice, and no ports are touched.
        If AllDataservFlowmeters.Count = 0 Then
            Dim none As New MessageDisplay("Flow Test", "No flowmeters are configured (Flowmeter.xml).", DataservMessaging.Theme.Themes.Informative, ButtonType.Okay, Me)
            Return
        End If

        Dim failures As New Dictionary(Of Object, String)
        ' Failures are keyed by the meter object raised with the event. A meter that fails twice
        ' keeps only its last message, because the indexer overwrites.
        Dim failed As DataservPLC.Transport.FlowmeterCollection.PortOpenFailedEventHandler = Sub(meter As Object, ex As Exception) failures(meter) = ex.Message
        ' The handler is attached only for this enumeration. Finally removes it even when
        ' EnumeratePorts throws, so later enumerations don't write into this dictionary.
        AddHandler AllDataservFlowmeters.PortOpenFailed, failed
        Try
            AllDataservFlowmeters.EnumeratePorts()
        Finally
            RemoveHandler AllDataservFlowmeters.PortOpenFailed, failed
        End Try

        Dim lines As New List(Of String)
        For Each meter As DataservPLC.Transport.Flowmeter In AllDataservFlowmeters
            lines.Add(meter.Display & " (COM" & meter.CommPort & "): " & If(failures.ContainsKey(meter), failures(meter), "port opened"))
        Next
        ' The lines are joined with CRLF, and the caution theme is used as soon as any port
        ' failed.
        Dim result As New MessageDisplay("Flow Test", String.Join(vbCrLf, lines),
                                         If(failures.Count = 0, DataservMessaging.Theme.Themes.Informative, DataservMessaging.Theme.Themes.Caution), ButtonType.Okay, Me)
    End Sub

    ''' <summary>
    ''' Lists every tag of the engine; double-clicking one copies its full name
    ''' ("TAGGROUP::group::TAG::name") for use in expressions.
    ''' </summary>
    Private Sub UniversalTagPickerToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles UniversalTagPickerToolStripMenuItem1.Click
        ' The columns are added without types, so every value, Type included, is held as text.
        Dim tags As New DataTable("Tags")
        tags.Columns.Add("Group")
        tags.Columns.Add("Name")
        tags.Columns.Add("Alias")
        tags.Columns.Add("Type")
        ' One row per tag across all groups. The Alias is shown but never used in the copied name.
        For Each Group As AlveZa.Components.Tags.TagGroup In AllDataservTaglist.TagGroups
            For Each t As AlveZa.Components.Tags.Tag In Group.Tags.Values
                tags.Rows.Add(t.GroupName, t.Name, t.Alias, t.Type.ToString)
            Next
        Next

        Dim status As New Label With {.Dock = DockStyle.Bottom, .Height = 22, .Text = "Double-click a tag to copy its full name."}
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = tags, .ReadOnly = True, .AllowUserToAddRows = False,
                                           .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        AddHandler grid.CellDoubleClick, Sub(s, ea)
                                             ' A row index below zero means the header was
                                             ' double-clicked, and there is nothing to copy.
                                             If ea.RowIndex < 0 Then Return
                                             Dim row As DataGridViewRow = grid.Rows(ea.RowIndex)
                                             ' Built from the Group and Name cells, e.g. group
                                             ' "Mix" and tag "Temp" give
                                             ' "TAGGROUP::Mix::TAG::Temp".
                                             Dim fullName As String = "TAGGROUP::" & CStr(row.Cells("Group").Value) & "::TAG::" & CStr(row.Cells("Name").Value)
                                             Clipboard.SetText(fullName)
                                             status.Text = "Copied " & fullName
                                         End Sub

        Dim pickerForm As New Form With {.Text = "Universal Tag Picker", .Width = 700, .Height = 500}
        ' The order matters for docking: the label added last is docked first at the bottom, and
        ' the grid, added first, fills what is left.
        pickerForm.Controls.Add(grid)
        pickerForm.Controls.Add(status)
        pickerForm.MdiParent = Me
        pickerForm.Show()
    End Sub

    ''' <summary>
    ''' Writes the phrases of Translation.xml (adding those the engine used without a translation)
    ''' to Translation.csv in the configuration folder: Text,Translated.
    ''' </summary>
    Private Function WriteTranslationCSV() As String
        Dim dataPath As String = [Global].Configuration.ConfigurationDataPath
        ' This runs before the file is read. When the file does not exist the read is skipped and
        ' the CSV holds only the header line.
        DataservTranslation.TranslationInitializer.Populate_DataservEngine(dataPath)
        Dim translations As New DataSet("TRANSLATIONS")
        ' The table and columns are declared first, so ReadXml loads the file's TRANSLATION rows
        ' into these two columns.
        With translations.Tables.Add("TRANSLATION").Columns
            .Add("Text")
            .Add("Translated")
        End With
        Dim source As String = Path.Combine(dataPath, DataservTranslation.TranslationManager.FileName)
        If File.Exists(source) Then translations.ReadXml(source)

        ' Every field is quoted, and inner quotes are doubled, e.g. He said "hi" becomes "He said
        ' ""hi""". Null and DBNull become an empty quoted field, so commas and line breaks inside
        ' a phrase stay within one field.
        Dim quote As Func(Of Object, String) = Function(v) """" & If(v Is Nothing OrElse IsDBNull(v), "", CStr(v)).Replace("""", """""") & """"
        Dim csv As New System.Text.StringBuilder
        csv.AppendLine("Text,Translated")
        For Each r As DataRow In translations.Tables("TRANSLATION").Rows
            csv.AppendLine(quote(r("Text")) & "," & quote(r("Translated")))
        Next
        Dim target As String = Path.Combine(dataPath, "Translation.csv")
        ' Any existing Translation.csv is replaced. Encoding.UTF8 writes a byte-order mark before
        ' the text.
        File.WriteAllText(target, csv.ToString, System.Text.Encoding.UTF8)
        ' The full path is returned so the caller can tell the user where the file went.
        Return target
    End Function

#End Region

End Class

''' <summary>
''' The look the program's windows share, given to editors that take a theme: the console's colours.
''' </summary>
Friend NotInheritable Class modMain

    ''' <summary>
    ''' The private constructor means modMain is used only through its shared member.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Typed as Object, and it returns a boxed Color either way: SystemColors.Control when
    ''' DataservForm is missing or disposed, so the editors never read a dead form, else its
    ''' BackColor.
    ''' </summary>
    Public Shared ReadOnly Property Theme As Object
        Get
            If DataservForm Is Nothing OrElse DataservForm.IsDisposed Then Return SystemColors.Control
            Return DataservForm.BackColor
        End Get
    End Property

End Class
