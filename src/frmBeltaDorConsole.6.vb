' Console menu handlers that open tool windows and run tests or exports, plus the form's dispose
' logic. Most handlers just build a dialog, a modeless window or an MDI child and show it. Others
' send screen requests to every HMI, issue a file upload request, or report a failed application
' update. The tag snapshot walks every tag group in AllBeltadorTaglist, builds one worksheet per
' group and opens the generated spreadsheet.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports BeltadorAdministration.Configuration
Imports BeltadorCommunications.Hybrid.UI.ComputerFileObjects
Imports BeltadorCommandLine
Imports BeltadorComponents.UI.UIC
Imports BeltadorCustomizations
Imports BeltadorData
Imports BeltadorData.Sql.Server.UpdateItems.Security
Imports AlveZa.Client
Imports AlveZa.NewRecipeSelection
Imports AlveZa.Redirect
Imports AlveZa.TagGroups
Imports BeltadorEngineerTools
Imports BeltadorGlobal
Imports BeltadorGlobal.Constant
Imports BeltadorGlobal.Configuration.Sql.Server
Imports BeltadorGlobal.Configuration
Imports BeltadorGlobal.DataTypes
Imports BeltadorMessaging
Imports BeltadorNotification.WatchAndAlertManagerV2
Imports BeltadorOptionCodes
Imports BeltadorPlugin
Imports BeltadorScheduledTasks
Imports BeltadorTag
Imports Microsoft.VisualBasic.CompilerServices
Imports System.ServiceProcess

Partial Public Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements IRedirectListener

    'Required by the Windows Form Designer

    Private Sub GenerateTranslationCSVToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerateTranslationCSVToolStripMenuItem.Click
        Try


        Catch ex As Exception

        End Try
    End Sub

    Private Sub AnalyticsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnalyticsToolStripMenuItem.Click
        ' ShowDialog is modal, so the console stays blocked until the analytics prompt is closed.
        Dim ap As New BeltadorAnalytics.AnalyticsPrompt()
        ap.ShowDialog()
    End Sub

    Private Sub DataDumpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DataDumpToolStripMenuItem.Click
        Dim d As New DataDump
        ' The console's listen port is handed to the data dump so it works against the same port.
        d.DisplayForm(iListenPort)
    End Sub

    Private Sub HypotSetupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HypotSetupToolStripMenuItem.Click
        Dim w As New BeltadorPLC.Device.Hypot.HypotSetup
        w.Show()
    End Sub

    Private Sub ScreenGrabTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ScreenGrabTestToolStripMenuItem.Click
        ' Task.Run keeps the HMI requests off the UI thread, so the click returns at once; the
        ' confirmation shows only after RequestScreenFromAllHMI returns.
        Task.Run(
            Sub()
                RequestScreenFromAllHMI("TEST")
                MessageBox.Show("Request(s) Sent.")
            End Sub
            )
    End Sub

    Private Sub FileUploadTestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadTestToolStripMenuItem.Click
        Dim obj As New AlveZa.Global.Models.FileUploadRequest
        ' A default-constructed request is issued with Nothing as the second argument.
        modFileUpload.IssueFileUploadRequest(obj, Nothing)
    End Sub

    Private Sub RepairHistoryFromScanItemsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RepairHistoryFromScanItemsToolStripMenuItem.Click
        Dim form = New frmFixHistoryFromScanItems
        ' Setting MdiParent makes the window a child inside the console rather than a separate
        ' top-level form.
        form.MdiParent = Me
        form.Show()
    End Sub

    Private Sub FluidCalibrationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FluidCalibrationToolStripMenuItem.Click
        Dim form As New AdministrationCalibration
        ' DataPath is set from the shared configuration before Show, so the calibration form has
        ' it when it loads.
        form.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath
        form.MdiParent = Me
        form.Show()
    End Sub
    Private Sub FinishUpdate(ByVal form As Form, ByVal updateSucceeded As Boolean)
        ' A successful update needs no further action here; only a failure shows an error message.
        If (Not updateSucceeded) Then

            Dim done = New MessageDisplay("There was an error in downloading the application update. Please contact support.",
                                          BeltadorMessaging.Theme.Themes.Error,
                                          ButtonType.Okay,
                                          Nothing)
        End If

    End Sub

    Private Sub TagSnapshotToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TagSnapshotToolStripMenuItem.Click
        Try

            ' Each inner list becomes one worksheet, one per tag group, in the order of
            ' AllBeltadorTaglist.TagGroups.
            Dim worksheets = New List(Of List(Of DataRow))
            ' The table supplies the five-column schema; NewRow rows take it on but are kept in
            ' the lists, not added to the table.
            Dim baseTable = New DataTable
            With baseTable.Columns
                .Add("Group")
                .Add("Name")
                .Add("Alias")
                .Add("Type")
                .Add("Value")
            End With

            For Each group As AlveZa.Components.Tags.TagGroup In AllBeltadorTaglist.TagGroups
                Dim rows = New List(Of DataRow)
                For Each t As AlveZa.Components.Tags.Tag In group.Tags.Values
                    Dim r = baseTable.NewRow
                    r.ItemArray = {
                        t.GroupName,
                        t.Name,
                        t.Alias,
                        t.Type,
                        If(IsNothing(t.Value), "[NULL]", t.Value.ToString)
                    }
                    rows.Add(r)
                Next
                worksheets.Add(rows)
            Next

            Dim output = OpenXMLFileGeneration.OutputSheetDocument("tagoutput", worksheets)
            ' The value returned by the generator is passed to Process.Start, which opens it with
            ' the shell's associated application.
            Process.Start(output)

            Return

        Catch ex As Exception
            ' Any exception while building, writing or opening the snapshot ends here with one
            ' generic error dialog.
            Dim done = New MessageDisplay("Failed to generate Tag Snapshot Document",
                                          BeltadorMessaging.Theme.Themes.Error,
                                          ButtonType.Okay,
                                          Nothing)
        End Try
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose call; the Finally still runs
            ' base disposal if components.Dispose throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
