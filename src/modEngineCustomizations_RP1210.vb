#Region "References"

Imports DataservCustomizations
Imports DataservCustomizations.RP1210_DPA_5
Imports AlveZa.Components
Imports AlveZa.Components.Tags
Imports AlveZa.[Global]
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Timers
Imports TcpComm
Imports ThreadComm
Imports DataservPLC

#End Region

Partial Public Module modEngineCustomizations_RP1210

	Private CAN_RP1210 As RP1210_Class = Nothing

	Private CAN_J1939_CLIENTID As Short = Short.MinValue
	Private CAN_J1939_CLIENTID_LastGood As Short = Short.MinValue
	Private CAN_J1939_TOOL_IDS As New List(Of Byte)
	Private CAN_RP1210_DLL_Path As String = "DGDPA5MA.dll"
	Private CAN_RP1210_PLC_ComErrorTag As String = ""
	Private CAN_RP1210_WipeTag As String = ""
	Private CAN_RP1210_WipeValueTag As String = ""
	Private _PreviousWipeTagValue As Object
	Private CAN_RP1210_LastMessageValue As Object = Nothing
	Private CAN_RP1210_WasEnabled As Boolean = False
	Private CAN_RP1210_LastSendTime As DateTime = DateTime.MinValue
	Private CAN_RP1210_LastConnectTime As DateTime = DateTime.MinValue
	Private CAN_RP1210_LastDisconnectTime As DateTime = DateTime.MinValue
	''' <summary>
	''' Milliseconds, overridable by CustomData field 10.
	''' </summary>
	Private CAN_RP1210_ReconnectTimeDelay = 10000
	Private CAN_RP1210_ExtensiveLogging As Boolean = False
	Private CAN_RP1210_PLCType As String = "LOGIX"
	Private CAN_RP1210_ResultTaggroup As String = "RP1210"
	Public CAN_RP1210_InfoTaggroup As String = "RP1210_INFO"
	''' <summary>
	''' These names are built once, when the module starts, from the default info taggroup. Later
	''' changes to CAN_RP1210_InfoTaggroup do not reach them.
	''' </summary>
	Private CAN_INFO_VersionTagFullName = String.Format("TAGGROUP::{0}::TAG::Version", CAN_RP1210_InfoTaggroup)
	Private CAN_INFO_DetailVersionTagFullName = String.Format("TAGGROUP::{0}::TAG::DetailVersion", CAN_RP1210_InfoTaggroup)
	Private CAN_INFO_HardwareTagFullName = String.Format("TAGGROUP::{0}::TAG::Hardware", CAN_RP1210_InfoTaggroup)

	Private CAN_RP1210_DebugLoging As Boolean = False
	Private _CloseRequestedLock As New Object
	Private CAN_RP1210_CloseRequested As Boolean = False
	Private CAN_RP1210_IsClosed As Boolean = False

	Private _OpenCancelSource As New CancellationTokenSource
	Private _LastRP1210DeviceCode As String = ""

	Private _MessageLock As New Object
	Private RP1210_Messages As New ObservableCollection(Of RP1210_Message)
	Private _LastResponseTime As New Concurrent.ConcurrentDictionary(Of Int32, DateTime)
	Private _LastRxMessage As New Concurrent.ConcurrentDictionary(Of Integer, String)
	Private _LastTxMessage As New Concurrent.ConcurrentDictionary(Of Integer, String)
	Private _OpenTimeOut As Integer = 5000
	Private _WipeOnTimeout As Boolean = False
	Private _hasWiped As Boolean = False
	Private _InRead As Boolean = False
	Private InWrite As Boolean = False
	Private _setBaud As New Concurrent.ConcurrentDictionary(Of Integer, String)
	Private _LastBaudChange As New Concurrent.ConcurrentDictionary(Of Integer, DateTime)

	Private _nChannelNum As Integer = 1

	Private _EB00_Lock As New Object
	Private _EB00_Message As New Dictionary(Of Byte, List(Of Byte))
	Private _LastGalvezaFirmwareRequestTime As DateTime = DateTime.MinValue
	Private _CMTP_ActiveControl As Nullable(Of RP1210_Class.sJ1939Message)
	Private _CMTP_ActiveSID As Byte
	Private _CMTP_Lock As New Object
	Private _CMTP_Messages As New Dictionary(Of Long, Dictionary(Of Byte, List(Of Byte)))

	Private _MultiPacket_Lock As New Object
	Private _MultiPacket_Messages As New Dictionary(Of Long, J1939MultiPacket)

	Private _FastPacketSID As New Dictionary(Of Integer, Dictionary(Of Long, Byte))
	Private _ConnectionType As String = "RP1210"

	Private _defaultBaud As String = "Auto"

	Private _ChannelMap As New Dictionary(Of Integer, Integer)

	Private _CleanupLock As New Object
	Private _InitilizeLock As New Object
	Private _USBProtocol As String = "J1939"


	Private _LastExecuteTime_Monitor As DateTime = DateTime.MinValue
	Private _ExecuteLock_Monitor As New Object
	Private _LastExecuteTime_ReadMonitor As DateTime = DateTime.MinValue
	Private _ExecuteLock_ReadMonitor As New Object
	Private _LastBaudChangeCloseRequestTime As DateTime = DateTime.MinValue

	Private _LastBeginMonitorTime As DateTime = DateTime.MinValue

	Public Sub OpenRP1210TestForm()

		If CustomizationHandler.GetInstance.IsEnabled("RP1210_DPA_5") Then
			Dim customization = CustomizationHandler.GetInstance.GetCustomization("RP1210_DPA_5")

			' Always throws while the customization is enabled.
			Throw New NotImplementedException("RP1210 Test Form Is Not Implemented")

		Else
			MessageBox.Show("Cannot Open RP1210 Test Form, Customization Is Not Enabled.")
		End If
	End Sub

	Public ReadOnly Property WasCloseRequested As Boolean
		Get
			Return CAN_RP1210_IsClosed
		End Get
	End Property
	Public ReadOnly Property IsRP1210Alive As Boolean
		Get
			Return (CAN_RP1210 IsNot Nothing)
		End Get
	End Property

	Public ReadOnly Property RP1210_DebugLogging As Boolean
		Get
			Return CAN_RP1210_DebugLoging
		End Get
	End Property

	Public Property Open As Boolean = False
	Public Sub BeginRP1210Monitoring()

		Try
			If CustomizationHandler.GetInstance.IsEnabled("RP1210-TagControlledConnect") Then
				Try
					Dim tagexpression As String = CustomizationHandler.GetInstance.GetCustomization("RP1210-TagControlledConnect").CustomData
					Dim control = RegularExpression.Parse(tagexpression, Nothing)
					' Start-up continues only when the expression gives True, either as a Tag
					' whose Value parses as True or as a plain value that does. If parsing throws,
					' both catches swallow it and start-up carries on as if connecting were
					' allowed.
					If Not (TypeOf control Is Tag AndAlso Boolean.Parse(control.Value).Equals(True)) AndAlso Not (TypeOf control IsNot Tag AndAlso Boolean.Parse(control).Equals(True)) Then
						If CAN_RP1210_DebugLoging Then
							AllBeltadorLog.AddLogItem($"RP1210 - Controlled Connect 'False' from '{tagexpression}'",
													  LogItem.DataservEvents.CustomizationCheckpoint,
													  LogLevel.Info)
						End If
						Exit Sub
					Else
						If CAN_RP1210_DebugLoging Then
							AllBeltadorLog.AddLogItem($"RP1210 - Controlled Connect 'True' from '{tagexpression}'",
													  LogItem.DataservEvents.CustomizationCheckpoint,
													  LogLevel.Info)
						End If
					End If
				Catch ex As Exception
				End Try
			End If
		Catch ex As Exception
		End Try

		' Calls within 1000 ms of the last accepted start are ignored. The timestamp is taken only
		' after both checks pass.
		If (DateTime.Now - _LastBeginMonitorTime).TotalMilliseconds < 1000 Then
			Exit Sub
		End If
		If CAN_RP1210 IsNot Nothing AndAlso CAN_RP1210_DebugLoging Then
			Exit Sub
		End If
		_LastBeginMonitorTime = DateTime.Now

		CAN_RP1210_IsClosed = False
		SyncLock _MessageLock
			RP1210_Messages.Clear()
		End SyncLock

		AllBeltadorLog.AddLogItem("Enabling RP1210 Monitoring.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)

		Dim customization As CustomizationItem = Nothing
		If CustomizationHandler.GetInstance.IsEnabled("RP1210_DPA_5") Then
			customization = CustomizationHandler.GetInstance.GetCustomization("RP1210_DPA_5")
			' Only RP1210_DPA_5 turns wipe-on-timeout on. The IXDABEX customization leaves it as
			' it was.
			_WipeOnTimeout = True
		ElseIf CustomizationHandler.GetInstance.IsEnabled("IXDABEX_RP1210_DPA_5") Then
			customization = CustomizationHandler.GetInstance.GetCustomization("IXDABEX_RP1210_DPA_5")
		End If

		Dim customDataItems() As String = customization.CustomData.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)

		' CustomData holds pipe-separated fields: DLL path, tool IDs, PLC com error tag, result
		' taggroup, wipe tag, wipe value tag and debug flag. Fields 8 to 10 are optional: channel
		' number, default baud, and reconnect delay in ms. RemoveEmptyEntries drops empty fields,
		' so an empty field shifts every later one down by one place.
		If customDataItems.Length < 7 Then
			AllBeltadorLog.AddLogItem("Customization RP1210 is Not fully defined", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
			Exit Sub
		End If


		CAN_RP1210_DLL_Path = customDataItems(0)
		Dim uList = customDataItems(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
		For Each item In uList
			Try
				' Tool IDs are hex, so "F9" gives 249. An ID that won't convert is logged and
				' skipped, and the rest are still added.
				CAN_J1939_TOOL_IDS.Add(Convert.ToByte(item, 16))
			Catch ex As Exception
				AllBeltadorLog.AddLogItem($"RP1210 - Tool ID '{item}' is Invalid.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
			End Try
		Next
		CAN_RP1210_PLC_ComErrorTag = customDataItems(2)

		CAN_RP1210_ResultTaggroup = customDataItems(3)
		CAN_RP1210_WipeTag = customDataItems(4)
		CAN_RP1210_WipeValueTag = customDataItems(5)
		CAN_RP1210_DebugLoging = customDataItems(6).ToUpper.Equals("TRUE")
		' If an optional field won't convert, the earlier value stays (channel 1, reconnect delay
		' 10000).
		If customDataItems.Length >= 8 Then
			Try
				_nChannelNum = Convert.ToInt32(customDataItems(7))
			Catch ex As Exception

			End Try
		End If
		If customDataItems.Length >= 9 Then
			Try
				_defaultBaud = customDataItems(8)
			Catch ex As Exception

			End Try
		End If
		If customDataItems.Length >= 10 Then
			Try
				CAN_RP1210_ReconnectTimeDelay = Convert.ToInt32(customDataItems(9))
			Catch ex As Exception

			End Try
		End If

		' Gateway form is "PCAN-GATEWAY-SOCKET(host:port,host:port)". Any other path is treated as
		' an RP1210 DLL.
		If CAN_RP1210_DLL_Path.StartsWith("PCAN-GATEWAY-SOCKET") Then
			_ConnectionType = "PCAN-GATEWAY-SOCKET"
		End If

		LoadMessages()
		InitializeTags()
		InitializeMessageTags()
		InitializeRP1210()

		Select Case _ConnectionType
			Case "RP1210"
				' In RP1210 mode the map holds a single entry, 0→1. The check lets a repeated
				' start run without a duplicate-key error from Add.
				If Not _ChannelMap.Contains(New KeyValuePair(Of Integer, Integer)(0, 1)) Then
					_ChannelMap.Add(0, 1)
				End If
				If CAN_RP1210_Send_Timer Is Nothing Then CAN_RP1210_Send_Timer = New System.Timers.Timer(250)
				AddHandler CAN_RP1210_Send_Timer.Elapsed, AddressOf CAN_RP1210_MonitorLoop
				CAN_RP1210_Send_Timer.Start()
				If CAN_RP1210_Read_Timer Is Nothing Then CAN_RP1210_Read_Timer = New System.Timers.Timer(250)
				AddHandler CAN_RP1210_Read_Timer.Elapsed, AddressOf CAN_RP1210_Read_MonitorLoop
				CAN_RP1210_Read_Timer.Start()
			Case "PCAN-GATEWAY-SOCKET"
				Dim showValue As String = CAN_RP1210_DLL_Path.Replace("PCAN-GATEWAY-SOCKET(", "").Replace(")", "")
				Dim allChannelStringList() = showValue.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
				Dim channelMapList As New List(Of KeyValuePair(Of String, Integer))
				Dim channel As Integer = 1
				' Ports map to channels 1, 2, ... in list order, so ports 4000 and 4001 give
				' {4000→1, 4001→2}. A malformed entry or a repeated port throws before the counter
				' moves on, so it is skipped without using up a channel number.
				For Each item In allChannelStringList
					Try
						Dim vals = item.Split({":"c}, StringSplitOptions.RemoveEmptyEntries)
						Dim ipaddress = vals(0)
						Dim port = vals(1)
						Dim portValue = Convert.ToInt32(port)
						_ChannelMap.Add(portValue, channel)
						channelMapList.Add(New KeyValuePair(Of String, Integer)(ipaddress, portValue))
						channel += 1
					Catch ex As Exception

					End Try
				Next

				InitializePCANGATEWAYSOCKET(channelMapList.ToArray)

		End Select

		' This runs after the channel map is filled, because the per-channel state below is keyed
		' by the map's values, not its keys.
		DefaultsAfterChannelMap()

		InitializeInfoMonitor()

	End Sub
	Private Sub DefaultsAfterChannelMap()
		For Each channelMap As KeyValuePair(Of Integer, Integer) In _ChannelMap
			Dim dpaChannelNum = channelMap.Value
			' Each start clears the last Tx/Rx text and the response time for every mapped
			' channel.
			_LastTxMessage.AddOrUpdate(dpaChannelNum, "", Function(oldkey As Integer, oldvalue As String) As String
																	Return ""
																  End Function)
			_LastRxMessage.AddOrUpdate(dpaChannelNum, "", Function(oldkey As Integer, oldvalue As String) As String
																	Return ""
																  End Function)
			_LastResponseTime.AddOrUpdate(dpaChannelNum, DateTime.MinValue, Function(oldkey As Integer, oldvalue As DateTime) As DateTime
																				Return DateTime.MinValue
																			  End Function)
			' When RP1210-OnlyAutoBaud is enabled it overrides every configured default and forces
			' "Auto".
			If CustomizationHandler.GetInstance.IsEnabled("RP1210-OnlyAutoBaud") Then
				_setBaud.AddOrUpdate(dpaChannelNum, "Auto", Function(oldkey As Integer, oldvalue As String) As String
																Return "Auto"
															  End Function)
			ElseIf _defaultBaud.ToUpper.StartsWith("UNIT") AndAlso _defaultBaud.Contains("-") Then
				Dim unditBaudValue = "Auto"
				Try
					Dim baudExpression = _defaultBaud.Split({"-"c}, StringSplitOptions.RemoveEmptyEntries)(1)
					unditBaudValue = RegularExpression.Parse(baudExpression, Nothing)
					If String.IsNullOrEmpty(unditBaudValue) Then
						unditBaudValue = "Auto"
					End If
				Catch ex As Exception

				End Try
				_setBaud.AddOrUpdate(dpaChannelNum, unditBaudValue, Function(oldkey As Integer, oldvalue As String) As String
																		Return unditBaudValue
																	  End Function)
			ElseIf _defaultBaud.ToUpper.StartsWith("UNIT") Then
				Dim baudExpression = "RUNNINGCIRCUIT::RunTest_Circuit::ACTIVERECIPETABLEVALUE::ProgramDownload_Password_Baudrate"
				Dim unditBaudValue = "Auto"
				Try
					unditBaudValue = RegularExpression.Parse(baudExpression, Nothing)
					If String.IsNullOrEmpty(unditBaudValue) Then
						unditBaudValue = "Auto"
					End If
				Catch ex As Exception

				End Try
				_setBaud.AddOrUpdate(dpaChannelNum, unditBaudValue, Function(oldkey As Integer, oldvalue As String) As String
																		Return unditBaudValue
																	  End Function)
			Else
				' Otherwise each start flips a channel between 250000 and 500000, and replaces a
				' previous "Auto" with the configured default. Any other stored rate is kept as it
				' was.
				Dim lastOneUsed As String = _setBaud(dpaChannelNum)
				If lastOneUsed.Equals("Auto") Then
					Dim defBaud As String = _defaultBaud
					_setBaud.AddOrUpdate(dpaChannelNum, defBaud, Function(oldkey As Integer, oldvalue As String) As String
																		Return defBaud
																	  End Function)

				ElseIf lastOneUsed.Equals("250000") Then
					_setBaud.AddOrUpdate(dpaChannelNum, "500000", Function(oldkey As Integer, oldvalue As String) As String
																	Return "500000"
																  End Function)

				ElseIf lastOneUsed.Equals("500000") Then
					_setBaud.AddOrUpdate(dpaChannelNum, "250000", Function(oldkey As Integer, oldvalue As String) As String
																	Return "250000"
																  End Function)
				End If
			End If
			' MinValue makes the time since the last baud change as large as possible.
			_LastBaudChange.AddOrUpdate(dpaChannelNum, DateTime.MinValue, Function(oldkey As Integer, oldvalue As DateTime) As DateTime
																			  Return DateTime.MinValue
																		  End Function)
		Next
	End Sub
	''' <summary>
	''' If the XML file or either required table is missing, no messages load and no error is
	''' raised.
	''' </summary>
	Private Sub LoadMessages()
		Dim xmlPath As String = Path.Combine(Configuration.ConfigurationDataPath, "Customization-RP1210Messages.xml")
		If File.Exists(xmlPath) Then
			Dim _customDataSet As New DataSet
			_customDataSet.ReadXml(xmlPath)

			If _customDataSet.Tables.Contains("RP1210Message") AndAlso _customDataSet.Tables.Contains("RP1210_Data") Then
				Dim MessageDataTable As DataTable = _customDataSet.Tables.Item("RP1210Message")
				For Each myRow In MessageDataTable.Rows
					Dim ID As Integer = myRow("RP1210Message_Id")
					Dim filteredRows() As DataRow
					' Only level-1 data rows that belong to this message are passed on.
					filteredRows = (From drow In _customDataSet.Tables.Item("RP1210_Data").Rows
						Where CType(drow, DataRow)("RP1210Message_Id") = ID AndAlso CType(drow, DataRow)("Level") = 1
									Select CType(drow, DataRow)).ToArray

					Dim filteredRows2() As DataRow = Nothing
					Dim allFilters() As DataRow = Nothing
					Dim filterList As New List(Of DataRow)

					' Without a filter table filteredRows2 stays Nothing. The values of all
					' level-1 filters for the message go into one flat list.
					If _customDataSet.Tables.Contains("RP1210_Filter") Then
						filteredRows2 = (From drow In _customDataSet.Tables.Item("RP1210_Filter").Rows
										 Where CType(drow, DataRow)("RP1210Message_Id") = ID AndAlso CType(drow, DataRow)("Level") = 1
										Select CType(drow, DataRow)).ToArray
						If _customDataSet.Tables.Contains("RP1210_Filter_Values") Then
							For Each filterRow In filteredRows2
								Dim filterId = Convert.ToInt32(filterRow("RP1210_Filter_Id"))
								allFilters = (From drow In _customDataSet.Tables.Item("RP1210_Filter_Values").Rows
											Where CType(drow, DataRow)("RP1210_Filter_Id") = filterId
											Select CType(drow, DataRow)).ToArray
								filterList.AddRange(allFilters)
							Next
						End If
					End If
					Dim newMessage As New RP1210_Message(myRow, filteredRows, filteredRows2, filterList.ToArray)
					SyncLock _MessageLock
						RP1210_Messages.Add(newMessage)
					End SyncLock
				Next
			End If
		End If
	End Sub

End Module
