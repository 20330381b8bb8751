' Menu click handlers on the console form each gate one administration editor behind a named
' permission. Each handler awaits LoginScreen.HasPermissions with its own permission string and
' the form itself, then opens the matching editor only when the result is True; otherwise it does
' nothing. The handlers share no state, and the permission check always runs before the editor is
' shown.
Option Strict On

Imports BeltadorCommandLine
Imports BeltadorComponents
Imports BeltadorCustomizations
Imports BeltadorData
Imports BeltadorGlobal
Imports BeltadorLog
Imports BeltadorOptionCodes
Imports BeltadorTranslation

Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    ''' <summary>
    ''' Async Sub is the event-handler form, so the UI stays responsive during the awaited check and
    ''' resumes on the UI thread before the editor opens. Any exception raised here surfaces on that
    ''' thread rather than to a caller.
    ''' </summary>
    Private Async Sub mnuIdLookup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIdLookup.Click

        If Await LoginScreen.HasPermissions("AdministerIDLookups", Me) Then

            ShowAdminForm_IDLookups()

        End If

    End Sub

    Private Async Sub mnuGenericSerialDevices_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGenericSerialDevices.Click

        ' This editor opens through a shared GenericSerialDeviceManager call rather than a form
        ' method, but it uses the same permission gate.
        If Await LoginScreen.HasPermissions("AdministerGenericSerialDevices", Me) Then GenericSerialDeviceManager.ShowAdminForm_GenericSerialDeviceEditor()

    End Sub


    Private Async Sub mnuScanItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuScanItems.Click

        If Await LoginScreen.HasPermissions("AdministerScanItem", Me) Then

            ShowAdminForm_ScanItems()

        End If

    End Sub

#Region "Customizations"

    ''' <summary>
    ''' The Handles clause binds this method to FileTemplatesToolStripMenuItem, so the wiring
    ''' depends on that control name and not on the method's name.
    ''' </summary>
    Private Async Sub mnuDesignerFileTemplates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileTemplatesToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerFileTemplates", Me) Then ShowAdminForm_FileTemplates()

    End Sub

    Private Async Sub mnuDesignerStreamSamplings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StreamSamplingsToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerStreamSampling", Me) Then ShowAdminForm_StreamSamplings()

    End Sub

    Private Async Sub mnuDesignerPrintLayouts_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrintLayoutsToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerPrintLayout", Me) Then

            ShowAdminForm_PrintLayouts()

        End If

    End Sub

    Private Async Sub mnuDesignerPrintMappings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrintMappingsToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerPrintMappings", Me) Then

            ShowAdminForm_PrintMappings()

        End If

    End Sub

    Private Async Sub mnuDesignerPrintLinks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrintLinksToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerPrintLinks", Me) Then

            ShowAdminForm_PrintLinks()

        End If

    End Sub

    Private Async Sub mnuDesignerWatchdog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WatchdogToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerWatchdog", Me) Then

            ShowAdminForm_Watchdog()

        End If

    End Sub

    ''' <summary>
    ''' This handler follows the same pattern, so a new editor entry needs its own permission string
    ''' and a Handles clause for its menu item.
    ''' </summary>
    Private Async Sub mnuSisterSystems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SisterSystemsToolStripMenuItem.Click

        If Await LoginScreen.HasPermissions("AdministerSisterSystems", Me) Then

            ShowAdminForm_SisterSystems()

        End If

    End Sub

#End Region

End Class
