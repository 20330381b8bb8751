' Stand-in for the OpenNETCF serial port library (not served here): hands every call on to System.IO.Ports.SerialPort.
Namespace Global.OpenNETCF.IO.Ports

    ''' <summary>
    ''' Only None is named, unlike the library's Parity, which also has Odd, Even, Mark and Space;
    ''' any other value read back is an unnamed number here.
    ''' </summary>
    Public Enum Parity
        None = System.IO.Ports.Parity.None
    End Enum

    ''' <summary>
    ''' Only One is named, unlike the library's StopBits, which also has OnePointFive and Two.
    ''' </summary>
    Public Enum StopBits
        One = System.IO.Ports.StopBits.One
    End Enum

    Public Class SerialReceivedEventArgs
        Inherits EventArgs

        Public ReadOnly Property EventType As System.IO.Ports.SerialData

        Public Sub New(eventType As System.IO.Ports.SerialData)
            Me.EventType = eventType
        End Sub
    End Class

    Public Delegate Sub SerialReceivedEventHandler(sender As Object, e As SerialReceivedEventArgs)

    Public Class SerialPort
        Private ReadOnly _port As New System.IO.Ports.SerialPort

        ''' <summary>
        ''' Raised from the port's own receive thread when bytes arrive.
        ''' </summary>
        Public Event ReceivedEvent As SerialReceivedEventHandler

        Public Sub New()
            AddHandler _port.DataReceived, Sub(s, e) RaiseEvent ReceivedEvent(Me, New SerialReceivedEventArgs(e.EventType))
        End Sub

        Public Property PortName As String
            Get
                Return _port.PortName
            End Get
            Set(value As String)
                _port.PortName = value
            End Set
        End Property

        Public Property BaudRate As Integer
            Get
                Return _port.BaudRate
            End Get
            Set(value As Integer)
                _port.BaudRate = value
            End Set
        End Property

        Public Property DataBits As Integer
            Get
                Return _port.DataBits
            End Get
            Set(value As Integer)
                _port.DataBits = value
            End Set
        End Property

        Public Property Parity As Parity
            Get
                Return CType(_port.Parity, Parity)
            End Get
            Set(value As Parity)
                _port.Parity = CType(value, System.IO.Ports.Parity)
            End Set
        End Property

        Public Property StopBits As StopBits
            Get
                Return CType(_port.StopBits, StopBits)
            End Get
            Set(value As StopBits)
                _port.StopBits = CType(value, System.IO.Ports.StopBits)
            End Set
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                Return _port.BytesToRead
            End Get
        End Property

        Public Sub Open()
            _port.Open()
        End Sub

        Public Sub DiscardInBuffer()
            _port.DiscardInBuffer()
        End Sub

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Return _port.Read(buffer, offset, count)
        End Function
    End Class

End Namespace
