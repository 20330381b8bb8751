' Menu-click handlers for the console's MDI parent form. Some open administration forms as MDI
' children, with one first awaiting an async permission check. The update commands push their work
' onto thread-pool tasks so the click returns at once. The tag snapshot flattens every tag group
' into rows for a generated sheet document, which is then opened. Two informational windows load
' embedded text resources into read-only rich text boxes inside MDI child forms.
Imports System.Windows.Forms
Imports System.ServiceProcess
Imports System.Drawing
Imports AlveZa.modMainProgram
Imports AlveZa.Configuration
Imports AlveZa.ScanHistory
Imports AlveZa.Components.Cycle
Imports AlveZa.Redirect
Imports System.IO
Imports DataservTranslation

Imports AlveZa.ConnectionMainForm

Imports DataservMessaging.Theme
Imports DataservMessaging


Imports ParallelExtensionsExtras
Imports System.Data.SqlClient
Imports DataservLog
Partial Public Class frmDataServConsole
    Implements AlveZa.Redirect.IRedirectListener

    Private Async Sub FileUploadConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileUploadConfigurationToolStripMenuItem.Click
        ' Awaiting an empty task moves the permission check and form creation into a continuation
        ' that runs after this handler has first returned to its caller.
        Await TaskEx.Run(Sub()
                             Return
                         End Sub)
        ' The upload form opens only when the awaited check returns True; otherwise the click does
        ' nothing.
        If Await DataservComponents.LoginScreen.HasPermissions("AdministerFileUploads", Me) Then
            Dim objAdminFileUpload As New BeltadorHybridUI.AdminFileUpload
            objAdminFileUpload.Datapath = [Global].Configuration.ConfigurationDataPath
            objAdminFileUpload.MdiParent = Me
            ' "/" yields a Double and CInt rounds half to even, so a width of 1001 gives 500.5,
            ' which becomes 500.
            objAdminFileUpload.Width = CInt(Me.Width / 2)
            objAdminFileUpload.Show()
        End If

    End Sub


    Private Sub FluidCalibrationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FluidCalibrationToolStripMenuItem.Click
        Dim cal As New DataservAdministration.AdministrationCalibration()
        cal.DataPath = AlveZa.Global.Configuration.ConfigurationDataPath

        cal.MdiParent = Me
        cal.Show()
    End Sub


    Private Async Sub mnuIgnoreAllUpdates_Click(sender As Object, e As EventArgs) Handles mnuIgnoreAllUpdates.Click
        ' The update routines run on a thread-pool task, so the UI thread is free while they work;
        ' an exception from the task is rethrown at this Await.
        Await TaskEx.Run(AddressOf IgnoreAllUpdates)
    End Sub

    Private Async Sub mnuIgnoreCurrentUpdate_Click(sender As Object, e As EventArgs) Handles mnuIgnoreCurrentUpdate.Click
        Await TaskEx.Run(AddressOf IgnoreCurrentUpdate)

    End Sub

    Private Async Sub mnuApplyUpdate_Click(sender As Object, e As EventArgs) Handles mnuApplyUpdate.Click
        Await TaskEx.Run(AddressOf ApplyUpdate)

    End Sub

    ''' <summary>
    ''' Only a failed update produces any feedback; success is silent. The MessageDisplay is
    ''' constructed and the variable is not used afterwards.
    ''' </summary>
    Private Sub FinishUpdate(form As Form, updateSucceeded As Boolean)

        If Not updateSucceeded Then
            Dim result As New DataservMessaging.MessageDisplay("There was an error in downloading the application update. Please contact support.", Themes.Error, ButtonType.Okay, Nothing)
        End If

    End Sub

    Private Sub TagSnapshotToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TagSnapshotToolStripMenuItem.Click

        Dim groups As List(Of List(Of DataRow))
        Try
            groups = New List(Of List(Of DataRow))

            ' The table only provides the schema for NewRow. The rows are never added to it, so
            ' each one lives only in the group lists.
            Dim refTable As New DataTable()
            refTable.Columns.Add("Group")
            refTable.Columns.Add("Name")
            refTable.Columns.Add("Alias")
            refTable.Columns.Add("Type")
            refTable.Columns.Add("Value")

            ' Gives one row list per tag group, in the order TagGroups enumerates them. A group
            ' with no tags still adds an empty list.
            For Each Group As AlveZa.Components.Tags.TagGroup In AlveZa.modMainProgram.AllDataservTaglist.TagGroups
                Dim rows As New List(Of DataRow)
                For Each t As AlveZa.Components.Tags.Tag In Group.Tags.Values
                    Dim r As DataRow = refTable.NewRow
                    ' The values must follow the column order added above: Group, Name, Alias,
                    ' Type, Value. A Nothing value is written as the text "[NULL]".
                    r.ItemArray = {t.GroupName, t.Name, t.Alias, t.Type, If(t.Value Is Nothing, "[NULL]", t.Value.ToString())}
                    rows.Add(r)
                Next
                groups.Add(rows)
            Next
            Dim path As String = OpenXMLFileGeneration.OutputSheetDocument("tagoutput", groups)
            ' Opens the generated file with its default shell application. A failure here is
            ' caught along with generation errors and shows the same message.
            System.Diagnostics.Process.Start(path)
        Catch ex As Exception
            Dim message As DataservMessaging.MessageDisplay = New DataservMessaging.MessageDisplay("Failed to generate Tag Snapshot Document", Themes.Error, ButtonType.Okay, Nothing)
        End Try

    End Sub


#Region "Startup Logic"

    Private Sub ThirdPartyAcknowledgementsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ThirdPartyAcknowledgementsToolStripMenuItem.Click
        Try
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

            Dim textData As String = ""


            Dim filename = "SolutionLicenseAcknowledgement.txt"
            ' Single throws if no resource name, or more than one, contains the file name. The
            ' empty Catch then swallows it, so no window appears.
            Dim key As String = assembly.GetManifestResourceNames().Single(Function(str) str.Contains(filename))

            Using stream As Stream = assembly.GetManifestResourceStream(key)
                Using reader As StreamReader = New StreamReader(stream)
                    textData = reader.ReadToEnd()
                End Using
            End Using

            ' Puts a space between a colon and "http", so "Site:http" becomes "Site: http" and the
            ' URL starts a separate word for DetectUrls.
            textData = textData.Replace(":http", ": http")

            Dim textBox = New RichTextBox()
            textBox.ReadOnly = True
            textBox.Dock = DockStyle.Fill
            textBox.DetectUrls = True
            textBox.Font = New Drawing.Font("Arial", 14, FontStyle.Bold)
            With textBox
                .Clear()
                .Text = textData
                ' The clicked link text goes straight to Process.Start, which opens it with the
                ' shell's default handler.
                AddHandler .LinkClicked, Sub(s, ea)
                                             Process.Start(ea.LinkText)
                                         End Sub
            End With

            Dim textForm As Form = New Form()

            ' The form is shown as an MDI child of this console, and the padding keeps a 15-pixel
            ' margin around the docked text box.
            textForm.MdiParent = Me
            textForm.Text = "Third-Party Acknowledgements"
            textForm.Width = 1200
            textForm.Height = 550
            textForm.Padding = New Padding(15)

            textForm.Controls.Add(textBox)
            textForm.Show()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Follows the same load-and-display steps as the acknowledgements handler, using a different
    ''' resource, a larger font and a taller, narrower window.
    ''' </summary>
    Private Sub ContactToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ContactToolStripMenuItem.Click
        Try
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

            Dim textData As String = ""

            Dim filename = "RENSANORContact.txt"
            Dim key As String = assembly.GetManifestResourceNames().Single(Function(str) str.Contains(filename))

            Using stream As Stream = assembly.GetManifestResourceStream(key)
                Using reader As StreamReader = New StreamReader(stream)
                    textData = reader.ReadToEnd()
                End Using
            End Using

            textData = textData.Replace(":http", ": http")

            Dim textBox = New RichTextBox()
            textBox.ReadOnly = True
            textBox.Dock = DockStyle.Fill
            textBox.DetectUrls = True
            textBox.Font = New Drawing.Font("Arial", 18, FontStyle.Bold)
            With textBox
                .Clear()
                .Text = textData
                AddHandler .LinkClicked, Sub(s, ea)
                                             Process.Start(ea.LinkText)
                                         End Sub
            End With

            Dim textForm As Form = New Form()

            textForm.MdiParent = Me
            textForm.Text = "CyreTor, Inc. Contacts"
            textForm.Width = 550
            textForm.Height = 950
            textForm.Padding = New Padding(15)

            textForm.Controls.Add(textBox)
            textForm.Show()

        Catch ex As Exception

        End Try
    End Sub


#End Region

End Class
