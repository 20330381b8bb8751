' Menu handlers that open administration and notification windows as child windows of this
' console. Most handlers first await a permission check by name through the login screen and do
' nothing if it fails. They then build the matching form, make this console its MDI parent and
' show it. The file-template test instead walks every cycle and circuit and runs template
' processing off the UI thread.
Imports System.Data.SqlClient
Imports WindowsInput
Imports System.Threading
Imports DataservAdministration
Imports DataservGraphics
Imports DataservData
Imports DataservMessaging
Imports DataservCycle

Partial Public Class frmDataServConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

#Region "Methods"

    ''' <summary>
    ''' The mail configuration form opens only when the "AdministerMail" permission is granted; the
    ''' next three handlers follow the same pattern with their own permission names.
    ''' </summary>
    Private Async Sub Notifications_Click(sender As Object, e As EventArgs) Handles MailToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerMail", Me) Then
            Dim f As New DataservNotification.MailConfigForm()
            f.MdiParent = Me
            f.DisplayFormDSE3()
        End If
    End Sub

    Private Async Sub NotificationDataSources_Click(sender As Object, e As EventArgs) Handles DataSourcesToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerNotificationDataSources", Me) Then
            Dim f As New DataservNotification.DatasourceConfigForm()
            f.MdiParent = Me
            f.DisplayFormDSE3()
        End If
    End Sub

    ''' <summary>
    ''' This handler and the following alias handler use DisplayFormFromDSE3 rather than the
    ''' DisplayFormDSE3 call used by the mail and data-source forms.
    ''' </summary>
    Private Async Sub NotificationRules_Click(sender As Object, e As EventArgs) Handles RulesToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerNotificationRules", Me) Then
            Dim f As New DataservNotification.BasicRuleConfigForm()
            f.MdiParent = Me
            f.DisplayFormFromDSE3()
        End If
    End Sub

    Private Async Sub NotificationAliases_Click(sender As Object, e As EventArgs) Handles AliasToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerNotificationAliases", Me) Then
            Dim f As New DataservNotification.AliasForm()
            f.MdiParent = Me
            f.DisplayFormFromDSE3()
        End If
    End Sub

    Private Async Sub AdminTagData_Click(sender As Object, e As EventArgs) Handles LeakLocationsPromptToolStripMenuItem.Click
        Try
            If Await DataservComponents.LoginScreen.HasPermissions("AdministerLeakPrompts", Me) Then
                ' The leak prompt form gets the shared configuration data path through its
                ' constructor, not through a property.
                Dim o As New AdministrationLeakPrompts([Global].Configuration.ConfigurationDataPath)
                o.MdiParent = Me
                o.Show()
            End If
        Catch ex As Exception
            ' Failures in the permission check or the form setup end up here and are wrapped in an
            ' error-themed MessageDisplay with an Okay button.
            Dim md As New MessageDisplay(ex.Message, Theme.Themes.Error, ButtonType.Okay, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' This handler shares the "AdministerNotificationRules" permission with
    ''' NotificationRules_Click but opens the remote rule form instead.
    ''' </summary>
    Private Async Sub SOR_Click(sender As Object, e As EventArgs) Handles RulesUpdatedToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerNotificationRules", Me) Then
            Dim form As New DataservNotification.RuleConfigForm_Remote([Global].Configuration.ConfigurationDataPath)
            form.MdiParent = Me

            ' The constructor can set ErrorClose, and in that case the form is never shown.
            If Not form.ErrorClose Then
                form.Show()
            End If
        End If
    End Sub

    Private Async Sub AdminAnalogCalibrations_Click(sender As Object, e As EventArgs) Handles AnalogCalibrationsToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerAnalogCalibrations", Me) Then
            Dim ac As New AdministrationAnalogCalibration
            ' DataPath is set after construction and before Show, so the form has it by the time
            ' it is displayed.
            ac.DataPath = [Global].Configuration.ConfigurationDataPath
            ac.MdiParent = Me
            ac.Show()
        End If
    End Sub

    Private Async Sub AdminManualOperations_Click(sender As Object, e As EventArgs) Handles LegacyToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerManualOperation", Me) Then
            ShowAdminForm_ManualOperations()
        End If
    End Sub

    Private Async Sub TreeManualOperation_Click(sender As Object, e As EventArgs) Handles NewFormToolStripMenuItem.Click
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerManualOperation", Me) Then
            ShowAdminForm_TreeManualOperations()
        End If
    End Sub

    Private Async Sub ProcessFileTemplates_ShowForm(sender As Object, e As EventArgs) Handles FileTemplateTestToolStripMenuItem.Click
        ' Only circuits with at least one file template are processed.
        For Each cy As Cycle In AllDataservCycles
            For Each ci As Circuit In cy.Circuits
                If ci.FileTemplates.Count > 0 Then
                    Try
                        ' Each await finishes one circuit before the next starts, so circuits run
                        ' one at a time in cycle and circuit order, each off the UI thread.
                        Await Task.Run(Sub()
                                           ' Every processed circuit adds a 2.5-second wait, so
                                           ' for example four circuits take at least ten seconds
                                           ' in total.
                                           Thread.Sleep(2500)
                                           ProcessFileTemplates(ci)
                                       End Sub)
                    Catch ex As Exception
                        ' An exception for one circuit is reported and the loops go on to the next
                        ' circuit.
                        Dim md As New MessageDisplay(ex.Message, Theme.Themes.Error, ButtonType.Okay, Nothing)
                    End Try
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' This handler uses the same guarded pattern as the leak prompt handler, passing the
    ''' configuration path to the backups form.
    ''' </summary>
    Private Async Sub PeriodicBackups_Click(sender As Object, e As EventArgs) Handles PeriodicBackupsToolStripMenuItem.Click
        Try
            If Await DataservComponents.LoginScreen.HasPermissions("AdministerPeriodicBackups", Me) Then
                Dim p As New AdministrationPeriodicBackups([Global].Configuration.ConfigurationDataPath)
                p.MdiParent = Me
                p.Show()
            End If
        Catch ex As Exception
            Dim md As New MessageDisplay(ex.Message, Theme.Themes.Error, ButtonType.Okay, Nothing)

        End Try
    End Sub

#End Region

End Class
