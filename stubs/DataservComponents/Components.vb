' Stand-in for the maker's DataservComponents library (not available): embedded resources, screen recording, performance sampling and critical configuration issues.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection

Namespace Global.DataservComponents.Common

    Public NotInheritable Class ResourceUtilities
        Private Sub New()
        End Sub

        ''' <summary>The text of the embedded resource of that name, searched in every loaded assembly.</summary>
        Public Shared Function GetStringResource(ByVal resourceName As String) As String
            For Each asm As Assembly In {Assembly.GetExecutingAssembly}.Concat(AppDomain.CurrentDomain.GetAssemblies).Distinct
                If asm.IsDynamic Then Continue For
                Dim name As String = Nothing
                Try
                    name = asm.GetManifestResourceNames.FirstOrDefault(Function(n) String.Equals(n, resourceName, StringComparison.OrdinalIgnoreCase))
                Catch
                End Try
                If name Is Nothing Then Continue For
                Using s = asm.GetManifestResourceStream(name)
                    Using r As New StreamReader(s)
                        Return r.ReadToEnd
                    End Using
                End Using
            Next
            Throw New FileNotFoundException("The embedded resource '" & resourceName & "' does not exist.", resourceName)
        End Function
    End Class

End Namespace

Namespace Global.DataservComponents.Video

    ''' <summary>
    ''' Records a screen as a sequence of JPEG frames in a folder of its own (OutputFolder\yyyyMMdd_HHmmss).
    ''' CaptureTimer is set while recording.
    ''' </summary>
    Public Class ScreenCapture
        Public Const FrameIntervalMs As Integer = 500

        Private ReadOnly _screen As Screen
        Private ReadOnly _lock As New Object
        Private _folder As String
        Private _stopAt As Date

        Private ReadOnly OutputFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "videos")
        Public ReadOnly Property CaptureTimer As Threading.Timer
        ''' <summary>True for a recording fed by a networked HMI rather than this screen (never here).</summary>
        Public ReadOnly Property Networked As Boolean
        Public ReadOnly Property frameCount As Integer

        Public Sub New(ByVal screen As Screen)
            _screen = If(screen, Screen.PrimaryScreen)
        End Sub

        ''' <summary>Starts recording; durationSeconds below 0 records until Stop.</summary>
        Public Sub Start(ByVal durationSeconds As Integer)
            SyncLock _lock
                If _CaptureTimer IsNot Nothing Then Return
                _folder = Path.Combine(OutputFolder, Now.ToString("yyyyMMdd_HHmmss"))
                Directory.CreateDirectory(_folder)
                _frameCount = 0
                _stopAt = If(durationSeconds < 0, Date.MaxValue, Now.AddSeconds(durationSeconds))
                _CaptureTimer = New Threading.Timer(AddressOf Grab, Nothing, 0, FrameIntervalMs)
            End SyncLock
        End Sub

        ''' <summary>Stops recording; a non-empty name renames the recording's folder.</summary>
        Public Sub [Stop](ByVal name As String)
            SyncLock _lock
                If _CaptureTimer Is Nothing Then Return
                _CaptureTimer.Dispose()
                _CaptureTimer = Nothing
                Dim folder = _folder
                If Not String.IsNullOrWhiteSpace(name) Then
                    Dim target = Path.Combine(OutputFolder, String.Join("_", name.Split(Path.GetInvalidFileNameChars)))
                    If Not Directory.Exists(target) Then
                        Directory.Move(folder, target)
                        folder = target
                    End If
                End If
            End SyncLock
        End Sub

        Private Sub Grab(ByVal state As Object)
            SyncLock _lock
                If _CaptureTimer Is Nothing Then Return
                Try
                    Dim b = _screen.Bounds
                    Using bmp As New Bitmap(b.Width, b.Height)
                        Using g = Graphics.FromImage(bmp)
                            g.CopyFromScreen(b.Location, Point.Empty, b.Size)
                        End Using
                        bmp.Save(Path.Combine(_folder, String.Format("frame{0:D6}.jpg", _frameCount)), ImageFormat.Jpeg)
                    End Using
                    _frameCount += 1
                Catch
                    ' A frame that cannot be grabbed is skipped.
                End Try
            End SyncLock
            If Now >= _stopAt Then [Stop]("")
        End Sub
    End Class

End Namespace

Namespace Global.DataservComponents.Performance

    ''' <summary>One sample of the engine process.</summary>
    Public Class PerformanceSample
        Public Property Time As Date
        Public Property CpuPercent As Double
        Public Property WorkingSetBytes As Long
        Public Property ManagedBytes As Long
        Public Property Threads As Integer
    End Class

    ''' <summary>Samples this process's processor use and memory every few seconds, keeping the latest samples.</summary>
    Public Class PerformanceMonitor
        Public Const SampleIntervalMs As Integer = 5000
        Public Const SamplesKept As Integer = 720

        Private ReadOnly _samples As New List(Of PerformanceSample)
        Private ReadOnly _timer As Threading.Timer
        Private _lastCpu As TimeSpan
        Private _lastTime As Date

        Public Sub New()
            Using p = Process.GetCurrentProcess
                _lastCpu = p.TotalProcessorTime
            End Using
            _lastTime = Now
            _timer = New Threading.Timer(AddressOf Sample, Nothing, SampleIntervalMs, SampleIntervalMs)
        End Sub

        Public ReadOnly Property Samples As List(Of PerformanceSample)
            Get
                SyncLock _samples
                    Return New List(Of PerformanceSample)(_samples)
                End SyncLock
            End Get
        End Property

        Private Sub Sample(ByVal state As Object)
            Try
                Using p = Process.GetCurrentProcess
                    Dim cpu = p.TotalProcessorTime, t = Now
                    Dim s As New PerformanceSample With {
                        .Time = t,
                        .CpuPercent = (cpu - _lastCpu).TotalMilliseconds / Math.Max(1, (t - _lastTime).TotalMilliseconds) / Environment.ProcessorCount * 100,
                        .WorkingSetBytes = p.WorkingSet64, .ManagedBytes = GC.GetTotalMemory(False), .Threads = p.Threads.Count}
                    _lastCpu = cpu : _lastTime = t
                    SyncLock _samples
                        _samples.Add(s)
                        If _samples.Count > SamplesKept Then _samples.RemoveAt(0)
                    End SyncLock
                End Using
            Catch
            End Try
        End Sub
    End Class

End Namespace

Namespace Global.DataservComponents.Engine.CriticalConfiguration

    ''' <summary>A configuration problem the engine reports to its clients.</summary>
    <Serializable>
    Public Class CriticalConfigurationIssue
        Public Property Id As String
        Public Property Title As String
        Public Property Description As String
        Public Property Resolution As String

        Public Sub New(ByVal id As String, ByVal title As String, ByVal description As String, ByVal resolution As String)
            Me.Id = id
            Me.Title = title
            Me.Description = description
            Me.Resolution = resolution
        End Sub

        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

    ''' <summary>The issues found; adding an issue whose Id is present replaces it.</summary>
    <Serializable>
    Public Class CriticalConfigurationCollection
        Inherits Collection(Of CriticalConfigurationIssue)

        Protected Overrides Sub InsertItem(index As Integer, item As CriticalConfigurationIssue)
            Dim existing = Me.FirstOrDefault(Function(i) i.Id = item.Id)
            If existing IsNot Nothing Then
                SetItem(IndexOf(existing), item)
            Else
                MyBase.InsertItem(index, item)
            End If
        End Sub
    End Class

End Namespace
