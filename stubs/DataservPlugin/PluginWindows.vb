' Stand-in for the maker's DataservPlugin library (not available): the plugin viewer and review windows, which list the plugin scripts of a folder.
Imports System.IO

Namespace Global.DataservPlugin

    ''' <summary>Lists the plugin script files of the folder and the plugins loaded in the engine.</summary>
    Public Class PluginForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New(folder As String)
            MyBase.New("Plugins - " & folder)
            DataPath = folder
            ShowList("Scripts", ScriptFiles(folder))
            ShowList("Loaded", PluginManager.Plugins.Select(Function(p) New With {.Plugin = p.GetType.FullName}).ToList)
        End Sub

        Friend Shared Function ScriptFiles(folder As String) As IList
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return New List(Of Object)
            Return Directory.GetFiles(folder).Select(Function(f) New FileInfo(f)).OrderBy(Function(f) f.Name).
                Select(Function(f) New With {.Name = f.Name, .Size = f.Length, .Modified = f.LastWriteTime}).ToList
        End Function
    End Class

    ''' <summary>Lists the plugin script files of the folder with their size and last change, for review.</summary>
    Public Class PluginReviewForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New(folder As String, reviewer As Object)
            MyBase.New("Plugin Review/Audit - " & folder)
            DataPath = folder
            ShowList("Scripts", PluginForm.ScriptFiles(folder))
        End Sub
    End Class

End Namespace
