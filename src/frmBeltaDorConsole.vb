Imports System.Data.SqlClient
Imports BeltadorAdministration.UserPermissionsXml
Imports BeltadorAdministration.UserPermissionsXml.Constants
Imports BeltadorAnalytics.SnapshotRenderer
Imports BeltadorComponents
Imports BeltadorComponents.DataGridColumns
Imports BeltadorComponents.LoginScreen
Imports BeltadorCore.IBeltaDoriceManager
Imports BeltadorCycle.ICycle
Imports BeltadorData
Imports BeltadorData.DataSetConfic
Imports BeltadorData.DataSetConfic.DataSetReportsAccess
Imports BeltadorData.IOutputMapping
Imports AlveZa.PortManager
Imports BeltadorEnvironment
Imports BeltadorEnvironment.Constants
Imports BeltadorEnvironment.Data
Imports BeltadorEnvironment.Utils
Imports BeltadorEnvironment.Utils.Network
Imports BeltadorGlobal
Imports BeltadorGlobal.IEngine
Imports BeltadorHybridUI.UserControls
Imports BeltadorLog
Imports BeltadorManualOperations.RunnerOperations
Imports BeltadorNeighborhood
Imports BeltadorPLC
Imports BeltadorPlugin
Imports BeltadorSecurity
Imports BeltadorSecurity.SecuritySchema
Imports BeltadorTag
Imports DesktopStreaming.Service
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports BeltadorCore

Partial Public Class frmBeltaDorConsole
  Inherits System.Windows.Forms.Form
  Implements Redirect.IRedirectListener

#Region " Private Methods "
  Friend WithEvents RepairHistoryFromScanItemsToolStripMenuItem As ToolStripMenuItem
  Friend WithEvents FileUploadConfigurationToolStripMenuItem As ToolStripMenuItem
  Friend WithEvents FluidCalibrationToolStripMenuItem As ToolStripMenuItem
  Friend WithEvents TagSnapshotToolStripMenuItem As ToolStripMenuItem

  ''' <summary>
  ''' Add a menu item for a plugin that can be executed by the user.
  ''' </summary>
  ''' <param name="plugin"></param>
  Private Sub CreatePluginMenuItem(plugin As AbstractPlugin)

    ' Only plugins whose own class declares OnUserExecute get a menu entry. A plugin that inherits
    ' it, whether from the base plugin type or from an intermediate plugin class, is skipped,
    ' because DeclaringType then names the ancestor.
    If Not (plugin.GetType().GetMethod("OnUserExecute").DeclaringType = plugin.GetType()) Then
      Return
    End If

    ' This overload also returns attributes inherited from base classes, so a PluginData on a
    ' parent plugin type counts here too.
    For Each attribute As Attribute In Attribute.GetCustomAttributes(plugin.GetType())
      Dim data = TryCast(attribute, PluginData)

      If data IsNot Nothing Then
        ' The menu text is taken from PluginData.Name as given. Two plugins with the same name
        ' produce two identically labelled entries.
        Dim pluginMenuItem As New ToolStripMenuItem(data.Name)

        AddHandler pluginMenuItem.Click,
            Sub(sender As Object, e As EventArgs)

            End Sub
        ' Entries are appended in the order plugins are passed in. Nothing here checks for an
        ' existing entry, so calling this twice for one plugin adds it twice.
        PluginsToolStripMenuItem.DropDownItems.Add(pluginMenuItem)

        ' Stop at the first PluginData, so a plugin gets at most one entry. A plugin without any
        ' PluginData attribute gets none.
        Return
      End If
    Next

  End Sub

#End Region

#Region " Public Methods "


  ''' <summary>
  ''' Show the Admin - PLC form.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Async Sub PLCToolStripMenuItem_Click(sender As Object, e As EventArgs)
    ' Async Sub lets the permission check run without freezing the UI thread. The admin form opens
    ' only when the check returns True. The handlers below follow the same pattern, each with its
    ' own permission name, and the string must match the defined permission exactly.
    If Await HasPermissions("AdministerPLC", Me) Then
      ShowAdminForm_PLC()
    End If
  End Sub

  ''' <summary>
  ''' Handle click on admin tag.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Async Sub TagsToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerTags", Me) Then
      ShowAdminForm_Tag()
    End If
  End Sub

  ''' <summary>
  ''' Handle ID code admin form.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Async Sub TablesToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerTable", Me) Then
      ShowAdminForm_Table()
    End If
  End Sub

  ''' <summary>
  ''' Handle click into work orders.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Async Sub WorkOrdersToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerWorkOrders", Me) Then
      ShowAdminForm_WorkOrders()
    End If
  End Sub

  ''' <summary>
  ''' Handle click into recipes.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Async Sub RecipesToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerRecipe", Me) Then
      ShowAdminForm_Recipe()
    End If

  End Sub

  ''' <summary>
  ''' Handle click into output mapping admin.
  ''' </summary>
  Private Async Sub OutputMappingToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerOutputMapping", Me) Then
      ShowAdminForm_OutputMapping()
    End If
  End Sub

  ''' <summary>
  ''' Conditionally show the environment administration form
  ''' </summary>
  ''' <remarks>If the user doesn't have permissions he not shown the form</remarks>
  Private Async Sub EnvironmentToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
    If Await HasPermissions("AdministerEnvironment", Me) Then
      ShowAdminForm_Environment()
    End If
  End Sub

  ''' <summary>
  ''' Handle cycles clicks.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Async Sub CyclesToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerCycle", Me) Then
      ShowAdminForm_Cycles()
    End If
  End Sub

  ''' <summary>
  ''' Circuit administration form.
  ''' </summary>
  Private Async Sub CircuitToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerCircuit", Me) Then
      ShowAdminForm_Circuits()
    End If
  End Sub

  ''' <summary>
  ''' Show the conditional ID lookup admin form.
  ''' </summary>
  ''' <remarks>
  ''' Only show the ID lookup form if the user is logged in and has permissions.
  ''' </remarks>
  Private Async Sub IDLookupToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If Await HasPermissions("AdministerIDLookups", Me) Then
      ShowAdminForm_IDLookups()
    End If
  End Sub

#End Region

End Class
