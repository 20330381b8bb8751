' Menu click handlers on the console form each wait for the login screen to check whether the
' current user holds a named permission, with this form passed as owner. They open the matching
' administration form only when that check succeeds. Most delegate to this form's ShowAdminForm_
' methods, and generic serial devices go through GenericSerialDeviceManager. Tag rewrite and
' security configuration build their forms here as MDI children of this console. Because each
' handler is Async Sub, the click returns to the message loop at the await, and the form opens
' after the check finishes.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Media
Imports System.Environment

Imports BeltadorAdministration
Imports BeltadorComponents
Imports BeltadorSecurity

Partial Public Class frmBeltaDorConsole
    Implements Redirect.IRedirectListener

    Private Async Sub GenericSerialDevicesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' When the check fails, nothing opens and no message is shown here.
        If Await LoginScreen.HasPermissions("AdministerGenericSerialDevices", Me) Then
            ' This one is opened through the serial device manager rather than this form, so that
            ' manager decides how the editor is shown.
            GenericSerialDeviceManager.ShowAdminForm_GenericSerialDeviceEditor()
        End If
    End Sub

    Private Async Sub ScanItemsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerScanItem", Me) Then
            Me.ShowAdminForm_ScanItems()
        End If
    End Sub
    Private Async Sub FileTemplatesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerFileTemplates", Me) Then
            Me.ShowAdminForm_FileTemplates()
        End If
    End Sub

    Private Async Sub StreamSamplingToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerStreamSampling", Me) Then
            Me.ShowAdminForm_StreamSamplings()
        End If
    End Sub

    Private Async Sub PrintLayoutsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerPrintLayout", Me) Then
            Me.ShowAdminForm_PrintLayouts()
        End If
    End Sub

    Private Async Sub PrintMappingsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerPrintMappings", Me) Then
            Me.ShowAdminForm_PrintMappings()
        End If
    End Sub

    Private Async Sub PrintLinksToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerPrintLinks", Me) Then
            Me.ShowAdminForm_PrintLinks()
        End If
    End Sub

    Private Async Sub WatchdogTagsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerWatchdog", Me) Then
            Me.ShowAdminForm_Watchdog()
        End If
    End Sub

    Private Async Sub TagRewriteToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerTagRewrite", Me) Then
            ' The editor is given the configuration data path, so it reads and saves tag rewrites
            ' under the same folder as the rest of the configuration.
            Dim tagRewritesConfig As New AdministrationTagRewrite([Global].Configuration.ConfigurationDataPath)
            ' Saving in the editor raises TagRewritesSaved, which calls TagRewriteManager.Reload,
            ' so new rewrites take effect without a restart.
            AddHandler tagRewritesConfig.TagRewritesSaved, AddressOf TagRewriteManager.Reload
            ' Setting MdiParent before Show makes the editor open inside the console window
            ' instead of as a separate top-level window.
            tagRewritesConfig.MdiParent = Me
            tagRewritesConfig.Show()
        End If

    End Sub

    Private Async Sub SisterSystemToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerSisterSystems", Me) Then
            Me.ShowAdminForm_SisterSystems()
        End If
    End Sub


    Private Async Sub KeyComponentToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerKeyComponent", Me) Then
            Me.ShowAdminForm_KeyComponent()
        End If

    End Sub

#Region "SecurityConfiguration"

    Private Async Sub SecurityConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim hasPermission As Boolean = Await LoginScreen.HasPermissions("OpenSecurityForm", Me)
        If hasPermission Then
            ' The form is created and parented before the cached-database prompt, so every path
            ' that leaves early must dispose it.
            Dim securityConfigurationForm = New SecurityConfigForm
            securityConfigurationForm.MdiParent = Me
            ' A cached security database means edits here will not persist, so the user must
            ' confirm before the form opens.
            If Global.BeltadorSecurity.SecurityManager.getInstance.GetIsUsingCached() Then
                Dim usingCachedSecurityResult As MsgBoxResult = MsgBox("The current instance of Security is using a cached security database, any changes will not persist once the proper security database connection can be established." & vbNewLine & "Would you like to conintue loading the security form?", MsgBoxStyle.YesNo)
                If usingCachedSecurityResult = MsgBoxResult.No Then
                    ' Answering No disposes the form, which was never shown, and leaves the
                    ' handler.
                    securityConfigurationForm.Dispose()
                    Exit Sub
                End If
            End If
            securityConfigurationForm.Show()
        End If
    End Sub
#End Region

    Private Async Sub FlowMeterToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerFlowMeter", Me) Then
            ' The flow meter form opens only after the same awaited permission check.
            Me.ShowAdminForm_FlowMeter()
        End If
    End Sub


End Class
