' Stand-in for the maker's DataservPLC library (not available): serial (GBIP) leak-test and hipot devices from Inficon.xml. No device is attached here: ports never open and writes fail.
Imports System.IO

Namespace Global.DataservPLC.Device

    ''' <summary>The DeviceName column of Inficon.xml (a missing value means P3000).</summary>
    Public Enum DeviceType
        P3000 = 0
        HLD6000 = 1
        E3000 = 2
        HYPOT = 3
    End Enum

    ''' <summary>The kind of data a device delivers; iGuide devices report program points and rates.</summary>
    Public Enum Gbip_Devices
        Sniffer = 0
        iGuide = 1
        Hypot = 2
    End Enum

    ''' <summary>One value a device reports, published as a tag named TagName.</summary>
    <Serializable()>
    Public Class GbipDeviceField
        Public Property TagName As String
        ''' <summary>"[NULL]" until the device has answered.</summary>
        Public Property Value As Object = "[NULL]"

        Public Sub New(tagName As String)
            Me.TagName = tagName
        End Sub
    End Class

    ''' <summary>
    ''' A device on a serial port (one Inficon.xml INFICON row). Shortly after it is built it tries
    ''' to open its port once; no device is attached, so OpenPortFailed is raised and the fields keep
    ''' "[NULL]". Writes return a nonzero code and raise WriteToInficonFailed.
    ''' </summary>
    Public MustInherit Class AbstractGbipDevice

        Public Event OpenPortFailed(sender As Object, ex As Exception)
        Public Event ReadFromInficonFailed(sender As Object, ex As Exception)
        Public Event WriteToInficonFailed(sender As Object, ex As Exception)
        Public Event GeneralInficonError(sender As Object, ex As Exception)
        Public Event GbipDeviceTimeoutElapsed(sender As Object)
        Public Event InficonDataRead(sender As Object, args As EventArgs)

        Private Const PortNotOpenResult As Integer = -1
        Private Const UnknownFieldResult As Integer = -2

        Public Property Name As String
        Public Property PortType As Integer
        Public Property PortNumber As Integer
        Public Property BaudRate As Integer
        Public Property StopBits As Integer
        Public Property DataBits As Integer
        Public Property Parity As Integer
        Public Property Handshake As Integer
        Public Property Terminator As String
        Public Property IsOptional As Boolean
        Public Property Fields As New List(Of GbipDeviceField)
        Public Property LastRead As DateTime = DateTime.Now
        Public Property InCycle As Boolean
        Public Property Retry As Boolean = True
        Public Property TimeoutCount As Integer

        Public MustOverride ReadOnly Property DeviceType As Gbip_Devices

        Protected Sub New(row As DataRow)
            Name = CStr(row("Name"))
            PortType = IntOf(row, "PortType")
            PortNumber = IntOf(row, "PortNumber")
            BaudRate = IntOf(row, "BaudRate")
            StopBits = IntOf(row, "StopBits")
            DataBits = IntOf(row, "DataBits")
            Parity = IntOf(row, "Parity")
            Handshake = IntOf(row, "Handshake")
            Terminator = If(row.Table.Columns.Contains("Terminator") AndAlso Not row.IsNull("Terminator"), CStr(row("Terminator")), "")
            IsOptional = row.Table.Columns.Contains("Optional") AndAlso Not row.IsNull("Optional") AndAlso CBool(row("Optional"))
            For Each fieldName As String In FieldNames()
                Fields.Add(New GbipDeviceField(fieldName))
            Next
            ' The first open attempt waits until the loader has attached its handlers.
            Task.Delay(1000).ContinueWith(Sub(t) Startup())
        End Sub

        Private Shared Function IntOf(row As DataRow, column As String) As Integer
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return 0
            Return CInt(row(column))
        End Function

        ''' <summary>The tag names of the values this kind of device reports.</summary>
        Protected MustOverride Function FieldNames() As IEnumerable(Of String)

        Protected Shared Function SnifferFieldNames(withIGuide As Boolean) As List(Of String)
            Dim names As New List(Of String) From {"InficonLiveReading", "InficonProbeButton", "InficonSnifferZero"}
            If withIGuide Then
                names.AddRange({"InficonIGuideProgramSet", "InficonIGuideGlobalLevel", "InficonIGuideGlobalTrigger", "InficonIGuideSniffPoints", "InficonIGuideCurrentPoint"})
                For point As Integer = 1 To 99
                    names.Add("InficonIGuideLeakRate_Point_" & point.ToString())
                Next
            End If
            Return names
        End Function

        Private ReadOnly Property PortDescription As String
            Get
                Return If(PortType = 0, "COM" & PortNumber.ToString(), "port " & PortNumber.ToString())
            End Get
        End Property

        ''' <summary>Opens the device's port; no device is attached, so OpenPortFailed is raised.</summary>
        Public Sub Startup()
            RaiseEvent OpenPortFailed(Me, New IOException($"Device '{Name}': {PortDescription} is not available (no device attached)."))
        End Sub

        ''' <summary>Closes the device's port (it never opened here).</summary>
        Public Sub Shutdown()
        End Sub

        ''' <summary>Sends a tag's value to the device field of the same name. 0 means written.</summary>
        Public Function WriteTag(tag As Global.AlveZa.Components.Tags.Tag) As Integer
            If Not Fields.Any(Function(f) String.Equals(f.TagName, tag.Name, StringComparison.OrdinalIgnoreCase)) Then
                RaiseEvent WriteToInficonFailed(Me, New ArgumentException($"Device '{Name}' has no field '{tag.Name}'."))
                Return UnknownFieldResult
            End If
            RaiseEvent WriteToInficonFailed(Me, New IOException($"Device '{Name}': {PortDescription} is not open, '{tag.Name}' was not written."))
            Return PortNotOpenResult
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class InficonP3000
        Inherits AbstractGbipDevice

        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub

        Public Overrides ReadOnly Property DeviceType As Gbip_Devices
            Get
                Return Gbip_Devices.iGuide
            End Get
        End Property

        Protected Overrides Function FieldNames() As IEnumerable(Of String)
            Return SnifferFieldNames(True)
        End Function
    End Class

    Public Class InficonHLD6000
        Inherits AbstractGbipDevice

        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub

        Public Overrides ReadOnly Property DeviceType As Gbip_Devices
            Get
                Return Gbip_Devices.iGuide
            End Get
        End Property

        Protected Overrides Function FieldNames() As IEnumerable(Of String)
            Return SnifferFieldNames(True)
        End Function
    End Class

    Public Class InficonE3000
        Inherits AbstractGbipDevice

        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub

        Public Overrides ReadOnly Property DeviceType As Gbip_Devices
            Get
                Return Gbip_Devices.Sniffer
            End Get
        End Property

        Protected Overrides Function FieldNames() As IEnumerable(Of String)
            Return SnifferFieldNames(False)
        End Function
    End Class

    ''' <summary>The loaded devices, by position or by name (case-insensitive).</summary>
    Public Class GbipDeviceCollection
        Implements IEnumerable(Of AbstractGbipDevice)

        Private ReadOnly _items As New List(Of AbstractGbipDevice)

        Public Function Add(device As AbstractGbipDevice) As Integer
            SyncLock _items
                _items.Add(device)
                Return _items.Count - 1
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As AbstractGbipDevice
            Get
                Return _items(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As AbstractGbipDevice
            Get
                Return _items.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of AbstractGbipDevice) Implements IEnumerable(Of AbstractGbipDevice).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Global.DataservPLC.Device.Hypot

    ''' <summary>A hipot tester listed in Inficon.xml (DeviceName 3). It reports no values here.</summary>
    Public Class HypotDevice
        Inherits AbstractGbipDevice

        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub

        Public Overrides ReadOnly Property DeviceType As Gbip_Devices
            Get
                Return Gbip_Devices.Hypot
            End Get
        End Property

        Protected Overrides Function FieldNames() As IEnumerable(Of String)
            Return New String() {}
        End Function
    End Class

    ''' <summary>The hipot tester's setup window. With no tester attached it says so and offers Close.</summary>
    Public Class HypotSetup
        Inherits Form

        Private WithEvents btnClose As New Button With {.Text = "Close", .Location = New Point(12, 48), .Width = 90}

        Public Sub New()
            Text = "Hypot Setup"
            ClientSize = New Size(360, 90)
            Controls.Add(New Label With {.AutoSize = True, .Location = New Point(12, 16), .Text = "No hipot tester is connected to this system."})
            Controls.Add(btnClose)
        End Sub

        Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
            Close()
        End Sub
    End Class

End Namespace
