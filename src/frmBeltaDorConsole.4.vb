' Menu handlers for the console's MDI window that open administration tools and run maintenance
' actions. Most handlers first await BeltadorComponents.LoginScreen.HasPermissions with a named
' right and do nothing when it returns False. Approved tools get the configured data path and open
' either as MDI children of this form or as a modal dialog. The template handler skips the
' permission check and works through every cycle's circuits one at a time on a background thread.
Imports System.IO

Partial Public Class frmBeltaDorConsole
    Implements Redirect.IRedirectListener

    Private Async Sub AnalogCalibrationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnalogCalibrationsToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerAnalogCalibrations", Me) Then
            Dim objAdminAnalogCalibration As New AdministrationAnalogCalibration
            ' The form receives its data path through a property before Show, while some other
            ' admin forms take it in their constructor.
            objAdminAnalogCalibration.DataPath = Global.AlveZa.Global.Configuration.ConfigurationDataPath
            objAdminAnalogCalibration.MdiParent = Me
            objAdminAnalogCalibration.Show()
        End If

    End Sub

    Private Async Sub ManualOperationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ManualOperationsToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerManualOperation", Me) Then
            ShowAdminForm_ManualOperations()
        End If

    End Sub

    Private Async Sub TreeAdminManualOperationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TreeAdminManualOperationsToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerManualOperation", Me) Then
            ShowAdminForm_TreeManualOperations()
        End If
    End Sub

    Private Async Sub ScriptsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ScriptsToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerPlugins", Me) Then
            ' Plugin scripts are read from a Scripts subfolder of the configuration data path.
            Dim frmPlugin As New BeltadorPlugin.PluginForm(IO.Path.Combine(Global.AlveZa.Global.Configuration.ConfigurationDataPath, "Scripts"))
            frmPlugin.MdiParent = Me
            frmPlugin.Show()
        End If

    End Sub

    Private Async Sub Button2_Click(sender As Object, e As EventArgs)
    End Sub

    Private Async Sub QueuedTemplatePluginsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QueuedTemplatePluginsToolStripMenuItem.Click
        For Each cycle As BeltadorCycle.Cycle In modMainProgram.AllBeltadorCycles
            For Each circ As BeltadorCycle.Circuit In cycle.Circuits
                If (circ.FileTemplates.Count > 0) Then
                    Try
                        ' Each circuit is awaited before the next starts, so circuits are
                        ' processed strictly one after another and never in parallel.
                        Await Task.Run(
                        Sub()
                            ' The sleep runs on a pool thread inside Task.Run, so the UI stays
                            ' responsive. Each circuit that has templates still adds 2.5 seconds,
                            ' so three such circuits take at least 7.5 seconds in total.
                            Threading.Thread.Sleep(2500)
                            modMainProgram.ProcessFileTemplates(circ)
                        End Sub)
                    Catch ex2 As Exception
                        ' An exception from ProcessFileTemplates comes back through the Await and
                        ' is passed to a MessageDisplay, and then the loops go on to the next
                        ' circuit.
                        Dim mdisp As New BeltadorMessaging.MessageDisplay(ex2.Message, BeltadorMessaging.Theme.Themes.Error, BeltadorMessaging.ButtonType.Okay, Nothing)
                    End Try
                End If
            Next
        Next
    End Sub

    Private Async Sub PeriodicBackupsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' The Try also covers the permission check, so a failure there is reported in the same way
        ' as a failure while building the form.
        Try
            If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerPeriodicBackups", Me) Then
                Dim EnginePeriodicBackups As New AdministrationPeriodicBackups(Global.AlveZa.Global.Configuration.ConfigurationDataPath)
                EnginePeriodicBackups.MdiParent = Me
                EnginePeriodicBackups.Show()
            End If
        Catch ex As Exception
            Dim mdisp As New BeltadorMessaging.MessageDisplay(ex.Message, BeltadorMessaging.Theme.Themes.Error, BeltadorMessaging.ButtonType.Okay, Nothing)
        End Try

    End Sub

    Private Async Sub SnifferTestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SnifferTestsToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerSnifferTests", Me) Then
            ' Unlike the MDI children, this tool opens modally. The Using block disposes it only
            ' after ShowDialog returns.
            Using SnifferTest As New AdministrationSnifferTest(Global.AlveZa.Global.Configuration.ConfigurationDataPath)
                SnifferTest.ShowDialog()
            End Using
        End If

    End Sub

    Private Async Sub FileUploadsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadsToolStripMenuItem.Click
        If Await BeltadorComponents.LoginScreen.HasPermissions("AdministerFileUploads", Me) Then
            Dim fuploadAdmin As BeltadorHybridUI.AdminFileUpload = New BeltadorHybridUI.AdminFileUpload
            fuploadAdmin.Datapath = Global.AlveZa.Global.Configuration.ConfigurationDataPath
            fuploadAdmin.MdiParent = Me
            ' The "/" operator gives a Double, which is converted back to an integer width. For
            ' example, a console width of 1001 gives 500.5, which becomes 500 under VB's
            ' round-half-to-even conversion.
            fuploadAdmin.Width = Width / 2
            fuploadAdmin.Show()
        End If

    End Sub


    ''' <summary>
    ''' This menu option tells the user to use the compatible BeltaDor File Executer for updating BeltaDor2
    ''' </summary>
    Private Async Sub RunFromBeltaDor2BeltaDorExecuterexeToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MessageBox.Show("This feature is deprecated" & vbNewLine & "Please use: BeltaDor2BeltaDorExecuter.exe Instead", "Deprecated Feature", MessageBoxButtons.OK, MessageBoxIcon.Error)


    End Sub


    Private Async Sub IgnoreCurrentUpdateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IgnoreCurrentUpdateToolStripMenuItem.Click
        If (Await BeltadorComponents.LoginScreen.HasPermissions("UpdateSoftware", Me)) Then
            ' The Boolean result is turned into one of two fixed strings, and the Select Case
            ' below matches those strings to choose the message box.
            Dim ignved As Boolean = modBeltadorUpdate.IgnoreDSVersionUpdate("All")
            Dim resp As String
            If (ignved) Then
                resp = "All Version Updates Ignored"
            Else
                resp = "Error Ignoring Update"
            End If
            Select Case resp
                Case "All Version Updates Ignored"
                    MessageBox.Show("All updates will now be ignored.", "Update Ignored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Error Ignoring Update"
                    MessageBox.Show("An error occurred while trying to ignore the update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case Else
                    MessageBox.Show("Unexpected response from update service.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Select
            ' The update menu is hidden whenever the permission check passes, even if ignoring the
            ' update failed.
            mnuUpdateDS.Visible = False
        End If


    End Sub
End Class
