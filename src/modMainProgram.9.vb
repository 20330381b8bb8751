' Loads the flowmeter, Modbus and manual-operation configuration, then wires each device source
' into the shared tag list and the log. Flowmeters come from an XML file read against an inline
' schema, and Modbus devices come from a nested dataset of devices, register sets and registers.
' Sequences come from a second schema-checked XML file. Each device gets a tag group whose tag
' names are its prefix joined to each data point's display name, and device events either write
' values into those tags or log failures. Failure handlers count errors and restart ports after a
' threshold. Loading operations ends by starting a 300 ms timer that checks their triggers.
Imports AlveZa.Log
Imports AlveZa.Log.LogItem
Imports System.Reflection
Imports System.IO.Ports
Imports System.Xml
Imports DataservData
Imports DataservPlugin
Imports DataservImport
Imports DataservLookup
Imports DataservSampling
Imports AlveZa.Components.ParseEngine
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Mathematics
Imports DataservPLC
Imports DataservPLC.Device
Imports DataservPLC.Transport
Imports BeltadorPLC.Transport.ModbusMaster
Imports BeltadorPLC.Tags
Imports AlveZa.Extensions
Imports DataservCycle
Imports System.Threading
Imports AlveZa.Components.Notifications
Imports AlveZa.ScheduledTask
Imports AlveZa.Security
Imports DataservPLC.Transport.Modbus
Imports AlveZa.DataMigration
Imports DataservOptionCodes

Partial Public Module modMainProgram
    ''' <summary>
    ''' Alias over the shared AllDataservManualOperations field, so reads and writes through either
    ''' name reach the same collection, and assigning here replaces it for both.
    ''' </summary>
    Public Property AllBeltadorManualOperations As DataservCycle.SequenceCollection
        Get
            Return AllDataservManualOperations
        End Get
        Set(value As DataservCycle.SequenceCollection)
            AllDataservManualOperations = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only only for the reference: callers still add and remove items, as LoadFlowmeters
    ''' does, because the getter returns the shared collection itself.
    ''' </summary>
    Public ReadOnly Property AllBeltadorFlowmeters As DataservPLC.Transport.FlowmeterCollection
        Get
            Return AllDataservFlowmeters
        End Get
    End Property
    Public ReadOnly Property AllBeltadorModDevices As List(Of DataservPLC.Transport.Modbus.ModbusDevice)
        Get
            Return AllDataservModDevices
        End Get
    End Property

    ''' <summary>
    ''' Timeout handler for Gbip devices. The sender must be an AbstractGbipDevice, or the cast
    ''' throws. Nothing happens once Retry is False, so an optional device that has been given up on
    ''' stays silent.
    ''' </summary>
    Private Sub NotifyGbipDeviceTimeout(ByVal sender As Object)
        Dim InfDevice As AbstractGbipDevice = CType(sender, AbstractGbipDevice)


        If InfDevice.Retry Then
            AllBeltadorLog.AddLogItem("Inficon '" & InfDevice.Name & "' has exceeded its communication timeout.", DataservEvents.InficonTimeoutReached, LogLevel.Info)
            NotifyAllClients("Inficon '" & InfDevice.Name & "' has exceeded its communication timeout.")

            ' The test is >= 5, so the restart happens on the fifth timeout and again on every
            ' later one while TimeoutCount stays at 5 or more.
            If InfDevice.TimeoutCount >= 5 Then
                AllBeltadorLog.AddLogItem("Inficon '" & InfDevice.Name & "' has exceeded its communication timeout " & InfDevice.TimeoutCount & " times, restarting port unless optional.", DataservEvents.InficonTimeoutReached, LogLevel.Info)
                ' Shutdown comes before the optional check, so an optional device is left shut
                ' down with Retry cleared, while a required one is restarted at once.
                InfDevice.Shutdown()
                If InfDevice.IsOptional Then
                    NotifyAllClients("Inficon '" & InfDevice.Name & "' cannot be found, and is optional. Retrying will cease.")
                    InfDevice.Retry = False
                Else
                    InfDevice.Startup()
                End If
            End If
        End If

    End Sub

    Private Sub LoadFlowmeters()
        Dim ds As New DataSet

        ' The schema is applied before any read, so the FLOWMETER table and its typed columns
        ' exist even when the file is empty or fails to parse. NodeAddress is typed as a byte, so
        ' a value outside 0–255 makes the read fail.
        ds.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""FLOWMETERS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""FLOWMETER"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""NodeAddress"" type=""xs:byte"" />              <xs:element name=""CommPort"" type=""xs:int"" />              <xs:element name=""BaudRate"" type=""xs:int"" />              <xs:element name=""StopBits"" type=""xs:int"" />              <xs:element name=""DataBits"" type=""xs:int"" />              <xs:element name=""Parity"" type=""xs:int"" />              <xs:element name=""TagPrefix"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Fluid"" type=""xs:int"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Try

            ' A missing file is created by writing the still-empty dataset, so the first run
            ' leaves a file that holds no FLOWMETER rows.
            If Not IO.File.Exists(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "Flowmeter.xml")) Then
                ds.WriteXml([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml")
            End If

            ds.ReadXml([Global].Configuration.ConfigurationDataPath & "Flowmeter.xml")

        Catch ex As Exception
            ' A file that fails to parse is logged and kept on disk as it is.
            AllBeltadorLog.AddLogItem("Failed to read flowmeter configuration.", DataservEvents.Checkpoint, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        ' Runs even after a failed read, since the schema guarantees the table. In that case it
        ' has zero rows and no flowmeters are added.
        For Rownum As Integer = 0 To ds.Tables("FLOWMETER").Rows.Count - 1 Step 1
            AllBeltadorFlowmeters.Add(New Flowmeter(ds.Tables("FLOWMETER").Rows(Rownum)))
        Next

        ' Event wiring, port enumeration, tag groups and the read timer are set up only when at
        ' least one flowmeter was loaded. With none, no timer starts.
        If AllBeltadorFlowmeters.Count > 0 Then
            AddHandler AllBeltadorFlowmeters.PortOpenFailed, AddressOf LogModbusPortOpenFailure
            AddHandler AllBeltadorFlowmeters.FlowmetersUpdated, AddressOf AddFlowMeterTags
            AddHandler AllBeltadorFlowmeters.ModbusReadError, AddressOf LogModbusReadError
            AddHandler AllBeltadorFlowmeters.ModbusWriteError, AddressOf LogModbusWriteError
            AllBeltadorFlowmeters.EnumeratePorts()
            ' Tag groups are built before the read timer starts, at an interval of 100.
            CreateFlowmeterTaggroup()
            AllBeltadorFlowmeters.StartReadTimer(100)
        End If

    End Sub

    ''' <summary>
    ''' The sender is cast to FlowmeterCoil so the log names the coil that failed. Any other sender
    ''' type makes the cast throw inside the handler.
    ''' </summary>
    Private Sub LogModbusWriteError(ByVal sender As Object, ByVal ex As Exception)
        AllBeltadorLog.AddLogItem("Failed to write Modbus Coil:  " + CType(sender, FlowmeterCoil).Display, DataservEvents.ModbusWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
    End Sub

    Private Sub LogModbusPortOpenFailure(ByVal sender As Object, ByVal ex As Exception)
        AllBeltadorLog.AddLogItem("Failed to open Modbus Port", DataservEvents.ModbusSerialPortOpenFailed, ex.Message, ex.StackTrace, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Count of read errors across all flowmeters since the last reset. It is cleared back to zero
    ''' each time it reaches 10.
    ''' </summary>
    Private modBusReadFailures As Integer

    Private Sub LogModbusReadError(ByVal sender As Object, ByVal ex As Exception)
        modBusReadFailures += 1

        AllBeltadorLog.AddLogItem("Modbus Read Exception Encountered, Read Failure Count is " & modBusReadFailures.ToString, DataservEvents.ModbusReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)


        ' On the tenth error, for example after counts 1 through 9 have only been logged, the
        ' counter resets and every port is shut down. Recovery then runs on a pool thread so the
        ' raising code is not blocked by the wait.
        If modBusReadFailures >= 10 Then
            AllBeltadorLog.AddLogItem("Resetting all flowmeter ports due to excessive failures.", DataservEvents.Checkpoint, LogLevel.Info)
            modBusReadFailures = 0
            'reset all ports
            AllBeltadorFlowmeters.ShutdownAll()
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' Waits 10 seconds before the ports are enumerated
                                             ' again. The read timer then restarts at 200, twice
                                             ' the interval LoadFlowmeters uses.
                                             Threading.Thread.Sleep(10000)
                                             AllBeltadorFlowmeters.EnumeratePorts()
                                             AllBeltadorFlowmeters.StartReadTimer(200)
                                         End Sub)

        End If
    End Sub

    Private Sub CreateFlowmeterTaggroup()
        For Each FM As Flowmeter In AllBeltadorFlowmeters

            ' One group per flowmeter, keyed "FLOWMETER::" plus its Display. Each tag name is
            ' TagPrefix plus the element's Display, so prefix "FM1_" and register "Flow" give the
            ' tag "FM1_Flow".
            Dim Taggroup As New Components.Tags.TagGroup(FM.Display, "FLOWMETER::" + FM.Display, -1, "")

            For Each Reg As FlowmeterRegister In FM.Registers
                ' The register's data type picks the tag type through
                ' GetTagTypeFromFlowmeterRegister. Coils below are always Bool.
                Taggroup.Tags.Add(New Components.Tags.Tag(FM.TagPrefix + Reg.Display, FM.Display, "N/A", GetTagTypeFromFlowmeterRegister(Reg.RegisterDataType), -1))
            Next

            For Each Coil As FlowmeterCoil In FM.Coils
                Taggroup.Tags.Add(New Components.Tags.Tag(FM.TagPrefix + Coil.Display, FM.Display, "N/A", Components.Tags.Tag.Tag_Type.Bool, -1))
            Next

            For Each InputRegister As FlowmeterInput In FM.Inputs
                'comp due to obsolete types..
                Taggroup.Tags.Add(New Components.Tags.Tag(FM.TagPrefix + InputRegister.Display, FM.Display, "N/A", CType(If(InputRegister.InputRegisterType = Transport.FlowmeterInput.InputTypeEnum.Digital, 1, 3), Components.Tags.Tag.Tag_Type), -1))
            Next

            ' Every flowmeter also gets a string tag named TagPrefix plus "Totalizer Unit",
            ' created with 0 instead of -1 as its last argument.
            Taggroup.Tags.Add(New Components.Tags.Tag(FM.TagPrefix + "Totalizer Unit", FM.Display, "N/A", Components.Tags.Tag.Tag_Type.Str, 0))

            AllBeltadorTagList.TagGroups.Add(Taggroup)
        Next
    End Sub

    Private Sub LoadModbus()
        ' Reads the MODBUS configuration with its schema. The nested XML becomes Device, Registers
        ' and Register tables linked by the Device_Id and Registers_Id columns.
        Dim ds As DataSet = Files.ReadDataSet(Files.MODBUS, Files.GetSchema(Files.MODBUS), [Global].Configuration.ConfigurationDataPath)
        For Each devicerow As DataRow In ds.Tables("Device").Rows
            Dim port As String = CType(devicerow("Port"), String)
            Dim pType As Object = devicerow("PortType")
            Dim slaveId = devicerow("SlaveId")
            ' PortType and SlaveId go to the constructor and are set again below with the same
            ' values.
            Dim mbDevice As New ModbusDevice(CType(devicerow("Name"), String), CType(devicerow("Prefix"), String), port, CType(pType, Integer), CType(slaveId, Integer))
            mbDevice.BaudRate = CType(devicerow("BaudRate"), Integer)
            mbDevice.Parity = CType(devicerow("Parity"), Integer)
            mbDevice.PortType = CType(pType, Integer)
            mbDevice.StopBits = CType(devicerow("StopBits"), Integer)
            mbDevice.DataBits = CType(devicerow("DataBits"), Integer)
            mbDevice.SlaveId = CType(slaveId, Integer)

            ' Devices whose Port string matches an existing pooled connection share it. Otherwise
            ' a new connection is built for this device's SlaveId and port.
            If ConnectionPool.GetConnection($"{port}") IsNot Nothing Then
                mbDevice.Connection = ConnectionPool.GetConnection($"{port}")
            Else
                mbDevice.Connection = New ModbusConnection(mbDevice.SlaveId, ModbusDevice.GetPort(mbDevice), True)
            End If

            ' Takes the first Registers row of this device. A device with no Registers row makes
            ' the (0) index throw, which aborts the whole load.
            Dim regsrow As DataRow = ds.Tables("Registers").Select("Device_Id=" & devicerow("Device_Id"))(0)
            For Each registerrow As DataRow In ds.Tables("Register").Select("Registers_Id=" & regsrow("Registers_Id"))
                Dim name As String = CType(registerrow("Name"), String)
                Dim address As Object = registerrow("Address")
                Dim length = registerrow("Length")
                ' Type.GetType returns Nothing for a name it cannot resolve. GetTagType then falls
                ' through to Int for that register's tag.
                Dim regType = Type.GetType(CType(registerrow("Type"), String))
                Dim readinterval = registerrow("ReadInterval")
                ' The address is converted to UInt16, so a stored value outside 0–65535 throws an
                ' OverflowException.
                Dim mbReg As New ModbusRegister(name, CType(address, UInt16), regType)
                mbReg.ReadInterval = CType(readinterval, Integer)
                mbDevice.Registers.Add(mbReg)
            Next

            'Create List Items
            Dim lvi As New ListViewItem({CStr(devicerow("Name")), CStr(devicerow("Prefix")), CStr(devicerow("Port"))})
            lvi.Tag = mbDevice

            ' Each register update is pushed into the matching tag by OnRegisterValueUpdated.
            AddHandler mbDevice.RegisterUpdatedHandler, AddressOf OnRegisterValueUpdated

            ' Added to the shared list that CreateModbusTaggroup walks to build tag groups.
            AllBeltadorModDevices.Add(mbDevice)
        Next
    End Sub

    Private Sub CreateModbusTaggroup()
        For Each Device As ModbusDevice In AllBeltadorModDevices
            ' One group per device, keyed "MODBUS::" plus its Name. Each tag name is the device
            ' Prefix plus the register Name, which is the same pair OnRegisterValueUpdated uses to
            ' find it.
            Dim Taggroup As New Components.Tags.TagGroup(Device.Name, "MODBUS::" + Device.Name, -1, "")
            For Each Register In Device.Registers
                Taggroup.Tags.Add(New Components.Tags.Tag(Device.Prefix + Register.Name, Device.Name, "N/A", GetTagType(Register.DataType), -1))
            Next
            AllBeltadorTagList.TagGroups.Add(Taggroup)
        Next
    End Sub

    Private Sub OnRegisterValueUpdated(sender As Object, args As RegisterUpdatedArgs)
        ' Finds the tag by group name and prefixed register name, so it depends on the group
        ' already built by CreateModbusTaggroup with matching names.
        Dim t As Components.Tags.Tag = AllBeltadorTaglist.Tag(args.Parent.Name, args.Parent.Prefix + args.Register.Name)
        t.Value = args.Register.CachedValue
    End Sub

    ''' <summary>
    ''' Ascii and Lookup become Str, Float becomes Real and Integer becomes Int. Any other value
    ''' leaves rval at the enum's zero value.
    ''' </summary>
    Private Function GetTagTypeFromFlowmeterRegister(typein As FlowmeterRegisterResolver.RegisterType) As Components.Tags.Tag.Tag_Type
        Dim rval As Components.Tags.Tag.Tag_Type

        Select Case typein
            Case FlowmeterRegisterResolver.RegisterType.Ascii, FlowmeterRegisterResolver.RegisterType.Lookup
                rval = Components.Tags.Tag.Tag_Type.Str
            Case FlowmeterRegisterResolver.RegisterType.Float
                rval = Components.Tags.Tag.Tag_Type.Real
            Case FlowmeterRegisterResolver.RegisterType.Integer
                rval = Components.Tags.Tag.Tag_Type.Int
        End Select

        Return rval

    End Function

    ''' <summary>
    ''' Identity checks on exact types: String, Boolean, Single, UInt16 and UInt32 map as shown.
    ''' Everything else, including Int32, Double and Nothing, falls back to Int.
    ''' </summary>
    Private Function GetTagType(ByVal type As System.Type) As Components.Tags.Tag.Tag_Type
        If type Is GetType(String) Then
            Return Components.Tags.Tag.Tag_Type.Str
        ElseIf type Is GetType(Boolean) Then
            Return Components.Tags.Tag.Tag_Type.Bool
        ElseIf type Is GetType(Single) Then
            Return Components.Tags.Tag.Tag_Type.Real
        ElseIf type Is GetType(UInt16) Then
            Return Components.Tags.Tag.Tag_Type.Int
        ElseIf type Is GetType(UInt32) Then
            Return Components.Tags.Tag.Tag_Type.LInt
        Else
            Return Components.Tags.Tag.Tag_Type.Int
        End If
    End Function

    Private Sub LoadManualOperations()
        AllBeltadorManualOperations = New SequenceCollection
        Dim ds As New DataSet
        ' Besides the nested layout, the schema declares a unique constraint on OPERATION Name
        ' across all sequences. A file holding two operations with the same name makes ReadXml
        ' throw, and no handler here catches it.
        ds.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""SEQUENCEOFOPERATIONS"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""SEQUENCE"">          <xs:complexType>            <xs:sequence>              <xs:element minOccurs=""0"" name=""Name"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""EntryPoint"" type=""xs:string"" />              <xs:element name=""OPERATION"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""Type"" type=""xs:int"" />                    <xs:element name=""Display"" type=""xs:string"" />                    <xs:element name=""TriggerType"" type=""xs:int"" />                    <xs:element name=""Trigger"" type=""xs:string"" />                    <xs:element name=""TriggerValue"" type=""xs:string"" />                    <xs:element name=""SpecificScreen"" type=""xs:string"" default="""" />                    <xs:element minOccurs=""0"" name=""Table"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""ReadTag"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""ReadTagGroup"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""WriteTag"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element name=""WriteTagGroup"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element maxOccurs=""unbounded"" name=""OperationField"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""Display"" type=""xs:string"" />                          <xs:element name=""DataType"" type=""xs:string"" />                          <xs:element name=""LookupList"" type=""xs:string"" />                          <xs:element name=""Required"" type=""xs:boolean"" />                          <xs:element name=""Direction"" type=""xs:int"" />                          <xs:element name=""Source"" type=""xs:string"" />                          <xs:element name=""Destination"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""SpawnOperation"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Name"" type=""xs:string"" />                          <xs:element name=""TriggerType"" type=""xs:string"" />                          <xs:element name=""Trigger"" type=""xs:string"" />                          <xs:element name=""TriggerValue"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                    <xs:element minOccurs=""0"" name=""Prompt"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""Display"" type=""xs:string"" />                          <xs:element name=""PromptType"" type=""xs:int"" />                          <xs:element name=""Field"">                            <xs:complexType>                              <xs:sequence>                                <xs:element name=""Name"" type=""xs:string"" />                                <xs:element name=""Display"" type=""xs:string"" />                                <xs:element name=""DataType"" type=""xs:string"" />                                <xs:element name=""Required"" type=""xs:boolean"" />                              </xs:sequence>                            </xs:complexType>                          </xs:element>                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//OPERATION"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>"))

        ' Unlike the flowmeter file, a missing file is not created. The dataset stays empty, no
        ' sequences load, and the trigger timer still starts.
        If IO.File.Exists([Global].Configuration.ConfigurationDataPath + "ManualOperation.xml") Then
            ds.ReadXml([Global].Configuration.ConfigurationDataPath + "ManualOperation.xml")
        End If

        AllBeltadorManualOperations = New SequenceCollection

        For i As Integer = 0 To ds.Tables("SEQUENCE").Rows.Count - 1
            ' AllBeltadorManualOperations(i) relies on the new collection appending each sequence
            ' at index i.
            AllBeltadorManualOperations.Add(New Sequence(ds.Tables("SEQUENCE").Rows(i)))

            For Each op As Operation In AllBeltadorManualOperations(i).Operations
                ' The handler logs each required field an operation did not receive. The sender is
                ' cast to Operation to name it in the log.
                AddHandler op.RequiredFieldNotSupplied, Sub(ByVal sender As Object, ByVal F As OperationField)
                                                            AllBeltadorLog.AddLogItem("Required Manual Operation Field '" & F.Name & "' in operation '" & CType(sender, Operation).Name & "' was not supplied.", DataservEvents.ManualOperationFailed, LogLevel.Info)
                                                        End Sub
            Next
        Next

        ' A new timer is created on each call. Its 300 ms Elapsed events run
        ' CheckManualOperationTriggers on pool threads, and the handler is attached before Start
        ' so no tick is missed.
        BeltadorManualOperationTimer = New Timers.Timer
        BeltadorManualOperationTimer.Interval = 300
        AddHandler BeltadorManualOperationTimer.Elapsed, AddressOf CheckManualOperationTriggers
        BeltadorManualOperationTimer.Start()


    End Sub

End Module
