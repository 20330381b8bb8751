' Stand-in for the maker's DataservPLC library (not available): Modbus devices, registers and shared connections from the MODBUS configuration. No Modbus device is attached here: connections never open and register writes fail.
Imports System.IO

Namespace Global.DataservPLC.Transport.Modbus

    ''' <summary>Connections by port, so slaves on one serial line share one connection.</summary>
    Public NotInheritable Class ConnectionPool
        Private Shared ReadOnly _connections As New Dictionary(Of String, ModbusConnection)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>The connection already made for a port, or Nothing.</summary>
        Public Shared Function GetConnection(port As String) As ModbusConnection
            SyncLock _connections
                Dim found As ModbusConnection = Nothing
                _connections.TryGetValue(If(port, ""), found)
                Return found
            End SyncLock
        End Function

        Friend Shared Sub Register(connection As ModbusConnection)
            SyncLock _connections
                _connections(connection.Port) = connection
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' A Modbus master on one port (a serial port name or host:port). It is entered in the
    ''' ConnectionPool under its port. No device answers here, so it never opens.
    ''' </summary>
    Public Class ModbusConnection
        Public ReadOnly Property SlaveId As Integer
        Public ReadOnly Property Port As String

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub New(slaveId As Integer, port As Object, autoOpen As Boolean)
            Me.SlaveId = slaveId
            Me.Port = If(port Is Nothing, "", port.ToString())
            ConnectionPool.Register(Me)
        End Sub
    End Class

    ''' <summary>A register of a Modbus device, published as tag Prefix + Name.</summary>
    Public Class ModbusRegister
        Public Property Name As String
        Public Property Address As UInt16
        Public Property DataType As Type
        Public Property ReadInterval As Integer
        ''' <summary>The last value read; Nothing until the register has been read.</summary>
        Public Property CachedValue As Object

        Public Sub New(name As String, address As UInt16, dataType As Type)
            Me.Name = name
            Me.Address = address
            Me.DataType = dataType
        End Sub

        ''' <summary>Writes a value to the register through the connection; throws when the connection is not open.</summary>
        Public Sub Write(connection As ModbusConnection, value As Object)
            If connection Is Nothing OrElse Not connection.IsOpen Then
                Throw New IOException($"Modbus register '{Name}' (address {Address}) was not written: the connection on '{If(connection Is Nothing, "", connection.Port)}' is not open.")
            End If
        End Sub
    End Class

    Public Class RegisterUpdatedArgs
        Inherits EventArgs

        Public ReadOnly Property Parent As ModbusDevice
        Public ReadOnly Property Register As ModbusRegister

        Public Sub New(parent As ModbusDevice, register As ModbusRegister)
            Me.Parent = parent
            Me.Register = register
        End Sub
    End Class

    ''' <summary>
    ''' One Modbus slave (a Device row of the MODBUS configuration) and its registers. Registers are
    ''' polled through the Connection; with no open connection nothing is read, so
    ''' RegisterUpdatedHandler is not raised.
    ''' </summary>
    Public Class ModbusDevice
        Public Event RegisterUpdatedHandler(sender As Object, args As RegisterUpdatedArgs)

        Public Property Name As String
        Public Property Prefix As String
        Public Property Port As String
        Public Property PortType As Integer
        Public Property SlaveId As Integer
        Public Property BaudRate As Integer
        Public Property Parity As Integer
        Public Property StopBits As Integer
        Public Property DataBits As Integer
        Public Property Connection As ModbusConnection
        Public Property Registers As New List(Of ModbusRegister)

        Public Sub New(name As String, prefix As String, port As String, portType As Integer, slaveId As Integer)
            Me.Name = name
            Me.Prefix = If(prefix, "")
            Me.Port = port
            Me.PortType = portType
            Me.SlaveId = slaveId
        End Sub

        ''' <summary>The register with this name, or Nothing.</summary>
        Public Function GetRegister(registerName As String) As ModbusRegister
            Return Registers.FirstOrDefault(Function(r) String.Equals(r.Name, registerName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The port a connection for this device is made on (the configured port name).</summary>
        Public Shared Function GetPort(device As ModbusDevice) As Object
            Return device.Port
        End Function

        Public Shared Operator =(a As ModbusDevice, b As ModbusDevice) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As ModbusDevice, b As ModbusDevice) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
