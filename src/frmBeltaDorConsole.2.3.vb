' Admin menu handlers for the console form, each putting one administration editor behind a named
' permission. Every handler awaits LoginScreen.HasPermissions with its own permission key and this
' form, then opens the matching editor only when the result is True. On False it returns without
' any further action of its own. All editors but the generic serial device editor are opened
' through ShowAdminForm_ methods on this form.
Imports BeltadorAdministration
Imports BeltadorTag

Imports BeltadorData


Imports BeltadorNeighborhood
Imports BeltadorGraphics
Imports BeltadorPLC
Imports BeltadorScanning
Imports BeltadorOptionCodes
Imports BeltadorEnvironment
Imports BeltadorCommunications
Imports BeltadorCustomizations
Imports BeltadorManualOperations
Imports BeltadorImport
Imports BeltadorAnalytics
Imports BeltadorSecurity
Imports BeltadorNotification
Imports BeltadorCommandLine
Imports BeltadorSampling
Imports BeltadorScheduledTasks
Imports BeltadorFileTemplate
Imports BeltadorAutoDiscovery
Imports BeltadorPlugin
Imports BeltadorTetraCOMM
Imports BeltadorKeyComponent
Imports BeltadorLookup
Imports BeltadorWatchdog
Imports BeltadorLog
Imports BeltadorCycle
Imports BeltadorGlobal
Imports BeltadorEngineerTools

Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements Redirect.IRedirectListener

    ''' <summary>
    ''' Awaiting the check keeps the UI thread responsive while permissions are resolved. Because
    ''' this is an Async Sub on a WinForms form, the code after Await resumes on the UI thread, so
    ''' the editor is opened from the correct thread.
    ''' </summary>
    Private Async Sub ShowAdminForm_PLCToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerPLC", Me)
        If allowed Then
            Me.ShowAdminForm_PLC()
        End If
    End Sub
    ''' <summary>
    ''' The key string is the only link between this menu item and a permission. Changing its text
    ''' changes which permission is checked before the tag editor opens.
    ''' </summary>
    Private Async Sub ShowAdminForm_TagToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerTags", Me)
        If allowed Then
            Me.ShowAdminForm_Tag()
        End If
    End Sub
    Private Async Sub ShowAdminForm_TableToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerTable", Me)
        If allowed Then
            Me.ShowAdminForm_Table()
        End If
    End Sub
    Private Async Sub ShowAdminForm_Recipe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerRecipe", Me)
        If allowed Then
            Me.ShowAdminForm_Recipe()
        End If
    End Sub
    Private Async Sub ShowAdminForm_OutputMapping_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerOutputMapping", Me)
        If allowed Then
            Me.ShowAdminForm_OutputMapping()
        End If
    End Sub
    Private Async Sub ShowAdminForm_Environment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerEnvironment", Me)
        If allowed Then
            Me.ShowAdminForm_Environment()
        End If
    End Sub
    ''' <summary>
    ''' Keys and method names do not always share the same plural form: AdministerCycle opens
    ''' ShowAdminForm_Cycles, and AdministerIDLookups opens ShowAdminForm_IDLookups. Copy the exact
    ''' key from the existing handler rather than deriving it from the method name.
    ''' </summary>
    Private Async Sub ShowAdminForm_Cycle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerCycle", Me)
        If allowed Then
            Me.ShowAdminForm_Cycles()
        End If
    End Sub
    Private Async Sub ShowAdminForm_Circuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerCircuit", Me)
        If allowed Then
            Me.ShowAdminForm_Circuits()
        End If
    End Sub
    Private Async Sub ShowAdminForm_IDLookup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerIDLookups", Me)
        If allowed Then
            Me.ShowAdminForm_IDLookups()
        End If
    End Sub
    ''' <summary>
    ''' Unlike the other handlers, this one opens its editor through the shared
    ''' GenericSerialDeviceManager instead of a method on this form. Only the permission check uses
    ''' this form instance.
    ''' </summary>
    Private Async Sub ShowAdminForm_GenericSerialDeviceEditor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerGenericSerialDevices", Me)
        If allowed Then
            GenericSerialDeviceManager.ShowAdminForm_GenericSerialDeviceEditor()
        End If
    End Sub
    Private Async Sub ShowAdminForm_ScanItemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerScanItem", Me)
        If allowed Then
            Me.ShowAdminForm_ScanItems()
        End If
    End Sub

    ''' <summary>
    ''' The same gate pattern, written with the short parameter form. It behaves exactly like the
    ''' ByVal System.Object and System.EventArgs signature above, since ByVal is the default and
    ''' Object is System.Object.
    ''' </summary>
    Private Async Sub ShowAdminForm_FileTemplates_Click(sender As Object, e As EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerFileTemplates", Me)
        If allowed Then
            Me.ShowAdminForm_FileTemplates()
        End If
    End Sub

    ''' <summary>
    ''' On a False result the stream sampling editor is not opened, and this handler shows no
    ''' message of its own.
    ''' </summary>
    Private Async Sub ShowAdminForm_StreamSamplings_Click(sender As Object, e As EventArgs)
        Dim allowed As Boolean = Await BeltadorComponents.LoginScreen.HasPermissions("AdministerStreamSampling", Me)
        If allowed Then
            Me.ShowAdminForm_StreamSamplings()
        End If
    End Sub

End Class
