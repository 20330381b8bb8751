Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.BitConverter
Imports DataservCustomizations
Imports AlveZa.Components.Tags
Imports System.IO
Imports System.Xml.Serialization
Imports System.Threading.Tasks

''' <summary>
''' Runs a UDP request/response responder. Each 44-byte datagram that arrives on the listen port is
''' parsed into a request frame, checked by XOR checksum and sender ID, and passed by service number
''' to a handler that reads or writes tags. Every frame is answered with a 44-byte response frame
''' sent to the configured remote endpoint. ELM_DAS_IDT_CheckForConfig must run first: it parses the
''' pipe-separated customization string, loads the XML file into three dictionaries, opens both
''' sockets and starts a 250 ms loop that publishes timing and the last frames as tags in the
''' ELM_INFO group. Response service data is assembled bit by bit from DataConfig definitions keyed
''' by service number or "Generic", using literal hex or binary values or live tag values. Module
''' fields are shared by the receive callbacks, the monitor loop and delayed tag resets, and
''' ELM_DAS_IDT_CleanUp stops the loop and closes both sockets.
''' </summary>
Module modEngineCustomizations_ELM


#Region "Private and Public Classes"

    ''' <summary>
    ''' Pairs a UdpClient with an IPEndPoint; both are fixed at construction and only exposed
    ''' read-only.
    ''' </summary>
    Private Class ServerState
        Private _client As UdpClient
        Private _endpoint As IPEndPoint

        Public Sub New(ByVal client As UdpClient, ByVal endpoint As IPEndPoint)
            _client = client
            _endpoint = endpoint
        End Sub

        Public ReadOnly Property Client As UdpClient
            Get
                Return _client
            End Get
        End Property
        Public ReadOnly Property Endpoint As IPEndPoint
            Get
                Return _endpoint
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Request frame layout: byte 0 is the sender ID, byte 1 the service number, byte 2 status
    ''' bits, byte 3 the toggle byte, byte 41 the continuous number, byte 42 the XOR checksum and
    ''' byte 43 the Diag byte; instances are only built from exactly 44 received bytes.
    ''' </summary>
    Private Class DSARequestMessage

        Private _rawBytes() As Byte

        Private _ID As Byte
        Private _ServiceRequest As Byte
        Private _StatusInformation As BitArray
        Private _ToggleByte As Byte
        ''' <summary>
        ''' The bound 44 declares 45 bytes (indexes 0 to 44), and ProcessRawBytes copies the whole
        ''' frame into it, so ServiceData(n) is frame byte n and index 44 stays zero; handlers
        ''' therefore index it by frame position, for example service 32 reads bytes 28 to 34.
        ''' </summary>
        Private _ServiceData(44) As Byte
        Private _ContinuousNumberMFT As Byte
        Private _ChkXOR As Byte
        Private _Diag As Byte

        Public ReadOnly Property ID As Integer
            Get
                Return _ID
            End Get
        End Property

        Public ReadOnly Property ServiceRequest As Integer
            Get
                Return _ServiceRequest
            End Get
        End Property

        Public ReadOnly Property ToggleByte As Byte
            Get
                Return _ToggleByte
            End Get
        End Property

        Public ReadOnly Property ContinuousNumberMFT As Byte
            Get
                Return _ContinuousNumberMFT
            End Get
        End Property

        Public ReadOnly Property ServiceData As Byte()
            Get
                Return _ServiceData
            End Get
        End Property

        Public ReadOnly Property ErrorBit As Boolean
            Get
                Return _StatusInformation(1)
            End Get
        End Property

        Public Property Diag As Byte
            Get
                Return _Diag
            End Get
            Set(value As Byte)
                _Diag = value
            End Set
        End Property

        ''' <summary>
        ''' Anything other than exactly 44 bytes throws ArgumentException; ProcessReceivedBytes
        ''' catches it, so a datagram of the wrong size is logged and gets no response at all.
        ''' </summary>
        Public Sub New(rawBytes As Byte())
            'this class should only be constructed from received bytes. ChkXOR and Diag are handled externally depending on the connection. (I.E. the last received Diag for the connection is always used in transmits).
            If (Not rawBytes.Length = 44) Then
                Throw New ArgumentException("Request Message Must Be 44 Bytes In Length.")
            End If
            ' The received array is kept by reference, and HasValidChecksum, GenerateChecksum and
            ' ToString all read from it later.
            _rawBytes = rawBytes
            ProcessRawBytes()
        End Sub

        Private Sub ProcessRawBytes()
            _ID = _rawBytes(0)
            _ServiceRequest = _rawBytes(1)
            ' A BitArray built from one byte puts the bit worth 2^i at index i, so ErrorBit (index
            ' 1) is the 0x02 bit; a status byte of 0x03 gives ErrorBit True.
            _StatusInformation = New BitArray(New Byte() {_rawBytes(2)})
            _ToggleByte = _rawBytes(3)
            ' Copies the complete frame, header and trailer included, not just a payload region;
            ' see the note on _ServiceData for the resulting indexing.
            _rawBytes.CopyTo(_ServiceData, 0)
            _ContinuousNumberMFT = _rawBytes(41)
            _ChkXOR = _rawBytes(42)
            _Diag = _rawBytes(43)
        End Sub

        ''' <summary>
        ''' True only when byte 42 equals the XOR of bytes 0 to 41; ProcessReceivedBytes skips
        ''' service handling for a frame that fails this test but still answers it.
        ''' </summary>
        Public Function HasValidChecksum() As Boolean
            Return _ChkXOR = GenerateChecksum()
        End Function

        ''' <summary>
        ''' XORs bytes 0 to 41 in turn. Example: byte 0 = 0x02, byte 1 = 0x01, byte 3 = 0x05 and all
        ''' others zero give 0x02 Xor 0x01 Xor 0x05 = 0x06, so byte 42 must hold 0x06 for the frame
        ''' to pass.
        ''' </summary>
        Public Function GenerateChecksum() As Byte
            Dim checksumByte As Byte
            checksumByte = _rawBytes(0)
            For i = 1 To 41
                checksumByte = (checksumByte Xor _rawBytes(i))
            Next
            Return checksumByte
        End Function

        ''' <summary>
        ''' Multi-line dump used for the debug log and the LastRxMessage tag; the status byte is
        ''' printed most significant bit first, so 0x02 appears as 00000010, and the checksum line
        ''' shows received value, computed value and match.
        ''' </summary>
        Public Overrides Function ToString() As String

            Dim outStringBuilder As New System.Text.StringBuilder

            outStringBuilder.AppendLine(String.Format("ID: [{0}]", ID))
            outStringBuilder.AppendLine(String.Format("Requested Service: [{0}]", ServiceRequest))
            outStringBuilder.AppendLine(String.Format("Error Bit: {0}", ErrorBit))
            outStringBuilder.AppendLine(String.Format("Status Byte: {0}", Convert.ToString(AlveZa.Global.Functions.BitArrayToByteArray(_StatusInformation)(0), 2).PadLeft(8, "0")))
            outStringBuilder.AppendLine(String.Format("Toggle Byte: [{0}]", ToggleByte.ToString("X2")))
            outStringBuilder.AppendLine(String.Format("Continuous MFT: [{0}]", ContinuousNumberMFT.ToString("X2")))
            outStringBuilder.AppendLine(String.Format("Checksum: Packet: {0} = {1} : {2}", _ChkXOR.ToString("X2"), GenerateChecksum.ToString("X2"), HasValidChecksum()))
            outStringBuilder.AppendLine(String.Format("Raw Data: {0}", AlveZa.Global.Functions.BytesToHexString(_rawBytes)))
            Return outStringBuilder.ToString
        End Function
    End Class

    ''' <summary>
    ''' Response frame builder: the caller sets the field properties and ServiceData, then calls
    ''' SetRawBytes, which packs them into RawBytes with the checksum; RawBytes is Nothing until
    ''' then, and GenerateChecksum reads _rawBytes, so it must not run earlier.
    ''' </summary>
    Private Class DSAResponseMessage
        Public ReadOnly Property RawBytes As Byte()
            Get
                Return _rawBytes
            End Get
        End Property

        Private _rawBytes() As Byte

        Private _ID As Byte
        ''' <summary>
        ''' Signed so a handler can report -1 for an unknown service; SetRawBytes writes it as its
        ''' two's-complement byte.
        ''' </summary>
        Private _FunctionResult As SByte
        '1 if ServiceRequest is ok, sent 12 if ServiceRequest doesn't match with coding table to ECU (robustness)
        Private _ErrorStatus01 As Byte
        '13 if timeout between the last two frames
        Private _ErrorStatus02 As Byte
        Private _StatusInformation01 As Byte
        Private _StatusInformation02 As Byte
        Private _ModeACK As Byte
        Private _WAHAStatus As Byte
        Private _StopControl As Byte
        Private _ExtendedRRTestStandState01 As Byte
        Private _ExtendedRRTestStandState02 As Byte
        Private _ToggleByte As Byte
        Private _ServiceData() As Byte
        ''' <summary>
        ''' Time of day in 10 ms units, written big-endian into bytes 36 and 37.
        ''' </summary>
        Private _TimeStamp As UInt16
        Private _TestStandID As Byte
        Private _VehicleCentering As Byte
        Private _Reserve As Byte
        Private _ContinuousNumberMFT As Byte
        Private _ChkXOR As Byte
        Private _Diag As Byte

        Public Property ID As Byte
            Get
                Return _ID
            End Get
            Set(value As Byte)
                _ID = value
            End Set
        End Property
        Public Property FunctionResult As SByte
            Get
                Return _FunctionResult
            End Get
            Set(value As SByte)
                _FunctionResult = value
            End Set
        End Property
        Public Property ErrorStatus01 As Byte
            Get
                Return _ErrorStatus01
            End Get
            Set(value As Byte)
                _ErrorStatus01 = value
            End Set
        End Property
        Public Property ErrorStatus02 As Byte
            Get
                Return _ErrorStatus02
            End Get
            Set(value As Byte)
                _ErrorStatus02 = value
            End Set
        End Property
        Public Property StatusInformation01 As Byte
            Get
                Return _StatusInformation01
            End Get
            Set(value As Byte)
                _StatusInformation01 = value
            End Set
        End Property
        Public Property StatusInformation02 As Byte
            Get
                Return _StatusInformation02
            End Get
            Set(value As Byte)
                _StatusInformation02 = value
            End Set
        End Property
        Public Property ModeACK() As Byte
            Get
                Return _ModeACK
            End Get
            Set(value As Byte)
                _ModeACK = value
            End Set
        End Property
        Public Property WAHAStatus As Byte
            Get
                Return _WAHAStatus
            End Get
            Set(value As Byte)
                _WAHAStatus = value
            End Set
        End Property
        Public Property StopControl As Byte
            Get
                Return _StopControl
            End Get
            Set(value As Byte)
                _StopControl = value
            End Set
        End Property
        Public Property ExtendedRRTestStandState01 As Byte
            Get
                Return _ExtendedRRTestStandState01
            End Get
            Set(value As Byte)
                _ExtendedRRTestStandState01 = value
            End Set
        End Property
        Public Property ExtendedRRTestStandState02 As Byte
            Get
                Return _ExtendedRRTestStandState02
            End Get
            Set(value As Byte)
                _ExtendedRRTestStandState02 = value
            End Set
        End Property
        Public Property ToggleByte As Byte
            Get
                Return _ToggleByte
            End Get
            Set(value As Byte)
                _ToggleByte = value
            End Set
        End Property
        ''' <summary>
        ''' ServiceData fills frame bytes 12 to 35 in SetRawBytes, so whatever is stored here must
        ''' fit those 24 bytes.
        ''' </summary>
        Public Property ServiceData As Byte()
            Get
                Return _ServiceData
            End Get
            Set(value As Byte())
                ' A 44-byte value is treated as a full-frame buffer from GenerateServiceData and
                ' cut down to bytes 12 to 35; bits 96 to 103 of that buffer become ServiceData(0),
                ' that is response byte 12. Arrays of any other length are stored unchanged.
                If (value.Length = 44) Then 'Convert to 24 Byte Service Data Array.
                    Dim tempByteArray(23) As Byte
                    Array.Copy(value, 12, tempByteArray, 0, tempByteArray.Length)
                    value = tempByteArray
                End If
                _ServiceData = value
            End Set
        End Property
        Public Property TimeStamp As UInt16
            Get
                Return _TimeStamp
            End Get
            Set(value As UInt16)
                _TimeStamp = value
            End Set
        End Property
        Public Property TestStandID As Byte
            Get
                Return _TestStandID
            End Get
            Set(value As Byte)
                _TestStandID = value
            End Set
        End Property
        Public Property VehicleCentering As Byte
            Get
                Return _VehicleCentering
            End Get
            Set(value As Byte)
                _VehicleCentering = value
            End Set
        End Property
        Public Property Reserve As Byte
            Get
                Return _Reserve
            End Get
            Set(value As Byte)
                _Reserve = value
            End Set
        End Property
        Public Property ContinuousNumberMFT As Byte
            Get
                Return _ContinuousNumberMFT
            End Get
            Set(value As Byte)
                _ContinuousNumberMFT = value
            End Set
        End Property
        Public Property Diag As Byte
            Get
                Return _Diag
            End Get
            Set(value As Byte)
                _Diag = value
            End Set
        End Property
        Public Property ChkXOR As Byte
            Get
                Return _ChkXOR
            End Get
            Set(value As Byte)
                _ChkXOR = value
            End Set
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Builds a fresh 44-byte array from the current property values each time it is called, so
        ''' it must be called again after any property change for RawBytes to reflect it.
        ''' </summary>
        Public Sub SetRawBytes()
            Dim tempTxBytes(43) As Byte
            tempTxBytes(0) = _ID
            ' The mask turns the signed result into its byte form: -1 becomes 255 (0xFF), while 1
            ' and 2 stay 1 and 2.
            tempTxBytes(1) = CByte(_FunctionResult And &HFF)
            tempTxBytes(2) = _ErrorStatus01
            tempTxBytes(3) = _ErrorStatus02
            tempTxBytes(4) = _StatusInformation01
            tempTxBytes(5) = _StatusInformation02
            tempTxBytes(6) = _ModeACK
            tempTxBytes(7) = _WAHAStatus
            tempTxBytes(8) = _StopControl
            tempTxBytes(9) = _ExtendedRRTestStandState01
            tempTxBytes(10) = _ExtendedRRTestStandState02
            tempTxBytes(11) = ToggleByte

            ' ServiceData must be set before this call; if it is Nothing the copy throws and no
            ' response is produced.
            Array.Copy(_ServiceData, 0, tempTxBytes, 12, _ServiceData.Length)

            ' BitConverter gives the low byte first on little-endian platforms, so the two bytes
            ' are swapped to put the high byte at 36; a timestamp of 60225 (0xEB41) writes 0xEB at
            ' byte 36 and 0x41 at byte 37.
            Dim timeStampBytes() As Byte = BitConverter.GetBytes(_TimeStamp)
            Array.Copy(New Byte() _
                       {
                        timeStampBytes(1),
                        timeStampBytes(0)
                       },
                       0,
                       tempTxBytes,
                       36,
                       2)

            tempTxBytes(38) = _TestStandID
            tempTxBytes(39) = _VehicleCentering
            tempTxBytes(40) = _Reserve
            tempTxBytes(41) = _ContinuousNumberMFT
            ' Byte 42 is left zero here and filled with the checksum below.
            tempTxBytes(43) = _Diag

            ' _rawBytes is assigned before the checksum because GenerateChecksum reads from it;
            ' the checksum covers only bytes 0 to 41, so the zero placeholder in byte 42 does not
            ' affect it.
            _rawBytes = tempTxBytes
            _rawBytes(42) = GenerateChecksum()
        End Sub

        ''' <summary>
        ''' Same XOR over bytes 0 to 41 as the request checksum.
        ''' </summary>
        Public Function GenerateChecksum() As Byte
            Dim checksumByte As Byte
            checksumByte = _rawBytes(0)
            For i = 1 To 41
                checksumByte = (checksumByte Xor _rawBytes(i))
            Next
            Return checksumByte
        End Function

        ''' <summary>
        ''' The error and status bytes are printed with their binary string reversed, so bit 0 comes
        ''' first; ErrorStatus01 = 0x02 appears as 01000000.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim outStringBuilder As New System.Text.StringBuilder

            outStringBuilder.AppendLine(String.Format("ID: [{0}]", ID))
            outStringBuilder.AppendLine(String.Format("Function Result: [{0}]", FunctionResult))
            outStringBuilder.AppendLine(String.Format("Timestamp: {0}", _TimeStamp))
            outStringBuilder.AppendLine(String.Format("Error Status 1: {0}", String.Join("", New String(Convert.ToString(ErrorStatus01, 2).PadLeft(8, "0").Reverse.ToArray))))
            outStringBuilder.AppendLine(String.Format("Error Status 2: {0}", String.Join("", New String(Convert.ToString(ErrorStatus02, 2).PadLeft(8, "0").Reverse.ToArray))))
            outStringBuilder.AppendLine(String.Format("Status 1: {0}", String.Join("", New String(Convert.ToString(StatusInformation01, 2).PadLeft(8, "0").Reverse.ToArray))))
            outStringBuilder.AppendLine(String.Format("Status 2: {0}", String.Join("", New String(Convert.ToString(StatusInformation02, 2).PadLeft(8, "0").Reverse.ToArray))))
            outStringBuilder.AppendLine(String.Format("Raw Data: {0}", AlveZa.Global.Functions.BytesToHexString(_rawBytes)))

            Return outStringBuilder.ToString
        End Function
    End Class

    ''' <summary>
    ''' One row of the ServiceRequest table. The format of Config depends on the handler: an
    ''' expression for service 1, a tag name for 2, "vinTag|triggerTag" for 32, "tag|byteIndex" for
    ''' 33 and three pipe-separated parts for 45.
    ''' </summary>
    Private Class ServiceRequestConfig
        Private _Name As String
        Private _ServiceNumber As Integer
        Private _Config As String

        Public Sub New(name As String, serviceNumber As Integer, config As String)
            Me.Name = name
            Me.ServiceNumber = serviceNumber
            Me.Config = config

        End Sub

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property
        Public Property ServiceNumber As Integer
            Get
                Return _ServiceNumber
            End Get
            Set(value As Integer)
                _ServiceNumber = value
            End Set
        End Property
        Public Property Config As String
            Get
                Return _Config
            End Get
            Set(value As String)
                _Config = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A named list of bit-field definitions; GenerateServiceData looks it up by the service number
    ''' as decimal text, or by the name "Generic".
    ''' </summary>
    Private Class DataResponseConfig
        Private _Name As String
        Private _DataDefs As List(Of DataConfig)

        Public Sub New(name As String)
            _Name = name
            _DataDefs = New List(Of DataConfig)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property DataDefs As List(Of DataConfig)
            Get
                Return _DataDefs
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One bit field of a response. StartBit counts bits across the whole 44-byte frame, lowest bit
    ''' of each byte first, and Length gives the number of bits. Min and Max clamp numeric tag
    ''' values, and ValueDef is a tag reference containing "::", a "0x" hex literal or a "b" binary
    ''' literal.
    ''' </summary>
    Private Class DataConfig
        Private _Name As String
        Private _Desc As String
        Private _StartBit As Integer
        Private _Length As Integer
        Private _Offset As Integer
        Private _Min As Double
        Private _Max As Double
        Private _ValueDef As String

        Public Sub New(name As String, desc As String, startBit As Integer, length As Integer, offset As Integer, min As Double, max As Double, valueDef As String)
            Me.Name = name
            Me.Desc = desc
            Me.StartBit = startBit
            Me.Length = length
            Me.Offset = offset
            Me.Min = min
            Me.Max = max
            Me.ValueDef = valueDef
        End Sub

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property
        Public Property Desc As String
            Get
                Return _Desc
            End Get
            Set(value As String)
                _Desc = value
            End Set
        End Property
        Public Property StartBit As Integer
            Get
                Return _StartBit
            End Get
            Set(value As Integer)
                _StartBit = value
            End Set
        End Property
        Public Property Length As Integer
            Get
                Return _Length
            End Get
            Set(value As Integer)
                _Length = value
            End Set
        End Property
        Public Property Offset As Integer
            Get
                Return _Offset
            End Get
            Set(value As Integer)
                _Offset = value
            End Set
        End Property
        Public Property Min As Double
            Get
                Return _Min
            End Get
            Set(value As Double)
                _Min = value
            End Set
        End Property
        Public Property Max As Double
            Get
                Return _Max
            End Get
            Set(value As Double)
                _Max = value
            End Set
        End Property
        Public Property ValueDef As String
            Get
                Return _ValueDef
            End Get
            Set(value As String)
                _ValueDef = value
            End Set
        End Property
    End Class

#End Region

    ''' <summary>
    ''' Always set to IPAddress.Any, so the listener accepts datagrams on every local interface.
    ''' </summary>
    Private _ListenAddress As IPAddress
    Private _ListenPort As Integer
    Private _RemoteAddress As IPAddress
    Private _RemotePort As Integer

    ''' <summary>
    ''' Keyed by service number; a later XML row with the same number replaces an earlier one.
    ''' </summary>
    Private _ServiceRequestConfigs As Dictionary(Of Integer, ServiceRequestConfig)
    Private _DataResponses As Dictionary(Of String, DataResponseConfig)
    ''' <summary>
    ''' Free-form name/value settings from the Configuration table; the code reads the keys "EStop"
    ''' and "TestStandID".
    ''' </summary>
    Private _Configurations As Dictionary(Of String, String)

    Private _udpServer As System.Net.Sockets.UdpClient
    Private _udpClient As UdpClient
    ''' <summary>
    ''' Set only by ELM_DAS_IDT_CleanUp; the monitor loop checks it on every pass.
    ''' </summary>
    Private _CloseRequested As Boolean = False
    Private _ELM_INFO_TAGGROUP As String = "ELM_INFO"

    ''' <summary>
    ''' Both stay at DateTime.MinValue until the first send or receive, so the elapsed-time tags
    ''' start out very large instead of zero.
    ''' </summary>
    Private _LastResponseTime As DateTime = DateTime.MinValue
    Private _LastReceiveTime As DateTime = DateTime.MinValue
    Private _LastRxMessage As String = ""
    Private _LastTxMessage As String = ""

    ''' <summary>
    ''' Defaults to True until the customization string is parsed; it controls the per-frame
    ''' checkpoint logging.
    ''' </summary>
    Private _isDebug As Boolean = True
    ''' <summary>
    ''' Byte 0 of a request must equal this value for its service to be handled.
    ''' </summary>
    Private _MFTID As Byte = 2
    ''' <summary>
    ''' Written into byte 0 of every response. It is separate from the frame's own TestStandID field
    ''' at byte 38, which comes from the XML configuration.
    ''' </summary>
    Private _TestStandID As Byte = 1
    Private _lastCircuitID As Double = Double.MinValue

    ''' <summary>
    ''' Entry point. CustomData must hold at least six pipe-separated fields:
    ''' debug|listenPort|remoteAddress|remotePort|mftId|testStandId. Empty entries are dropped
    ''' before indexing, so "true||5000|..." shifts every later field left by one, and fields beyond
    ''' the sixth are ignored.
    ''' </summary>
    Public Sub ELM_DAS_IDT_CheckForConfig()
        Try
            If CustomizationHandler.GetInstance.IsEnabled("ELM - DAS IDT") Then
                Dim ELM_IDT_CFG As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ELM - DAS IDT")
                Dim ELM_IDT_CFG_Parameters() As String = ELM_IDT_CFG.CustomData.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)

                If (ELM_IDT_CFG_Parameters.Length < 6) Then
                    AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT is Not fully defined", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Exit Sub
                End If

                ' Only the exact lowercase text "true" turns debug logging on.
                _isDebug = ELM_IDT_CFG_Parameters(0).Equals("true")
                _ListenAddress = IPAddress.Any
                _ListenPort = Integer.Parse(ELM_IDT_CFG_Parameters(1))
                _RemoteAddress = IPAddress.Parse(ELM_IDT_CFG_Parameters(2))
                _RemotePort = Integer.Parse(ELM_IDT_CFG_Parameters(3))
                ' Byte.Parse accepts only 0 to 255; any other text throws and is logged by the
                ' catch below before any socket is opened.
                _MFTID = Byte.Parse(ELM_IDT_CFG_Parameters(4))
                _TestStandID = Byte.Parse(ELM_IDT_CFG_Parameters(5))

                ' Configuration is loaded before the socket starts receiving, because the first
                ' callback can arrive at once and the service handlers read these dictionaries.
                LoadConfiguration()

                ELM_DAS_IDT_Setup()

                InitializeTags()
            End If
        Catch ex As Exception
            ' Any exception aborts the remaining steps, so a failure in LoadConfiguration means no
            ' socket is opened, while a failure in InitializeTags leaves the socket running
            ' without the monitor.
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failed to Load Configuration.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses and clears the existing dictionaries, or creates them, so a second call fully
    ''' replaces the earlier settings; if the XML file is missing they all stay empty, and responses
    ''' then carry all-zero service data.
    ''' </summary>
    Private Sub LoadConfiguration()
        If _DataResponses IsNot Nothing Then
            _DataResponses.Clear()
        Else
            _DataResponses = New Dictionary(Of String, DataResponseConfig)
        End If
        If _ServiceRequestConfigs IsNot Nothing Then
            _ServiceRequestConfigs.Clear()
        Else
            _ServiceRequestConfigs = New Dictionary(Of Integer, ServiceRequestConfig)
        End If
        If _Configurations IsNot Nothing Then
            _Configurations.Clear()
        Else
            _Configurations = New Dictionary(Of String, String)
        End If

        Dim cfgFilePath As String = Path.Combine(AlveZa.Global.Configuration.ConfigurationDataPath, "Customization-ELM.xml")

        If (File.Exists(cfgFilePath)) Then
            Dim configDataSet As New DataSet
            configDataSet.ReadXml(cfgFilePath)

            If configDataSet.Tables.Contains("ServiceRequest") Then
                ' Each ServiceRequest row is wrapped on its own, so a row with a missing or
                ' non-numeric column is logged and skipped while the others still load.
                For Each dr As Object In configDataSet.Tables("ServiceRequest").Rows
                    Try
                        Dim config As New ServiceRequestConfig(dr("Name"), dr("ServiceNumber"), dr("Config"))
                        If _ServiceRequestConfigs.ContainsKey(config.ServiceNumber) Then
                            _ServiceRequestConfigs(config.ServiceNumber) = config
                        Else
                            _ServiceRequestConfigs.Add(config.ServiceNumber, config)
                        End If
                    Catch connEx As Exception
                        AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Importing Service Request Configuration.", LogItem.DataservEvents.CustomizationError, connEx.Message, connEx.StackTrace, LogLevel.Info)
                    End Try
                Next
            End If

            If configDataSet.Tables.Contains("DataResponse") AndAlso configDataSet.Tables.Contains("Data") Then
                For Each dr As Object In configDataSet.Tables("DataResponse").Rows
                    ' DataSet.ReadXml represents Data elements nested under a DataResponse element
                    ' through the generated DataResponse_Id column, so this query collects the
                    ' fields that belong to the current response. These rows have no per-row
                    ' handler, so one bad row aborts the rest of the load.
                    Dim dataResponseID As Integer = dr("DataResponse_Id")
                    Dim datadrs() As DataRow = (From datadr As DataRow In configDataSet.Tables("Data").Rows Where datadr("DataResponse_Id") = dataResponseID Select datadr).ToArray
                    Dim dataResponse As New DataResponseConfig(dr("Name"))

                    For Each datadr As DataRow In datadrs
                        Dim dataConfig As New DataConfig(datadr("Name"),
                                                         datadr("Desc"),
                                                         datadr("StartBit"),
                                                         datadr("Length"),
                                                         datadr("Offset"),
                                                         datadr("Min"),
                                                         datadr("Max"),
                                                         datadr("Value")
                                                         )
                        dataResponse.DataDefs.Add(dataConfig)
                    Next
                    ' A later DataResponse with the same Name replaces the earlier one completely;
                    ' their field lists are not merged.
                    If _DataResponses.ContainsKey(dataResponse.Name) Then
                        _DataResponses(dataResponse.Name) = dataResponse
                    Else
                        _DataResponses.Add(dataResponse.Name, dataResponse)
                    End If
                Next
            End If

            If configDataSet.Tables.Contains("Configuration") Then
                For Each dr As Object In configDataSet.Tables("Configuration").Rows
                    ' Same last-row-wins rule for the Configuration table.
                    If _Configurations.ContainsKey(dr("Name")) Then
                        _Configurations(dr("Name")) = dr("Config")
                    Else
                        _Configurations.Add(dr("Name"), dr("Config"))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the listener to the listen port and starts the first asynchronous receive. Calling
    ''' this again without ELM_DAS_IDT_CleanUp tries to bind the same port a second time. The send
    ''' client is left unconnected here; Client_SendMessage connects it on the first send.
    ''' </summary>
    Private Sub ELM_DAS_IDT_Setup()
        Dim receiveEndpoint As New IPEndPoint(_ListenAddress, _ListenPort)
        _udpServer = New UdpClient(receiveEndpoint)
        _udpServer.BeginReceive(New AsyncCallback(AddressOf Server_ReceiveMessage_Callback), Nothing)
        Dim sendEndpoint As New IPEndPoint(_RemoteAddress, _RemotePort)
        _udpClient = New UdpClient
    End Sub

    ''' <summary>
    ''' Creates the ELM_INFO tag group if it does not exist yet, then starts the monitor that fills
    ''' it.
    ''' </summary>
    Private Sub InitializeTags()
        If AllBeltadorTaglist.TagGroups(_ELM_INFO_TAGGROUP) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(_ELM_INFO_TAGGROUP, "", 1000, _ELM_INFO_TAGGROUP))
        End If

        InitializeInfoMonitor()

    End Sub

    ''' <summary>
    ''' The loop refreshes the info tags every 250 ms on the thread pool and ends only after
    ''' _CloseRequested becomes True.
    ''' </summary>
    Private Sub InitializeInfoMonitor()
        Dim infoTask As New Task(Async Sub()
                                     While (Not _CloseRequested)
                                         Await Task.Delay(250)
                                         UpdateInfoGroup()
                                     End While
                                 End Sub)
        infoTask.Start()
    End Sub

    ''' <summary>
    ''' Publishes four tags under TAGGROUP::ELM_INFO::TAG::&lt;name&gt;: milliseconds since the last
    ''' receive and the last send, and the text of the last received and sent frames. Each tag is
    ''' created on first use and only has its value updated afterwards.
    ''' </summary>
    Private Sub UpdateInfoGroup()
        Dim tagName As String = "TimeSinceLastRx"
        Dim tagAddress As String = String.Format("TAGGROUP::{0}::TAG::{1}", _ELM_INFO_TAGGROUP, tagName)
        ' Before any datagram arrives, _LastReceiveTime is DateTime.MinValue, so this reports a
        ' very large value; the Double milliseconds are rounded when stored in the Int64.
        Dim tagValue As Int64 = (Date.Now - _LastReceiveTime).TotalMilliseconds

        If AllBeltadorTaglist.Tag(tagAddress) Is Nothing Then
            Dim infoTag As New Tag(tagName, _ELM_INFO_TAGGROUP, "", Tag.Tag_Type.Real, 0, "N/A", Nothing)
            infoTag.Value = tagValue
            AllBeltadorTaglist.AddOrUpdateIfNew(infoTag)
        Else
            AllBeltadorTaglist.Tag(tagAddress).Value = tagValue
        End If

        tagName = "TimeSinceLastTx"
        tagAddress = String.Format("TAGGROUP::{0}::TAG::{1}", _ELM_INFO_TAGGROUP, tagName)
        tagValue = (Date.Now - _LastResponseTime).TotalMilliseconds

        If AllBeltadorTaglist.Tag(tagAddress) Is Nothing Then
            Dim infoTag As New Tag(tagName, _ELM_INFO_TAGGROUP, "", Tag.Tag_Type.Real, 0, "N/A", Nothing)
            infoTag.Value = tagValue
            AllBeltadorTaglist.AddOrUpdateIfNew(infoTag)
        Else
            AllBeltadorTaglist.Tag(tagAddress).Value = tagValue
        End If

        tagName = "LastTxMessage"
        tagAddress = String.Format("TAGGROUP::{0}::TAG::{1}", _ELM_INFO_TAGGROUP, tagName)

        If AllBeltadorTaglist.Tag(tagAddress) Is Nothing Then
            Dim infoTag As New Tag(tagName, _ELM_INFO_TAGGROUP, "", Tag.Tag_Type.STR, 0, "N/A", Nothing)
            infoTag.Value = _LastTxMessage
            AllBeltadorTaglist.AddOrUpdateIfNew(infoTag)
        Else
            AllBeltadorTaglist.Tag(tagAddress).Value = _LastTxMessage
        End If

        tagName = "LastRxMessage"
        tagAddress = String.Format("TAGGROUP::{0}::TAG::{1}", _ELM_INFO_TAGGROUP, tagName)

        If AllBeltadorTaglist.Tag(tagAddress) Is Nothing Then
            Dim infoTag As New Tag(tagName, _ELM_INFO_TAGGROUP, "", Tag.Tag_Type.STR, 0, "N/A", Nothing)
            infoTag.Value = _LastRxMessage
            AllBeltadorTaglist.AddOrUpdateIfNew(infoTag)
        Else
            AllBeltadorTaglist.Tag(tagAddress).Value = _LastRxMessage
        End If

    End Sub

    ''' <summary>
    ''' Completes one asynchronous receive, re-arms the listener and then handles the datagram.
    ''' </summary>
    Private Sub Server_ReceiveMessage_Callback(ar As IAsyncResult)
        Dim success As Boolean = False
        Dim receiveBytes() As Byte = Nothing

        Try
            ' The sender's endpoint is written into a temporary and not kept; responses always go
            ' to the configured remote address and port, whoever sent the request.
            receiveBytes = _udpServer.EndReceive(ar, CType(_udpServer.Client.LocalEndPoint, IPEndPoint))
            success = True
        Catch ex As Exception

        End Try

        ' The next receive is started before this datagram is processed, so another callback can
        ' run while this one is still handling its frame, and both touch the same module fields.
        If (_udpServer IsNot Nothing) Then
            _udpServer.BeginReceive(New AsyncCallback(AddressOf Server_ReceiveMessage_Callback), ar.AsyncState)
        End If

        ' A failed EndReceive, for example after the socket is closed during cleanup, leaves
        ' success False, and nothing is processed.
        If (success AndAlso receiveBytes IsNot Nothing) Then
            ProcessReceivedBytes(receiveBytes)
        End If

    End Sub

    ''' <summary>
    ''' Parses, validates and answers one datagram. Any exception, including a frame that is not 44
    ''' bytes, is logged and no response is sent.
    ''' </summary>
    Private Sub ProcessReceivedBytes(receiveBytes() As Byte)
        Try
            ' Set before validation, so TimeSinceLastRx also resets for frames that are later
            ' rejected.
            _LastReceiveTime = Now

            Dim rxRequestMessage As New DSARequestMessage(receiveBytes)

            If _isDebug Then AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Message received: {vbCrLf}{rxRequestMessage.ToString}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
            _LastRxMessage = rxRequestMessage.ToString

            Dim errorStatus1 As SByte = 0
            Dim errorStatus2 As SByte = 0
            Dim serviceResponse As SByte = 0

            ' A frame with a bad checksum is not handled but is still answered, with
            ' FunctionResult 0 and both error status bytes 0.
            If rxRequestMessage.HasValidChecksum Then
                If rxRequestMessage.ID = _MFTID Then
                    serviceResponse = ProcessServiceRequest(rxRequestMessage, errorStatus1, errorStatus2)
                Else
                    ' A valid frame from the wrong sender gets ErrorStatus01 = 0x01 (bit 0) and
                    ' FunctionResult 0. By contrast, an unknown service number sets bit 1 (0x02)
                    ' in ProcessServiceRequest.
                    Dim statusBits As New BitArray(8)
                    statusBits(0) = True
                    Try
                        errorStatus1 = BitArrayToByteArray(statusBits)(0)
                    Catch conEx As Exception
                        AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Bit conversion incomplete.", LogItem.DataservEvents.CustomizationError, conEx.Message, conEx.StackTrace, LogLevel.Info)
                    End Try
                    If _isDebug Then AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Message not from Test Stand {rxRequestMessage.ID} != {_MFTID}, did not process.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                End If
            Else
                If _isDebug Then AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Message had invalid checksum, did not process.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
            End If

            ' Built and sent for every 44-byte frame, whatever the outcome above; only the result
            ' and error bytes differ.
            Dim txResponseMessage As DSAResponseMessage = GenerateResponseMessage(rxRequestMessage, serviceResponse, errorStatus1, errorStatus2)
            If _isDebug Then AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Responding with Message: {txResponseMessage.ToString} - values: {GenerateServiceDataString(txResponseMessage)}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
            Client_SendMessage(txResponseMessage)
        Catch ex As Exception
            AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Exception Handling Received Bytes {receiveBytes}", LogItem.DataservEvents.CustomizationCheckpoint, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try


    End Sub

    ''' <summary>
    ''' Copies length bits starting at startbit into a new array; a range past the end of ba throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Private Function BitArraySlice(ba As BitArray, startbit As Int16, length As Int16) As BitArray
        Dim outArray As New BitArray(length)
        For i = 0 To length - 1
            outArray(i) = ba(startbit + i)
        Next
        Return outArray
    End Function

    ''' <summary>
    ''' Copies the bits into a 5-byte buffer and reads the first four as a little-endian UInt32, so
    ''' bits above 31 are ignored and more than 40 bits makes CopyTo throw.
    ''' </summary>
    Private Function BitArrayToUInt32(ba As BitArray) As UInt32
        Dim tempArray(4) As Byte
        For i = 0 To 4
            tempArray(i) = 0
        Next
        ba.CopyTo(tempArray, 0)
        Return BitConverter.ToUInt32(tempArray, 0)
    End Function

    ''' <summary>
    ''' Produces ((bits - 1) \ 8) + 1 bytes, lowest bit first in each byte: 352 bits give 44 bytes,
    ''' and 8 bits give 1 byte.
    ''' </summary>
    Private Function BitArrayToByteArray(ByVal bits As BitArray) As Byte()
        Dim ret((bits.Length - 1) \ 8) As Byte
        bits.CopyTo(ret, 0)
        Return ret
    End Function

    ''' <summary>
    ''' Parses "0x" hex, "b" binary or plain decimal text to UInt32. For example "0x1F", "b11111"
    ''' and "31" all give 31, and values outside UInt32 throw.
    ''' </summary>
    Private Function GetValueFromDef(value As String) As UInt32
        If value.StartsWith("0x") Then 'convert hex string to uint32
            Return Convert.ToUInt32(value.Substring(2), 16)
        ElseIf value.StartsWith("b") Then 'convert binary string to uint32
            Return Convert.ToUInt32(value.Substring(1), 2)
        Else 'convert decimal string to uint32
            Return Convert.ToUInt32(value)
        End If
    End Function

    ''' <summary>
    ''' Bit-array form of the same parsing. Hex text yields 8 bits per character pair, each pair
    ''' lowest bit first and pairs in string order, while binary text yields a 32-bit array; any
    ''' other text returns Nothing.
    ''' </summary>
    Private Function GetValueFromDef(value As String, startBit As Integer) As BitArray
        If value.StartsWith("0x") Then 'convert hex string to uint32
            Dim hexString = Mid(value, 3, value.Length - 1)
            Dim tempBitArray As New BitArray(CInt(hexString.Length / 2 * 8))
            Dim hexIndex As Integer = 0
            For i = 0 To hexString.Length - 2 Step 2
                Dim hexPair As String = Mid(hexString, i + 1, 2)
                Dim intConvert As BitArray = New BitArray(New Integer() {Convert.ToInt16(hexPair, 16)})
                For j = 0 To 7
                    tempBitArray(hexIndex * 8 + j) = intConvert(j)
                Next
                hexIndex += 1
            Next
            Return tempBitArray
        ElseIf value.StartsWith("b") Then 'convert binary string to uint32
            Dim dec32 = Convert.ToUInt32(value.Substring(1), 2)
            Return New BitArray(New Integer() {BitConverter.ToInt32(BitConverter.GetBytes(dec32), 0)})
        End If
    End Function

    ''' <summary>
    ''' Selects the handler for the service number in byte 1. Service 0 answers with result 0. An
    ''' unknown service answers with -1 (0xFF on the wire) and sets bit 1 of ErrorStatus01, giving
    ''' 0x02.
    ''' </summary>
    Private Function ProcessServiceRequest(RequestMessage As DSARequestMessage, ByRef outErrorStatus1 As Byte, ByRef outErrorStatus2 As Byte) As SByte
        Dim serviceResponse As SByte = 0

        Select Case RequestMessage.ServiceRequest
            Case 0 'Search for ECU
            Case 1 'Identify ECU
                serviceResponse = ProcessServiceRequest_01(RequestMessage)
            Case 2 'Init ECU
                serviceResponse = ProcessServiceRequest_2(RequestMessage)
            Case 32 'Assign VIN
                serviceResponse = ProcessServiceRequest_32(RequestMessage)
            Case 33 'Read VIN
                serviceResponse = ProcessServiceRequest_33(RequestMessage)
            Case 45
                serviceResponse = ProcessServiceRequest_45(RequestMessage)
            Case 55 'Deactivate CAN
                serviceResponse = ProcessServiceRequest_55(RequestMessage)
            Case 56 'Reactivate CAN
                serviceResponse = ProcessServiceRequest_56(RequestMessage)
            Case Else
                serviceResponse = -1
                Dim statusBits As New BitArray(8)
                statusBits(1) = True
                Try
                    outErrorStatus1 = BitArrayToByteArray(statusBits)(0)
                Catch conEx As Exception
                    AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Bit conversion incomplete.", LogItem.DataservEvents.CustomizationError, conEx.Message, conEx.StackTrace, LogLevel.Info)
                End Try
        End Select

        Return serviceResponse
    End Function

    ''' <summary>
    ''' The result comes from the first service-1 row: the configured text is passed to
    ''' RegularExpression.Parse, and a Tag result is replaced by its Value. A numeric 0 returns 2,
    ''' any other number returns 1, and a non-numeric result or an exception returns 0.
    ''' </summary>
    Private Function ProcessServiceRequest_01(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            Dim requestMessageTriggers = From _sr In _ServiceRequestConfigs.Values Where _sr.ServiceNumber = 1 Select _sr.Config

            Dim triggerResult = RegularExpression.Parse(requestMessageTriggers(0), Nothing)
            If TypeOf (triggerResult) Is Tag Then
                triggerResult = DirectCast(triggerResult, Tag).Value
            End If

            Dim numericResult As Double
            If Double.TryParse(triggerResult, numericResult) Then
                If numericResult = 0 Then
                    returnValue = 2 'Service Response: Data out of range. 
                Else
                    returnValue = 1 'Service Response: Service request is ok. 
                End If
            End If

        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 01.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Sets the tag named by the first service-2 row to an empty string and writes it. The result
    ''' is 1 even when no such tag exists, and 0 only if something throws.
    ''' </summary>
    Private Function ProcessServiceRequest_2(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            'Clear any connection completion trigger before returning a success value
            Dim requestMessageTags = From _sr In _ServiceRequestConfigs.Values Where _sr.ServiceNumber = 2 Select _sr.Config

            If AllBeltadorTaglist.Tag(requestMessageTags(0)) IsNot Nothing Then
                Dim connectionAckTag As Tag = AllBeltadorTaglist.Tag(requestMessageTags(0))
                connectionAckTag.Value = String.Empty
                WriteSpecificTag(connectionAckTag)
            End If

            returnValue = 1
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 32.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Takes a 7-character ASCII VIN from the request, writes it to the configured VIN tag and
    ''' pulses the trigger tag to 1 for five seconds.
    ''' </summary>
    Private Function ProcessServiceRequest_32(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            Dim connectionAckTag As Tag

            Dim requestMessageTags = From _sr In _ServiceRequestConfigs.Values Where _sr.ServiceNumber = 32 Select _sr.Config

            Dim vinBytes(6) As Byte
            ' Because ServiceData mirrors the whole frame, this copies frame bytes 28 to 34.
            Array.Copy(RequestMessage.ServiceData, 28, vinBytes, 0, vinBytes.Length)
            Dim vinString As String = System.Text.Encoding.ASCII.GetString(vinBytes)

            Dim vinTagName As String = ""
            Dim autoTriggerTagName As String = ""

            If (requestMessageTags IsNot Nothing AndAlso requestMessageTags.Count > 0) Then
                ' The Config text must contain both parts, "vinTag|triggerTag"; without a second
                ' part the indexing throws and the handler returns 0.
                Dim tagNames() As String = requestMessageTags(0).Split("|"c)
                vinTagName = tagNames(0)
                autoTriggerTagName = tagNames(1)
            End If

            AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Handling '32' vinTagName: '{vinTagName}' autoTriggerTagName: '{autoTriggerTagName}' pushed VIN: '{vinString}'", LogItem.DataservEvents.CustomizationError, LogLevel.Info)

            ' A VIN or trigger tag name that is not in the tag list makes Tag return Nothing, so
            ' the assignment throws and the handler returns 0.
            Dim vinTag As Tag = AllBeltadorTaglist.Tag(vinTagName)
            vinTag.Value = vinString
            WriteSpecificTag(vinTag)

            connectionAckTag = AllBeltadorTaglist.Tag(autoTriggerTagName)
            connectionAckTag.Value = 1
            WriteSpecificTag(connectionAckTag)

            ' The reset runs in the background and the handler returns 1 at once without waiting.
            ' A second request within five seconds sets the trigger to 1 again, but the earlier
            ' timer still resets it to 0 when it expires.
            Task.Run(Async Sub()
                         Await Task.Delay(5000)
                         connectionAckTag.Value = 0
                         WriteSpecificTag(connectionAckTag)
                     End Sub)

            returnValue = 1 'Service Response: Service request is ok. 
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 32.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Config is "tagName|byteIndex". The handler writes the decimal text of ServiceData at that
    ''' index to the tag; for example "Counter|20" with frame byte 20 = 0x2A writes "42". Valid
    ''' indexes are 0 to 44, and anything else throws, giving 0.
    ''' </summary>
    Private Function ProcessServiceRequest_33(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            Dim requestMessageTags = From _sr In _ServiceRequestConfigs.Values Where _sr.ServiceNumber = 33 Select _sr.Config
            Dim tagNameParts() As String = requestMessageTags(0).Split("|"c)
            Dim tagName As String = tagNameParts(0)
            Dim byteIndex As Integer = Integer.Parse(tagNameParts(1))
            Dim byteValue As Byte = RequestMessage.ServiceData(byteIndex)

            If AllBeltadorTaglist.Tag(tagName) IsNot Nothing Then
                Dim tagtoUpdate As Tag = AllBeltadorTaglist.Tag(tagName)
                tagtoUpdate.Value = byteValue.ToString
                WriteSpecificTag(tagtoUpdate)
            End If

            returnValue = 1
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 33.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Resolves three configured values, a start-stream value, a final value and a force threshold,
    ''' each through RegularExpression.Parse with Tag results replaced by their Value. The
    ''' hard-coded tag paths are used only when no service-45 row exists.
    ''' </summary>
    Private Function ProcessServiceRequest_45(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            Dim startBrakeStreamTag As String = "TAGGROUP::DSBrake_STREAM::TAG::Program:MainProgram.DSBrake.STREAM[4]"
            Dim finishBrakeFinalTag As String = "TAGGROUP::DSBrake_FINAL::TAG::Program:MainProgram.DSBrake.FINAL[0]"
            Dim sumForceThresholdTag As String = ""

            Dim requestMessageTriggers = From _sr In _ServiceRequestConfigs.Values Where _sr.ServiceNumber = 45 Select _sr.Config

            If (requestMessageTriggers IsNot Nothing AndAlso requestMessageTriggers.Count > 0) Then
                ' A service-45 row must have at least three pipe-separated parts, otherwise the
                ' indexing throws and the handler returns 0.
                Dim triggers() As String = requestMessageTriggers(0).Split("|"c)
                startBrakeStreamTag = triggers(0)
                finishBrakeFinalTag = triggers(1)
                sumForceThresholdTag = triggers(2)
            End If


            Dim triggerResult
            Dim startStreamValue As Double
            triggerResult = RegularExpression.Parse(startBrakeStreamTag, Nothing)
            If TypeOf (triggerResult) Is Tag Then
                triggerResult = DirectCast(triggerResult, Tag).Value
            End If
            ' Double.Parse throws on a non-numeric value, so 1 is returned only when all three
            ' values parse as numbers.
            startStreamValue = Double.Parse(triggerResult)

            Dim finishFinalValue As Double
            triggerResult = RegularExpression.Parse(finishBrakeFinalTag, Nothing)
            If TypeOf (triggerResult) Is Tag Then
                triggerResult = DirectCast(triggerResult, Tag).Value
            End If
            finishFinalValue = Double.Parse(triggerResult)

            Dim limitSumOfForceValue As Double
            triggerResult = RegularExpression.Parse(sumForceThresholdTag, Nothing)
            If TypeOf (triggerResult) Is Tag Then
                triggerResult = DirectCast(triggerResult, Tag).Value
            End If
            limitSumOfForceValue = Double.Parse(triggerResult)

            returnValue = 1
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 45.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Always returns 1.
    ''' </summary>
    Private Function ProcessServiceRequest_55(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            returnValue = 1
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 55.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Always returns 1.
    ''' </summary>
    Private Function ProcessServiceRequest_56(RequestMessage As DSARequestMessage)
        Dim returnValue As Byte = 0

        Try
            returnValue = 1
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Processing Service Request 56.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Assembles the full response for a request: the handler result and error bytes, the EStop
    ''' status bit, an incremented toggle byte, service data, a time-of-day stamp and the mirrored
    ''' trailer bytes, and finally packs them with SetRawBytes.
    ''' </summary>
    Private Function GenerateResponseMessage(RequestMessage As DSARequestMessage, ServiceResponse As SByte, ErrorByte1 As Byte, ErrorByte2 As Byte)
        Dim newResponseMessage As New DSAResponseMessage

        newResponseMessage.ID = _TestStandID 'Our ID Should be the Testsand ID for all messages.
        newResponseMessage.FunctionResult = ServiceResponse
        newResponseMessage.ErrorStatus01 = ErrorByte1
        newResponseMessage.ErrorStatus02 = ErrorByte2
        newResponseMessage.StatusInformation01 = 0

        'Default bit values
        'None of the StatusInformation01 (Definition - Coding Table) will be set on TS (Clear during initialization)... for DIAG Jobs, the StatusInformation01 will be set to 0 always. It is only evaluated for ITM messages.

        Dim statusBits As New BitArray(8)

        statusBits(0) = False

        Try
            ' StatusInformation02 bit 0 is set when the EStop expression gives a nonzero number,
            ' and also when evaluating it throws. A zero, a non-numeric result or a missing EStop
            ' key leaves it clear, because a failed TryParse skips the branch.
            If _Configurations.ContainsKey("EStop") Then
                Dim triggerResult = RegularExpression.Parse(_Configurations("EStop"), Nothing)
                Dim numericResult As Double = 1
                If Double.TryParse(triggerResult, numericResult) Then
                    If numericResult = 0 Then
                        statusBits(0) = False
                    Else
                        statusBits(0) = True
                    End If
                End If
            End If
        Catch ex As Exception
            statusBits(0) = True
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Failure Reading EStop State.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Dim errorByte As Byte = 0
        Try
            errorByte = BitArrayToByteArray(statusBits)(0)
        Catch conEx As Exception
            AllBeltadorLog.AddLogItem("Customization ELM - DAS IDT - Bit conversion incomplete.", LogItem.DataservEvents.CustomizationError, conEx.Message, conEx.StackTrace, LogLevel.Info)
        End Try

        newResponseMessage.StatusInformation02 = errorByte
        newResponseMessage.ModeACK = 0
        newResponseMessage.WAHAStatus = 0
        newResponseMessage.StopControl = 0
        newResponseMessage.ExtendedRRTestStandState01 = 0
        newResponseMessage.ExtendedRRTestStandState02 = 0

        ' The sum is done as Integer before the Mod, so a request toggle of 5 gives 6, 254 gives 0
        ' and 255 gives 1; the response never carries 255.
        newResponseMessage.ToggleByte = (RequestMessage.ToggleByte + 1) Mod 255

        ' ServiceData must be assigned before SetRawBytes below, which copies it into bytes 12 to
        ' 35.
        newResponseMessage.ServiceData = GenerateServiceData(RequestMessage.ServiceRequest)


        'TimeStamp shall be 10 ms resolution, I will utilize UtcNow to compute, and cast to uint16
        Dim nowDTO As DateTimeOffset = DateTimeOffset.UtcNow
        ' UtcNow has a zero offset, so this is UTC midnight of the current day.
        Dim midnightDTO As DateTimeOffset = New DateTimeOffset(nowDTO.Year, nowDTO.Month, nowDTO.Day, 0, 0, 0, nowDTO.Offset)
        ' Example: at 12:00:00 UTC, 43,200,000 ms divided by 10 gives 4,320,000 units, and Mod
        ' 65535 leaves 60,225. Convert.ToUInt16 rounds to the nearest whole number, and the result
        ' always stays within 0 to 65535.
        Dim time_ms As Double = (nowDTO - midnightDTO).TotalMilliseconds / 10.0
        Dim time_ms_wrapped As Double = time_ms Mod 65535.0
        newResponseMessage.TimeStamp = Convert.ToUInt16(time_ms_wrapped)

        newResponseMessage.TestStandID = 0
        If _Configurations.ContainsKey("TestStandID") Then
            ' Convert.ToByte throws for values above 255. That exception is not caught here, so
            ' ProcessReceivedBytes logs it and sends no response.
            newResponseMessage.TestStandID = Convert.ToByte(GetValueFromDef(_Configurations("TestStandID")))
        End If
        newResponseMessage.VehicleCentering = 0 'Default == straight from brake pedal through the bowden cables, and the vehicle is centered
        newResponseMessage.Reserve = 0

        'Set NB2 MFT - ID transmitted by MD, mirror back in response
        newResponseMessage.ContinuousNumberMFT = RequestMessage.ContinuousNumberMFT
        ' The continuous number and Diag byte are copied back from the request so the sender can
        ' match this response to its request.
        newResponseMessage.Diag = RequestMessage.Diag
        newResponseMessage.SetRawBytes()

        Return newResponseMessage
    End Function

    ''' <summary>
    ''' Builds a 352-bit (44-byte) buffer laid out like a whole frame. Definitions for the exact
    ''' service number take precedence, "Generic" is used only when there are none, and with neither
    ''' all bits stay zero. The ServiceData setter then keeps only bytes 12 to 35.
    ''' </summary>
    Private Function GenerateServiceData(servicerequest As Integer) As Byte()
        Dim serviceDataBits As New BitArray(352)

        If _DataResponses.ContainsKey(servicerequest.ToString) Then
            For Each dataConfig In _DataResponses(servicerequest.ToString).DataDefs
                Dim retrievedBits As BitArray = GetBitsfromDataDef(dataConfig)

                ' Only fields that end within the 352 bits are written. For example, StartBit 280
                ' with Length 16 passes this check, but bits above 287 fall outside the 24 bytes
                ' that reach the response.
                If serviceDataBits.Length >= dataConfig.StartBit + dataConfig.Length Then
                    For i = 0 To dataConfig.Length - 1
                        serviceDataBits(i + dataConfig.StartBit) = retrievedBits(i)
                    Next
                Else
                    AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Databits would exceed data length {dataConfig.Name}.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                End If
            Next
        ElseIf _DataResponses.ContainsKey("Generic") Then
            ' Same placement rules as above, applied to the "Generic" definitions.
            For Each dataConfig In _DataResponses("Generic").DataDefs
                Dim retrievedBits As BitArray = GetBitsfromDataDef(dataConfig)

                If serviceDataBits.Length >= dataConfig.StartBit + dataConfig.Length Then
                    For i = 0 To dataConfig.Length - 1
                        serviceDataBits(i + dataConfig.StartBit) = retrievedBits(i)
                    Next
                Else
                    AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Databits would exceed data length {dataConfig.Name}.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                End If
            Next
        End If

        Return BitArrayToByteArray(serviceDataBits)
    End Function

    ''' <summary>
    ''' Returns exactly Length bits, lowest bit first. A ValueDef containing "::" is read from a tag
    ''' and clamped; otherwise it is a hex or binary literal. If nothing could be parsed the field
    ''' stays all zero and is logged.
    ''' </summary>
    Private Function GetBitsfromDataDef(datadef As DataConfig)
        Dim result As New BitArray(datadef.Length)
        Dim longResult As BitArray

        If datadef.ValueDef.Contains("::") Then
            'parse taglist
            Dim triggerResult = RegularExpression.Parse(datadef.ValueDef, Nothing)
            If triggerResult.GetType() Is GetType(Tag) Then
                triggerResult = DirectCast(triggerResult, Tag).Value
            End If

            If IsNumeric(triggerResult) Then
                Dim numericValue As Double = Convert.ToDouble(triggerResult)
                ' Clamps the value: with Min 0 and Max 100, a tag value of 150 is sent as 100 and
                ' -5 is sent as 0.
                If numericValue < datadef.Min Then numericValue = Double.Parse(datadef.Min)
                If numericValue > datadef.Max Then numericValue = Double.Parse(datadef.Max)
                ' The Convert calls round to the nearest integer, and signed types are used, so
                ' negative values are encoded in two's complement.
                Select Case datadef.Length
                    Case 64
                        triggerResult = Convert.ToInt64(numericValue)
                    Case 32
                        triggerResult = Convert.ToInt32(numericValue)
                    Case 16
                        triggerResult = Convert.ToInt16(numericValue)
                    Case 8
                        triggerResult = Convert.ToSByte(numericValue)
                End Select
            End If

            ' BitConverter gives the bytes lowest first on little-endian platforms; only the
            ' lowest Length bits are kept.
            longResult = New BitArray(CType(BitConverter.GetBytes(triggerResult), Byte()))
            Dim shortResult As New BitArray(datadef.Length)
            For i = 0 To shortResult.Length - 1
                shortResult(i) = longResult(i)
            Next
            longResult = shortResult

            ' Fields longer than 8 bits have their byte order reversed so the high byte is sent
            ' first. For example, 16 bits holding 300 (0x012C) come out of BitConverter as 2C 01
            ' and are placed in the frame as 01 2C.
            If datadef.Length > 8 Then
                Dim reversedBytes As Byte() = BitArrayToByteArray(longResult)
                Dim reversedBytes2(reversedBytes.Length() - 1) As Byte
                For i = 0 To reversedBytes.Length - 1
                    reversedBytes2(reversedBytes2.Length - 1 - i) = reversedBytes(i)
                Next
                longResult = New BitArray(reversedBytes2)
            End If
        Else
            If datadef.ValueDef.StartsWith("0x") Then
                'convert hex string to bitarray of same length
                Dim hexString = Mid(datadef.ValueDef, 3, datadef.ValueDef.Length - 1)
                Dim tempBitArray As New BitArray(CInt(hexString.Length / 2 * 8))
                Dim hexIndex As Integer = 0
                For i = 0 To hexString.Length - 2 Step 2
                    Dim hexPair As String = Mid(hexString, i + 1, 2)
                    Dim intConvert As BitArray = New BitArray(New Integer() {Convert.ToInt16(hexPair, 16)})
                    For j = 0 To 7
                        tempBitArray(hexIndex * 8 + j) = intConvert(j)
                    Next
                    hexIndex += 1
                Next
                longResult = tempBitArray
            ElseIf datadef.ValueDef.StartsWith("b") Then
                'convert binary string to bitarray
                Dim dec32 = Convert.ToUInt32(datadef.ValueDef.Substring(1), 2)
                Dim intConvert As BitArray = New BitArray(New Integer() {BitConverter.ToInt32(BitConverter.GetBytes(dec32), 0)})
                longResult = intConvert
            End If
        End If

        ' longResult is Nothing for a plain decimal ValueDef without "::". Length must not exceed
        ' the bits parsed (32 for binary, 8 per hex pair), otherwise indexing throws.
        If longResult IsNot Nothing Then
            For i = 0 To result.Length - 1
                result(i) = longResult(i)
            Next
        Else
            AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Value Parsing was Incomplete for {datadef.Name}.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
        End If


        Return result
    End Function

    ''' <summary>
    ''' Decodes the "Generic" fields back out of the finished response bytes for logging and the
    ''' LastTxMessage tag. The frame-wide StartBit values line up because RawBytes is the whole
    ''' 44-byte frame.
    ''' </summary>
    Private Function GenerateServiceDataString(ResponseMessage As DSAResponseMessage) As String
        Dim resultText As New Text.StringBuilder

        If ResponseMessage.RawBytes IsNot Nothing AndAlso _DataResponses IsNot Nothing AndAlso _DataResponses.ContainsKey("Generic") Then
            Dim serviceDataBits As New BitArray(ResponseMessage.RawBytes)

            For Each dataConfig In _DataResponses("Generic").DataDefs
                Try
                    Dim sourceBits As BitArray = BitArraySlice(serviceDataBits, dataConfig.StartBit, dataConfig.Length)
                    Dim displayValue As String = ""

                    Select Case sourceBits.Length
                        Case 64
                            ' The bytes are reversed back to low-byte-first to undo the encoding
                            ' in GetBitsfromDataDef, so 01 2C reads as 300.
                            displayValue = BitConverter.ToInt64(BitArrayToByteArray(sourceBits).Reverse.ToArray(), 0).ToString
                        Case 32
                            displayValue = BitConverter.ToInt32(BitArrayToByteArray(sourceBits).Reverse.ToArray(), 0).ToString
                        Case 16
                            displayValue = BitConverter.ToInt16(BitArrayToByteArray(sourceBits).Reverse.ToArray(), 0).ToString
                        Case 8
                            ' Convert.ToSByte throws for bytes above 127; the empty catch then
                            ' drops that field from the text. Lengths other than 8, 16, 32 or 64
                            ' are listed with an empty value.
                            displayValue = Convert.ToSByte(BitArrayToByteArray(sourceBits)(0)).ToString
                    End Select
                    resultText.AppendLine($"{dataConfig.Name} = '{displayValue}'")
                Catch parseException As Exception
                End Try
            Next
        End If
        Return resultText.ToString
    End Function

    ''' <summary>
    ''' Stops the monitor loop, then closes the listener and the send client. Errors during shutdown
    ''' are swallowed so both sockets are always attempted.
    ''' </summary>
    Public Sub ELM_DAS_IDT_CleanUp()
        ' Set first so the monitor loop ends on its next 250 ms pass.
        _CloseRequested = True

        If _udpServer IsNot Nothing Then
            ' Closing completes the pending receive, whose callback starts another receive while
            ' _udpServer is set, so it is cleared before the close.
            Dim server As UdpClient = _udpServer
            _udpServer = Nothing
            Try
                server.Client.Shutdown(SocketShutdown.Both)
                server.Close()
            Catch ex As Exception

            End Try
        End If

        If _udpClient IsNot Nothing Then
            Try
                _udpClient.Client.Shutdown(SocketShutdown.Both)
                _udpClient.Close()
            Catch ex As Exception

            End Try
            _udpClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Async Sub: ProcessReceivedBytes starts the send and returns without waiting for it to
    ''' finish.
    ''' </summary>
    Private Async Sub Client_SendMessage(ResponseMessage As DSAResponseMessage)
        ' The send client is connected to the configured remote endpoint on the first send and
        ' stays connected after that.
        If (Not _udpClient.Client.Connected) Then
            _udpClient.Connect(New IPEndPoint(_RemoteAddress, _RemotePort))
        End If

        Dim sendBytes() As Byte = ResponseMessage.RawBytes
        Dim queueException As Exception

        ' Recorded before the send is attempted, so TimeSinceLastTx and LastTxMessage change even
        ' if SendAsync fails.
        _LastResponseTime = Now
        _LastTxMessage = $"{ResponseMessage.ToString}{vbCrLf}{GenerateServiceDataString(ResponseMessage)}"

        Try
            Await _udpClient.SendAsync(sendBytes, sendBytes.Length)
        Catch ex As Exception
            queueException = ex
            AllBeltadorLog.AddLogItem($"Customization ELM - DAS IDT - Failure Sending Response Message '{ResponseMessage.ToString}'.", LogItem.DataservEvents.CustomizationError, queueException.Message, queueException.StackTrace, LogLevel.Info)
        End Try
    End Sub

End Module
