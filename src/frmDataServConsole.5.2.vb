' Menu click handlers on the console's MDI form that open administration screens behind a
' permission check. Each handler awaits DataservComponents.LoginScreen.HasPermissions with a
' permission key and the form, and only a True result opens the screen. Most handlers pass the
' opening to a ShowAdminForm_ helper. The security and notification handlers build their forms
' here and attach them as MDI children. The security handler also asks the user to confirm when
' security is running from a cached database.
Imports AlveZa.Components.Processes
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient
Imports AlveZa.Redirect
Imports AlveZa.Components.Tags

Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements IRedirectListener


    Private Async Sub mnuPrintPrintLayouts_Click(sender As Object, e As EventArgs) Handles PrintLayoutsToolStripMenuItem.Click

        ' The handlers are Async Sub, so the await frees the UI thread while the check runs, and
        ' the code after it resumes on the UI thread. When the check returns False, this code
        ' opens nothing and shows no message.
        Dim hasAdministerPrintLayout As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerPrintLayout", Me)
        If hasAdministerPrintLayout Then
            Me.ShowAdminForm_PrintLayouts()
        End If

    End Sub

    Private Async Sub mnuPrintPrintMappings_Click(sender As Object, e As EventArgs) Handles PrintMappingsToolStripMenuItem.Click
        ' The permission key is a literal string and does not always match the handler's name.
        ' Here the key is the plural "AdministerPrintMappings".
        Dim hasAdministerPrintMapping As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerPrintMappings", Me)
        If hasAdministerPrintMapping Then
            Me.ShowAdminForm_PrintMappings()
        End If

    End Sub

    Private Async Sub mnuPrintPrintLinks_Click(sender As Object, e As EventArgs) Handles PrintLinksToolStripMenuItem.Click
        Dim hasAdministerPrintLink As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerPrintLinks", Me)
        If hasAdministerPrintLink Then
            Me.ShowAdminForm_PrintLinks()
        End If
    End Sub

    Private Async Sub WatchDogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WatchdogToolStripMenuItem.Click
        Dim hasAdministerWatchdog As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerWatchdog", Me)
        If hasAdministerWatchdog Then
            Me.ShowAdminForm_Watchdog()
        End If

    End Sub

#Region "Sister Systems"

    Private Async Sub mnuToolSisterSystems_Click(sender As Object, e As EventArgs) Handles SisterSystemsToolStripMenuItem.Click
        Dim hasAdminSisterSystems As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerSisterSystems", Me)
        If hasAdminSisterSystems Then
            Me.ShowAdminForm_SisterSystems()
        End If
    End Sub

#End Region

#Region "Key Components"

    Private Async Sub mnuKeyComponents_Click(sender As Object, e As EventArgs) Handles KeyComponentToolStripMenuItem.Click
        ' The key is singular, "AdministerKeyComponent", while the menu item and its variable use
        ' the plural.
        Dim hasAdminKeyComponents As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerKeyComponent", Me)
        If hasAdminKeyComponents Then
            Me.ShowAdminForm_KeyComponent()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Opens the security control form if the user has permission to open it.
    ''' </summary>
    Private Async Sub SecurityToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SecurityToolStripMenuItem1.Click
        ' The security form is gated by "OpenSecurityForm", not by an Administer key like the
        ' other screens.
        Dim hasAdministerSecurity As Boolean = Await DataservComponents.LoginScreen.HasPermissions("OpenSecurityForm", Me)

        If hasAdministerSecurity Then
            Dim oSecurityForm As DataservSecurity.SecurityConfigForm
            oSecurityForm = New DataservSecurity.SecurityConfigForm
            ' Setting MdiParent before Show makes the form open inside the console window instead
            ' of as a separate top-level window.
            oSecurityForm.MdiParent = Me

            ' This check runs after the form has been built, so any path that leaves early must
            ' release that form itself.
            If DataservSecurity.SecurityManager.getInstance().GetIsUsingCached() Then
                Dim result As MsgBoxResult

                result = MsgBox("The current instance of Security is using a cached security database, any changes will not persist once the proper security database connection can be established." & vbNewLine &
                                "Would you like to conintue loading the security form?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.No Then
                    ' The form was created but never shown, so it is disposed before the early
                    ' exit.
                    oSecurityForm.Dispose()
                    Exit Sub
                End If
            End If

            ' Show is reached when security is not using the cache, or when the user answered Yes
            ' to the warning.
            oSecurityForm.Show()
        End If

    End Sub

    Private Async Sub NotificationConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NotificationMainScreenToolStripMenuItem.Click
        Dim hasAdministerEmailProcesses As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerEmailProcesses", Me)
        If hasAdministerEmailProcesses Then
            ' This form is built and shown inline rather than through a ShowAdminForm_ helper. It
            ' follows the same MdiParent-then-Show order as the security form.
            Dim oFrmConfig As New DataservNotification.MailConfigForm

            oFrmConfig.MdiParent = Me
            oFrmConfig.Show()
        End If
    End Sub


#Region "Flow Meter"

    Private Async Sub mnuFlowMeters_Click(sender As Object, e As EventArgs) Handles FlowMetersToolStripMenuItem1.Click
        Dim hasAdministerFlowMeters As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerFlowMeter", Me)
        If hasAdministerFlowMeters Then
            Me.ShowAdminForm_FlowMeter()
        End If

    End Sub

#End Region

#Region "Tasks"

    Private Async Sub mnuTools_Tasks_Click(sender As Object, e As EventArgs) Handles ScheduledTasksToolStripMenuItem1.Click
        ' Like the handlers above, this one opens nothing unless the awaited "AdministerTasks"
        ' check returns True.
        Dim hasAdministerTasks As Boolean = Await DataservComponents.LoginScreen.HasPermissions("AdministerTasks", Me)
        If hasAdministerTasks Then
            Me.ShowAdminForm_Tasks()
        End If
    End Sub

#End Region


End Class
