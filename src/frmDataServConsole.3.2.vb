Imports DataservAdministration
Imports DataservData
Imports DataservGlobal
Imports DataservCommunications
Imports DataservPLC
Imports DataservManualOperations
Imports DataservPlugin
Imports DataservHybridUI
Imports DataservComponents
Imports DataservLookup

Partial Class frmDataServConsole
    Inherits System.Windows.Forms.Form

#Region "Console Administration"

    ''' <summary>
    ''' Async Sub lets the permission check be awaited without blocking the UI thread. The code
    ''' after the await resumes on the UI thread, so the editor is shown from there. An exception
    ''' thrown here has no caller to return to and surfaces on the UI thread.
    ''' </summary>
    Private Async Sub mnuDesigner_PLC_Click(sender As Object, e As System.EventArgs) Handles mnuDesigner_PLC.Click

        'Check authorization
        'Return if not authorized
        If Not Await LoginScreen.HasPermissions("AdministerPLC", Me) Then Return

        'Show the PLC Admin form, connecting directly to the PLC
        ShowAdminForm_PLC()

    End Sub


    ''' <summary>
    ''' Each handler passes its own permission name as a literal. Changing the literal changes which
    ''' permission gates the editor. Note this one is plural while the others are singular.
    ''' </summary>
    Private Async Sub mnuDesigner_Tag_Click(sender As Object, e As System.EventArgs) Handles mnuDesigner_Tag.Click
        'Reject user if lacking authorization
        If Not Await LoginScreen.HasPermissions("AdministerTags", Me) Then Return

        'Show the Tag Admin form, connected to the db
        ShowAdminForm_Tag()
    End Sub

    Private Async Sub mnuDesigner_Table_Click(sender As Object, e As System.EventArgs) Handles mnuDesigner_Table.Click
        'Check authorization
        'Return if not authorized
        If Not Await LoginScreen.HasPermissions("AdministerTable", Me) Then Return

        'Show the Table Admin form, connecting directly to the DB
        ShowAdminForm_Table()
    End Sub

    ''' <summary>
    ''' The editor is shown only when the awaited check returns True. Otherwise the click ends with
    ''' no further effect.
    ''' </summary>
    Private Async Sub mnuDesigner_WorkOrders_Click(sender As Object, e As System.EventArgs) Handles mnuDesigner_WorkOrders.Click
        'Check authorization
        'Return if not authorized
        If Not Await LoginScreen.HasPermissions("AdministerWorkOrders", Me) Then Return

        'Show the Work Order Admin form, connected to the DB
        ShowAdminForm_WorkOrders()
    End Sub

    Private Async Sub mnuRecipe_Click(sender As Object, e As System.EventArgs) Handles mnuRecipe.Click
        'Check authorization
        'Return if not authorized
        If Not Await LoginScreen.HasPermissions("AdministerRecipe", Me) Then Return

        'Show the Recipe Form, connecting directly to the DB
        ShowAdminForm_Recipe()
    End Sub

    Private Async Sub mnuOutputMappings_Click(sender As Object, e As System.EventArgs) Handles mnuOutputMappings.Click
        'Reject user if lacking authorization
        If Not Await LoginScreen.HasPermissions("AdministerOutputMapping", Me) Then Return

        'Show the Output Mapping Form, connecting directly to the DB
        ShowAdminForm_OutputMapping()
    End Sub
    Private Async Sub mnuDesignerEnvironment_Click(sender As Object, e As System.EventArgs) Handles mnuDesignerEnvironment.Click
        'Check authorization
        'Return if not authorized
        If Not Await LoginScreen.HasPermissions("AdministerEnvironment", Me) Then Return

        'Show the Environment Admin form, connecting directly to the DB
        ShowAdminForm_Environment()
    End Sub
    Private Async Sub mnuCycles_Click(sender As Object, e As System.EventArgs) Handles mnuCycles.Click
        'Reject user if lacking authorization
        If Not Await LoginScreen.HasPermissions("AdministerCycle", Me) Then Return

        'Show the Cycles/Sequences Form, connecting directly to the DB
        ShowAdminForm_Cycles()
    End Sub
    Private Async Sub mnuCircuits_Click(sender As Object, e As System.EventArgs) Handles mnuCircuits.Click
        'Reject user if lacking authorization
        If Not Await LoginScreen.HasPermissions("AdministerCircuit", Me) Then Return

        'Show the Circuits Form, connecting directly to the DB
        ShowAdminForm_Circuits()
    End Sub
#End Region


End Class
