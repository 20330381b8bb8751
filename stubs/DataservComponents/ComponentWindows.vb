' Stand-in for the maker's DataservComponents library (not available): its windows (splash screen, file drop, recording viewer, performance pool, manual operations, device and backup editors) as plain windows.
Imports System.IO

Namespace Global.DataservComponents.Splash

    ''' <summary>The borderless window that says the program is starting.</summary>
    Public Class SplashScreen
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = False
            ClientSize = New Size(360, 90)
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Font = New Font(Font.FontFamily, 12), .Text = Application.ProductName & vbCrLf & "Starting..."})
        End Sub
    End Class

End Namespace

Namespace Global.DataservComponents

    ''' <summary>Copies files dropped on it into its folder (asking before it replaces one) and lists them.</summary>
    Public Class FileDropForm
        Inherits Form

        Private ReadOnly _folder As String
        Private ReadOnly lstCopied As New ListBox With {.Dock = DockStyle.Fill}

        Public Sub New(folder As String)
            _folder = folder
            Text = "Drop Files - " & folder
            ClientSize = New Size(480, 260)
            AllowDrop = True
            Controls.Add(lstCopied)
            Controls.Add(New Label With {.Dock = DockStyle.Top, .Height = 24, .Text = "Drop files here to copy them into " & folder})
            lstCopied.AllowDrop = True
            AddHandler lstCopied.DragEnter, AddressOf OnFilesEnter
            AddHandler lstCopied.DragDrop, AddressOf OnFilesDropped
        End Sub

        Private Sub OnFilesEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
            e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
        End Sub

        Private Sub OnFilesDropped(sender As Object, e As DragEventArgs) Handles Me.DragDrop
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files Is Nothing Then Return
            For Each source In files.Where(Function(f) File.Exists(f))
                Dim target = Path.Combine(_folder, Path.GetFileName(source))
                Try
                    If File.Exists(target) AndAlso MessageBox.Show(Me, Path.GetFileName(source) & " exists. Replace it?", Text, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Continue For
                    File.Copy(source, target, True)
                    lstCopied.Items.Add("Copied " & Path.GetFileName(source))
                Catch ex As Exception
                    lstCopied.Items.Add("Not copied " & Path.GetFileName(source) & ": " & ex.Message)
                End Try
            Next
        End Sub
    End Class

    ''' <summary>The GBIP devices (leak testers, hipot testers) of Inficon.xml in DataPath.</summary>
    Public Class AdministrationGBIPDevice
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("GBIP Devices", "Inficon.xml")
        End Sub
    End Class

    Public Class AdministrationRestore
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Restore Files")
        End Sub
    End Class

    Public Class AdministrationBarCode
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Bar Codes")
        End Sub
    End Class

    ''' <summary>The engine's Modbus devices.</summary>
    Public Class AdministrationModbus
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New(devices As IList)
            MyBase.New("Modbus Devices")
            ShowList("Modbus Devices", devices)
        End Sub
    End Class

End Namespace

Namespace Global.DataservComponents.Video

    ''' <summary>The recording triggers (tag and value) of the configuration folder.</summary>
    Public Class RecordingViewer
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New(dataPath As String, triggers As DataSet)
            MyBase.New("Recording Viewer")
            Me.DataPath = dataPath
            ShowData(triggers)
            SetStatus(dataPath)
        End Sub
    End Class

End Namespace

Namespace Global.DataservComponents.Performance

    ''' <summary>The samples of a PerformanceMonitor, refreshed while the window is open.</summary>
    Public Class PerformanceMonitorForm
        Inherits Form

        Private ReadOnly _monitor As PerformanceMonitor
        Private ReadOnly grdSamples As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
        Private WithEvents tmrRefresh As New System.Windows.Forms.Timer With {.Interval = PerformanceMonitor.SampleIntervalMs}

        Public Sub New(monitor As PerformanceMonitor)
            _monitor = monitor
            Text = "Performance Pool"
            ClientSize = New Size(640, 360)
            Controls.Add(grdSamples)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            RefreshSamples()
            tmrRefresh.Start()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            tmrRefresh.Stop()
            MyBase.OnFormClosed(e)
        End Sub

        Private Sub RefreshSamples() Handles tmrRefresh.Tick
            If _monitor Is Nothing Then Return
            Dim samples = _monitor.Samples
            samples.Reverse()
            grdSamples.DataSource = samples
        End Sub
    End Class

End Namespace

Namespace Global.DataservComponents.Engine.ManualOperation

    ''' <summary>The manual operations of ManualOperation.xml in the given folder.</summary>
    Public Class OperationsForm
        Inherits DataservAdministration.AdministrationDataForm

        ''' <summary>The engine's tags, shared by every manual operations window.</summary>
        Public Shared Property TagList As Global.AlveZa.Components.Tags.TagList

        Public Sub New(dataPath As String)
            MyBase.New("Manual Operations", "ManualOperation.xml")
            Me.DataPath = dataPath
        End Sub
    End Class

End Namespace
