' Part of the main console form class, these handlers connect menu items and buttons to
' administration screens, test tools and maintenance actions. Each administration handler awaits
' LoginScreen.HasPermissions with a named permission and, only when it returns True, creates the
' matching configuration form, sets this form as its MDI parent so it opens inside the console,
' and displays it. Tool and maintenance handlers open test forms or call helper routines directly,
' with no permission check. Only the leak prompts and software update handlers catch exceptions,
' showing the message in a message box.
Imports System.Windows.Forms
Imports System.ComponentModel

Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Security
Imports System.Security.Permissions
Imports System.Net.Dns
Imports System.Net.IPAddress 'Helps deal with IP Address specific functions
Imports System.Net.NetworkInformation
Imports System.Net
Imports System.Net.Sockets

Imports AlveZa.Comm
Imports AlveZa.Components
Imports BeltadorComponents


Partial Public Class frmBeltaDorConsole
    Inherits Form
    Implements Redirect.IRedirectListener


#Region " Local Constants, Types & Variables "


#End Region


#Region " Initialisation "


#End Region

#Region " Basic / Main Menu Features "


#End Region

#Region " Administration Menu Features "

    ''' <summary>
    ''' Async Sub lets the permission check be awaited without blocking the form; the task
    ''' administration screen opens only when it grants access.
    ''' </summary>
    Private Async Sub AdministerTasksToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerTasks", Me) Then ShowAdminForm_Tasks()
    End Sub

    Private Async Sub AdministerSMTPToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerMail", Me) Then
            Dim oMailForm As New BeltadorNotification.MailConfigForm
            oMailForm.MdiParent = Me
            ' The mail form is displayed through DisplayFormDSE3 rather than Show, after its MDI
            ' parent has been set.
            oMailForm.DisplayFormDSE3()
        End If
    End Sub

    Private Async Sub AdministerSMSGatewaysToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerNotificationDataSources", Me) Then
            Dim oDatasourceConfigForm As New BeltadorNotification.DatasourceConfigForm
            oDatasourceConfigForm.MdiParent = Me
            oDatasourceConfigForm.DisplayFormDSE3()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same permission name as the remote rule form handler below, so one grant opens both
    ''' rule screens.
    ''' </summary>
    Private Async Sub AdministerBasicRulesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerNotificationRules", Me) Then
            Dim oBRCF As New BeltadorNotification.BasicRuleConfigForm
            oBRCF.MdiParent = Me
            oBRCF.DisplayFormFromDSE3()
        End If
    End Sub

    Private Async Sub AdministerContactsToolStripMenuItem_Click(sender As Object, e As EventArgs)

        If Await LoginScreen.HasPermissions("AdministerNotificationAliases", Me) Then
            Dim oAliasForm As New BeltadorNotification.AliasForm
            oAliasForm.MdiParent = Me
            oAliasForm.DisplayFormFromDSE3()
        End If

    End Sub

    Private Async Sub AdministerLeakNotificationFormsToolStripMenuItem_Click(sender As Object, e As EventArgs)

        ' The Try also covers the awaited permission check, so a failure there or while building
        ' the form is reported and no screen opens.
        Try
            If Await LoginScreen.HasPermissions("AdministerLeakPrompts", Me) Then
                Dim oLeakPrompts As AdministrationLeakPrompts

                ' The leak prompts form is given the global configuration data path when it is
                ' constructed.
                oLeakPrompts = New AdministrationLeakPrompts(AlveZa.Global.Configuration.ConfigurationDataPath)
                oLeakPrompts.MdiParent = Me
                oLeakPrompts.Show()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Async Sub AdministerRRCFRemoteToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Await LoginScreen.HasPermissions("AdministerNotificationRules", Me) Then
            Dim oRRCF As New BeltadorNotification.RuleConfigForm_Remote(AlveZa.Global.Configuration.ConfigurationDataPath)
            oRRCF.MdiParent = Me
            ' ErrorClose is read straight after construction; when it is True the form is never
            ' shown, so a form that reported a problem while being built stays hidden.
            If Not oRRCF.ErrorClose Then oRRCF.Show()
        End If
    End Sub

#End Region

#Region " Maintenance Menu Features "


#End Region

#Region " Tools Features "

    Private Sub OpenISO15765TestToolStripMenuItem_Click(sender As Object, e As EventArgs)

        OpenISO15765TestForm()

    End Sub

    Private Sub OpenMisatixStatusFormToolStripMenuItem_Click(sender As Object, e As EventArgs)

        ' A fixed serial string is passed, so every click tests the same serial.
        Dim iSerial As String = "123456"

        TestMISATIX(iSerial)

    End Sub

    Private Sub OpenTexasParamaterStatusTestToolStripMenuItem_Click(sender As Object, e As EventArgs)

        ' No MdiParent is set, so this test form opens as a separate top-level window rather than
        ' inside the console.
        Dim tf As New BeltadorCustomizations.Drarivia.Texas.AmsTestForm
        tf.Show()

    End Sub

    Private Sub Button_TestParse_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button_TestNetwork_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub Button_DumpBinary_Click(sender As Object, e As EventArgs)

        AllBeltadorHMIList.Dump()

    End Sub


#End Region

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Button_RequestScreen_All_Click(sender As Object, e As EventArgs)
        ' The confirmation appears as soon as RequestScreenFromAllHMI returns, so it confirms that
        ' the requests were sent, not that any HMI replied.
        RequestScreenFromAllHMI("TEST")
        MessageBox.Show("Request(s) Sent.")
    End Sub

    Private Sub Button_CifSDS_UPDATE_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button_UpdateSoftware_Click(sender As Object, e As EventArgs)

        Try
            modBeltadorUpdate.UpdateSoftware()

        Catch ex As Exception
            '  the software update process could not complete
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkClickedEventArgs)
        ' The link text itself is passed to Process.Start, so the shell opens it with its default
        ' handler, for example a browser for a web address.
        System.Diagnostics.Process.Start(e.LinkText)
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkClickedEventArgs)
        System.Diagnostics.Process.Start(e.LinkText)
    End Sub

End Class
