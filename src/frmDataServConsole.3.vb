' These admin screens each build a DataSet from a schema held in the resources, fill it from an
' XML file in the configuration data directory, and give it to an editor form opened as an MDI
' child of the console. If the read fails and the file exists, the method stops, usually after a
' message, and no editor opens. If the file is missing, it is written out from the schema-only or
' default dataset, and the editor opens on that. Two editors report accepted changes back:
' environment changes go to modMainProgram.LoadEnvironment, and ID lookup saves reload the
' lookups. The lookup handlers are detached when that form closes.
Option Explicit On

Imports DataservData.Database
Imports DataservComponents
Imports DataservSecurity
Imports DataservTag
Imports DataservPLC

Imports DataservScheduledTasks

Partial Public Class frmDataServConsole
    Implements Redirect.IRedirectListener

#Region "Admin screens"
    ''' <summary>
    ''' Show admin form for table config
    ''' </summary>
    ''' 
    Private Sub ShowAdminForm_Table()
        Dim f As New AdministrationTable

        Dim tableSchema As New IO.StringReader(My.Resources.TableSchema)
        Dim ds As New System.Data.DataSet
        ' The schema is read first so that ReadXml loads the file into the tables and column types
        ' it defines, instead of inferring a structure from the data.
        ds.ReadXmlSchema(tableSchema)
        Try
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
        Catch ex As Exception
            ' Unlike the other screens, the message appears before the existence check, so a
            ' missing Table.xml also shows one. An existing file that fails to load ends the
            ' method without opening the editor.
            MsgBox(ex.Message)
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Table.xml") Then Exit Sub
            ' If the file is missing, it is created with whatever the dataset holds at that
            ' point, so the editor always has a file to save back to.
            ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Table.xml")
        End Try

        f.DataPath = [Global].Configuration.ConfigurationDataPath
        f.TableDataset = ds
        f.MdiParent = Me
        f.Show()
    End Sub

    ''' <summary>
    ''' Show admin form for workorder config
    ''' </summary>
    ''' 
    Private Sub ShowAdminForm_WorkOrders()


        ' The designer gets only the data path and no prepared dataset, so loading its own data is
        ' left to the form.
        Dim omf = New AdministrationWorkOrderDesigner With {.DataPath = [Global].Configuration.ConfigurationDataPath, .MdiParent = Me, .Text = "Work Order Designer"}
        omf.Show()


    End Sub


    ''' <summary>
    ''' Show admin form for recipe config
    ''' </summary>
    Private Sub ShowAdminForm_Recipe()

        Dim f As New AdministrationRecipe

        Dim RecipeSchema As New IO.StringReader(My.Resources.Recipe_Structure)
        Dim ds As New System.Data.DataSet
        ds.ReadXmlSchema(RecipeSchema)
        Try
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")
        Catch ex As Exception
            ' An existing but unreadable file stops here, before WriteXml, so the empty dataset is
            ' never written over it.
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Recipe.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' A missing file is only logged here, with no message box, before Recipe.xml is
            ' created.
            AllDataservLog.AddLogItem("Failed to load Recipe.xml, new will be created",
                                      LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Recipe.xml")

        End Try

        f.DataPath = [Global].Configuration.ConfigurationDataPath
        f.RecipeDataset = ds
        f.MdiParent = Me
        f.Show()

    End Sub

    ''' <summary>
    ''' Show admin form for output mapping config
    ''' </summary>
    Private Sub ShowAdminForm_OutputMapping()

        Dim f As New AdministrationOutputMapping(Nothing)


        Dim OutputMappingSchema As New IO.StringReader(My.Resources.Outputmapping_Structure)
        Dim ds As New System.Data.DataSet
        ds.ReadXmlSchema(OutputMappingSchema)
        Try
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
        Catch ex As Exception
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ds.WriteXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
        End Try

        ' Here any read failure gets the same treatment, whether the file is missing or exists but
        ' cannot be read. The data is replaced with the default environment, and that is written
        ' back to Environment.xml.
        Dim EnvironmentSchema As New IO.StringReader(My.Resources.DataEngineEnvironment)
        Dim envds As New System.Data.DataSet
        envds.ReadXmlSchema(EnvironmentSchema)
        Try
            envds.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")

        Catch ex As Exception

            envds = DataservEnvironmentItem.GetDefaultEnvironment()
            envds.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")

        End Try

        f.DataPath = [Global].Configuration.ConfigurationDataPath
        f.OutputMappingDataset = ds
        f.MdiParent = Me
        f.Show()

    End Sub

    Private Sub ShowAdminForm_Environment()

        Dim f As New AdministrationEnvironment

        Dim EnvironmentSchema As New IO.StringReader(My.Resources.DataEngineEnvironment)
        Dim envds As New System.Data.DataSet
        envds.ReadXmlSchema(EnvironmentSchema)
        Try
            envds.ReadXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")

        Catch ex As Exception

            ' Unlike the output mapping screen, an existing file that fails to load is left as it
            ' is, and the editor is not opened.
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Environment.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ' GetDefaultEnvironment returns a dataset that replaces envds, so the schema read
            ' above is not what gets written or edited in this case.
            envds = DataservEnvironmentItem.GetDefaultEnvironment()
            envds.WriteXml([Global].Configuration.ConfigurationDataPath & "Environment.xml")

        End Try

        f.DataPath = [Global].Configuration.ConfigurationDataPath
        f.EnvironmentDataSet = envds
        f.MdiParent = Me
        ' When the editor raises its accepted event, modMainProgram.LoadEnvironment receives it.
        AddHandler f.Environment_Dataset_Accepted, AddressOf modMainProgram.LoadEnvironment
        f.Show()

    End Sub



    Private Sub ShowAdminForm_Cycles()

        ' The outer Try also catches failures in creating the form or reading the schema, which
        ' the other screens do not handle. It shows the stack trace along with the message.
        Try


            Dim f As New AdministrationCycle

            Dim CycleSchema As New IO.StringReader(My.Resources.Cycle_Structure)
            Dim ds As New System.Data.DataSet
            ds.ReadXmlSchema(CycleSchema)
            Try
                ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Cycle.xml")
            Catch ex As Exception
                If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Cycle.xml") Then
                    MsgBox(ex.Message)
                    Exit Sub
                End If
                ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Cycle.xml")
            End Try

            f.DataPath = [Global].Configuration.ConfigurationDataPath
            f.CycleDataset = ds
            f.MdiParent = Me
            f.Show()
        Catch ex As Exception
            MsgBox(ex.Message & Environment.NewLine & ex.StackTrace)
        End Try

    End Sub

    Private Sub ShowAdminForm_Circuits()

        Dim f As New AdministrationCircuit

        Dim CircuitSchema As New IO.StringReader(My.Resources.Circuit_Structure)
        Dim ds As New System.Data.DataSet
        ds.ReadXmlSchema(CircuitSchema)
        Try
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Circuit.xml")
        Catch ex As Exception
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "Circuit.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Circuit.xml")
        End Try

        f.DataPath = [Global].Configuration.ConfigurationDataPath
        f.CircuitDataset = ds
        f.MdiParent = Me
        f.Show()

    End Sub

    Private Sub ShowAdminForm_IDLookups()
        Dim f As New AdministrationIDLookups
        Dim IDLookupsSchema As New IO.StringReader(My.Resources.IDLookups)
        Dim ds As New System.Data.DataSet
        ds.ReadXmlSchema(IDLookupsSchema)
        Try
            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "IdLookups.xml")
        Catch ex As Exception
            If IO.File.Exists([Global].Configuration.ConfigurationDataPath & "IdLookups.xml") Then
                MsgBox(ex.Message)
                Exit Sub
            End If
            ds.WriteXml([Global].Configuration.ConfigurationDataPath & "IdLookups.xml")
        End Try

        f.DataPath = [Global].Configuration.ConfigurationDataPath
        f.IDLookupDataset = ds
        f.MdiParent = Me
        ' Saving in the editor reloads the lookups through IDLookupsUpdated. FormClosed then
        ' detaches both handlers, so the closed form keeps no delegates pointing into this
        ' console.
        AddHandler f.IDLookup_Dataset_Accepted, AddressOf IDLookupsUpdated
        AddHandler f.FormClosed, AddressOf IDLookupFormClosed
        f.Show()
    End Sub
    ''' <summary>
    ''' This handles IDLookup_Dataset_Accepted. The dataset and path it is given are not used; the
    ''' lookups are reloaded through LoadLookups instead.
    ''' </summary>
    Private Sub IDLookupsUpdated(sender As Object, dsIDLookups As DataSet, sDataPath As String)
        AllDataservLog.AddLogItem("Updating ID Lookups from User Save", LogItem.DataservEvents.OnTheFlyConfigAdjustmentAttempted, LogLevel.Info)
        LoadLookups()
    End Sub
    ''' <summary>
    ''' The sender is cast to AdministrationIDLookups, so this handler must only be attached to
    ''' forms of that type, as ShowAdminForm_IDLookups does.
    ''' </summary>
    Private Sub IDLookupFormClosed(sender As Object, e As FormClosedEventArgs)
        RemoveHandler CType(sender, AdministrationIDLookups).IDLookup_Dataset_Accepted, AddressOf IDLookupsUpdated
        RemoveHandler CType(sender, AdministrationIDLookups).FormClosed, AddressOf IDLookupFormClosed

    End Sub


#End Region

End Class
