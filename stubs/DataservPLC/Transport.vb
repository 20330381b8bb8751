' Stand-in for the maker's DataservPLC library (not available): Modbus flowmeters from Flowmeter.xml. No flowmeter is attached here: ports never open, coil writes report ModbusWriteError.
Imports System.IO

Namespace Global.DataservPLC.Transport

    Public Class FlowmeterRegisterResolver
        ''' <summary>How a flowmeter register's raw value is decoded.</summary>
        Public Enum RegisterType
            [Integer] = 0
            Float = 1
            Ascii = 2
            Lookup = 3
        End Enum
    End Class

    ''' <summary>A holding register of a flowmeter, published as tag TagPrefix + Display.</summary>
    Public Class FlowmeterRegister
        Public Property Display As String
        Public Property Address As Integer
        Public Property RegisterDataType As FlowmeterRegisterResolver.RegisterType
        ''' <summary>The decoded value; "N/A" until the register has been read.</summary>
        Public Property DisplayValue As Object = "N/A"

        ''' <summary>True while a queued value waits for the next poll. Nothing is queued without an open port.</summary>
        Public ReadOnly Property AwatingWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub New(display As String, address As Integer, type As FlowmeterRegisterResolver.RegisterType)
            Me.Display = display
            Me.Address = address
            RegisterDataType = type
        End Sub

        ''' <summary>Queues a value for the next poll of an open port. The meter's port is never open here, so the value is dropped.</summary>
        Public Sub QueueWrite(value As Object)
        End Sub
    End Class

    ''' <summary>A coil (on/off command) of a flowmeter.</summary>
    Public Class FlowmeterCoil
        Private ReadOnly _meter As Flowmeter

        Public Property Display As String
        Public Property Address As Integer
        Public Property Value As Boolean

        ''' <summary>True while a queued value waits for the next poll. Nothing is queued without an open port.</summary>
        Public ReadOnly Property AwatingWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub New(meter As Flowmeter, display As String, address As Integer)
            _meter = meter
            Me.Display = display
            Me.Address = address
        End Sub

        ''' <summary>Queues a coil value for the next poll. The meter's port is not open, so the meter reports a write error.</summary>
        Public Sub QueueWrite(value As Boolean)
            _meter.ReportWriteError(Me, New IOException($"Flowmeter '{_meter.Display}': COM{_meter.CommPort} is not open, coil '{Display}' was not set to {value}."))
        End Sub
    End Class

    ''' <summary>A discrete or analog input of a flowmeter.</summary>
    Public Class FlowmeterInput
        Public Enum InputTypeEnum
            Digital = 0
            Analog = 1
        End Enum

        Public Property Display As String
        Public Property InputRegisterType As InputTypeEnum
        Public Property Value As Object = "N/A"

        Public Sub New(display As String, type As InputTypeEnum)
            Me.Display = display
            InputRegisterType = type
        End Sub
    End Class

    ''' <summary>
    ''' One FLOWMETER row of Flowmeter.xml: a Modbus RTU meter at NodeAddress on COM CommPort, with the
    ''' meter's register map (mass flow, its unit, the mass total and the totals reset coil).
    ''' </summary>
    Public Class Flowmeter
        Friend Event WriteFailed(sender As Object, ex As Exception)

        Public Property Display As String
        Public Property NodeAddress As Byte
        Public Property CommPort As Integer
        Public Property BaudRate As Integer
        Public Property StopBits As Integer
        Public Property DataBits As Integer
        Public Property Parity As Integer
        Public Property TagPrefix As String
        Public Property Fluid As Integer
        Public Property Registers As New List(Of FlowmeterRegister)
        Public Property Coils As New List(Of FlowmeterCoil)
        Public Property Inputs As New List(Of FlowmeterInput)

        Public Sub New(row As DataRow)
            Display = CStr(row("Display"))
            NodeAddress = CByte(row("NodeAddress"))
            CommPort = CInt(row("CommPort"))
            BaudRate = CInt(row("BaudRate"))
            StopBits = CInt(row("StopBits"))
            DataBits = CInt(row("DataBits"))
            Parity = CInt(row("Parity"))
            TagPrefix = If(row.IsNull("TagPrefix"), "", CStr(row("TagPrefix")))
            Fluid = If(row.Table.Columns.Contains("Fluid") AndAlso Not row.IsNull("Fluid"), CInt(row("Fluid")), 0)

            Registers.Add(New FlowmeterRegister("Mass Flow", 0, FlowmeterRegisterResolver.RegisterType.Float))
            Registers.Add(New FlowmeterRegister("Mass Flow Unit", 2, FlowmeterRegisterResolver.RegisterType.Lookup))
            Registers.Add(New FlowmeterRegister("Mass Total", 4, FlowmeterRegisterResolver.RegisterType.Float))
            Coils.Add(New FlowmeterCoil(Me, "Reset Totals", 0))
        End Sub

        Friend Sub ReportWriteError(sender As Object, ex As Exception)
            RaiseEvent WriteFailed(sender, ex)
        End Sub

        Public Shared Operator =(a As Flowmeter, b As Flowmeter) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Flowmeter, b As Flowmeter) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    ''' <summary>
    ''' The configured flowmeters, by position or Display name. EnumeratePorts tries each meter's
    ''' port (none can open here, so PortOpenFailed is raised per meter); with no open port there is
    ''' nothing to poll, so FlowmetersUpdated and ModbusReadError are not raised. Coil writes on a
    ''' closed port come back as ModbusWriteError with the coil as sender.
    ''' </summary>
    Public Class FlowmeterCollection
        Implements IEnumerable(Of Flowmeter)

        Public Event PortOpenFailed(sender As Object, ex As Exception)
        Public Event FlowmetersUpdated(sender As Object, e As EventArgs)
        Public Event ModbusReadError(sender As Object, ex As Exception)
        Public Event ModbusWriteError(sender As Object, ex As Exception)

        Private ReadOnly _items As New List(Of Flowmeter)

        Public Function Add(meter As Flowmeter) As Integer
            SyncLock _items
                _items.Add(meter)
                AddHandler meter.WriteFailed, AddressOf OnMeterWriteFailed
                Return _items.Count - 1
            End SyncLock
        End Function

        Private Sub OnMeterWriteFailed(sender As Object, ex As Exception)
            RaiseEvent ModbusWriteError(sender, ex)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Flowmeter
            Get
                Return _items(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(display As String) As Flowmeter
            Get
                Return _items.FirstOrDefault(Function(m) String.Equals(m.Display, display, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>Opens each meter's serial port. No meter is attached, so each attempt fails.</summary>
        Public Sub EnumeratePorts()
            For Each meter As Flowmeter In _items.ToList()
                RaiseEvent PortOpenFailed(meter, New IOException($"Flowmeter '{meter.Display}': COM{meter.CommPort} is not available (no device attached)."))
            Next
        End Sub

        ''' <summary>Polls the meters whose port is open every interval milliseconds; no port is open here, so no poll starts.</summary>
        Public Sub StartReadTimer(interval As Integer)
        End Sub

        ''' <summary>Closes every meter's port (none is open here).</summary>
        Public Sub ShutdownAll()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Flowmeter) Implements IEnumerable(Of Flowmeter).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
