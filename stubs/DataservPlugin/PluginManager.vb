' Stand-in for the maker's DataservPlugin library (not available): plug-in assemblies loaded from the Scripts folder and the hooks the engine calls on them.
Imports System.IO
Imports System.Reflection
Imports DataservLog

Namespace Global.DataservPlugin

    ''' <summary>How badly a plug-in's failures should be treated by the engine.</summary>
    Public Enum ErrorSeverity
        None = 0
        Infrequent = 1
        High = 2
    End Enum

    ''' <summary>Names a plug-in (its menu entry when it offers OnUserExecute).</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
    Public Class PluginData
        Inherits Attribute
        Public Property Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' Finds the plug-ins: every public, non-abstract class deriving from AbstractPlugin in the
    ''' *.dll files of a folder. Each is created once, given the Context and kept in Plugins.
    ''' </summary>
    Public NotInheritable Class PluginManager
        Private Sub New()
        End Sub

        Public Shared Property Context As EngineContext
        Public Shared ReadOnly Property Plugins As New List(Of AbstractPlugin)

        Public Shared Sub LoadPlugins(ByVal folder As String)
            If Not Directory.Exists(folder) Then Return
            For Each dll As String In Directory.GetFiles(folder, "*.dll")
                Dim found As Type()
                Try
                    Dim asm As Assembly = Assembly.LoadFrom(dll)
                    found = asm.GetExportedTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(AbstractPlugin).IsAssignableFrom(t)).ToArray
                Catch ex As Exception
                    Log.GetInstance.AddLogItem("Plugin assembly '" & dll & "' could not be loaded.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    Continue For
                End Try
                For Each t As Type In found
                    If Plugins.Any(Function(p) p.GetType.FullName = t.FullName) Then Continue For
                    Try
                        Dim plugin = DirectCast(Activator.CreateInstance(t), AbstractPlugin)
                        plugin.Context = Context
                        Plugins.Add(plugin)
                        Log.GetInstance.AddLogItem("Plugin '" & t.FullName & "' loaded from '" & dll & "'.", LogItem.DataservEvents.Startup, LogLevel.Info)
                    Catch ex As Exception
                        Log.GetInstance.AddLogItem("Plugin '" & t.FullName & "' could not be created.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    End Try
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Base of every plug-in. Each hook has a neutral default (True = carry on, False = nothing
    ''' claimed) so a plug-in overrides only what it needs.
    ''' </summary>
    Public MustInherit Class AbstractPlugin

        Public Enum PluginCallReason
            None = 0
            XPathSkip = 1
        End Enum

        Public Property Context As EngineContext
        Public Property Severity As ErrorSeverity = ErrorSeverity.Infrequent
        Public Property TaskCancelled As Boolean
        Public Property LastError As Date
        ''' <summary>Set by a plug-in that wants the engine to act for the given reason (e.g. skip a cloned circuit).</summary>
        Public Property Reason As PluginCallReason = PluginCallReason.None

        Public Sub AddLogItem(ByVal message As String, ByVal level As LogLevel)
            Log.GetInstance.AddLogItem(Prefix() & message, LogItem.DataservEvents.CustomizationNotice, level)
        End Sub

        Public Sub AddLogItem(ByVal message As String, ByVal ex As Exception, ByVal level As LogLevel)
            Log.GetInstance.AddLogItem(Prefix() & message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, level)
        End Sub

        Private Function Prefix() As String
            Return "Plugin " & Me.GetType.Name & ": "
        End Function

        ''' <summary>Gives the plug-in the new tag list after the engine rebuilt it.</summary>
        Public Overridable Sub UpdateContextTaglist(ByVal taglist As Object)
            If Context IsNot Nothing Then Context.DataservTaglist = taglist
        End Sub

        ''' <summary>Run once after loading.</summary>
        Public Overridable Sub DoAction()
        End Sub

        ''' <summary>Run from the plug-in's menu entry.</summary>
        Public Overridable Sub OnUserExecute()
        End Sub

        Public Overridable Sub NotifyOfEvent(ByVal reason As PluginCallReason, ByVal item As Object)
        End Sub

        Public Overridable Function ModifyGeneratedManualOperation(ByVal operations As Object, ByVal cycle As Object) As Boolean
            Return False
        End Function

        Public Overridable Sub CircuitCompleted(ByVal activation As Object)
        End Sub

        Public Overridable Sub OnCircuitComplete(ByVal circuit As Object)
        End Sub

        ''' <summary>True when the plug-in wrote the output mapping itself.</summary>
        Public Overridable Function OutputMappingProcessed(ByVal outputMapping As Object) As Boolean
            Return False
        End Function

        Public Overridable Function OnWatchdogProcessed(ByVal rules As Object, ByRef result As Object, ByRef prompt As Boolean) As DataservWatchdog.Rule.RuleCheckStatus
            Return DataservWatchdog.Rule.RuleCheckStatus.Unevaluated
        End Function

        Public Overridable Sub OnWatchdogFinished(ByVal status As Object)
        End Sub

        Public Overridable Function PreUpdateMultipleModels(ByVal database As Object, ByVal recipeName As Object, ByVal dataStream As Object, ByVal models As List(Of String), ByVal parameters As Object) As Boolean
            Return True
        End Function

        Public Overridable Function PostUpdateMultipleModels(ByVal database As Object, ByVal recipeName As Object, ByVal dataStream As Object, ByVal models As List(Of String), ByVal parameters As Object) As Boolean
            Return True
        End Function

        ''' <summary>False when the plug-in carried out the manual operation itself.</summary>
        Public Overridable Function TryCustom_ManualOperation(ByVal request As Object, ByVal operation As Object) As Boolean
            Return True
        End Function

        Public Overridable Function OnTableChanging(ByVal table As Object, ByVal oldData As Object, ByVal changes As Object) As Boolean
            Return True
        End Function

        Public Overridable Function OnTableChanged(ByVal table As Object, ByVal oldData As Object, ByVal changes As Object) As Boolean
            Return True
        End Function

        Public Overridable Sub OnRunThisModel(ByVal cycle As Object)
        End Sub

        Public Overridable Function ShouldSkipCircuit(ByVal scanItems As Object, ByVal circuit As Object) As Boolean
            Return False
        End Function

        Public Overridable Sub OnCircuitSkipped(ByVal circuit As Object)
        End Sub

        Public Overridable Sub OnCycleProcessed(ByVal cycle As Object)
        End Sub

        Public Overridable Sub OnCycleStarted(ByVal cycle As Object)
        End Sub

        ''' <summary>True when the plug-in confirmed the key components itself.</summary>
        Public Overridable Function OnKeyComponentsProcessed(ByVal cycle As Object, ByVal circuit As Object, ByVal keyComponentModel As Object) As Boolean
            Return False
        End Function

        Public Overridable Function OnScanItemsValidated(ByVal scanItems As Object) As Boolean
            Return True
        End Function

        Public Overridable ReadOnly Property ShowRecipeLoading As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable Function OnRecipeRead(ByRef recipe As Object, ByVal circuit As Object, ByVal scanItems As Object, ByRef response As String, ByRef request As Object) As Boolean
            Return True
        End Function

        Public Overridable Function OnRecipeWrite(ByVal recipeFields As Object, ByVal circuit As Object, ByVal scanItems As Object) As Boolean
            Return True
        End Function

        ''' <summary>Shows an image file to the operator in a plain window.</summary>
        Public Overridable Sub ShowImageToUser(ByVal title As String, ByVal imagePath As String, ByVal modal As Boolean)
            Dim show As Action = Sub()
                                     Dim f As New Form With {.Text = title, .StartPosition = FormStartPosition.CenterScreen, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                                     Dim pic As New PictureBox With {.SizeMode = PictureBoxSizeMode.AutoSize}
                                     Using fs As New FileStream(imagePath, FileMode.Open, FileAccess.Read)
                                         pic.Image = New Bitmap(Image.FromStream(fs))
                                     End Using
                                     f.Controls.Add(pic)
                                     _images.Add(f)
                                     AddHandler f.FormClosed, Sub() _images.Remove(f)
                                     If modal Then f.ShowDialog() Else f.Show()
                                 End Sub
            Dim owner = Application.OpenForms.Cast(Of Form).FirstOrDefault
            If owner IsNot Nothing AndAlso owner.InvokeRequired Then owner.Invoke(show) Else show()
        End Sub

        ''' <summary>Closes the windows opened by ShowImageToUser.</summary>
        Public Overridable Sub CloseImages()
            For Each f In _images.ToList
                If f.InvokeRequired Then f.Invoke(Sub() f.Close()) Else f.Close()
            Next
        End Sub

        Private ReadOnly _images As New List(Of Form)
    End Class

End Namespace
