' Connects the program to a J1939 CAN network, either through an RP1210 adapter library or through
' gateway sockets, and publishes connection diagnostics as tags. BeginRP1210Monitoring reads the
' pipe-separated customization data, loads message definitions from XML and builds _ChannelMap. It
' then seeds the per-channel dictionaries and, in RP1210 mode, starts two 250 ms timers.
' OpenJ1939Connection connects a client, claims the tool addresses and sets all filters to pass.
' CloseRequested stops the timers and retries CleanupRP1210 in the background until the client
' disconnects. _CloseRequestedLock makes open and close take turns, and the per-channel
' dictionaries are keyed by the channel numbers stored as _ChannelMap values.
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
Imports System.Text
Imports System.Runtime.ExceptionServices
Imports System.Timers
Imports TcpComm
Imports ThreadComm
Imports DataservPLC

#End Region

Partial Public Module modEngineCustomizations_RP1210

	''' <summary>
	''' Wrapper around the loaded adapter library. It is Nothing until InitializeRP1210 creates it,
	''' and CleanupRP1210 sets it back to Nothing after freeing the library.
	''' </summary>
	Private CAN_RP1210 As RP1210_Class = Nothing

	''' <summary>
	''' Short.MinValue marks "no client connected". CleanupRP1210 restores it after a successful
	''' disconnect.
	''' </summary>
	Private CAN_J1939_CLIENTID As Short = Short.MinValue
	''' <summary>
	''' Last ID that passed the 0..127 range check in OpenJ1939Connection. CleanupRP1210 tries this
	''' ID when disconnecting the current ID fails.
	''' </summary>
	Private CAN_J1939_CLIENTID_LastGood As Short = Short.MinValue
	''' <summary>
	''' Addresses to claim on connect, parsed as hex from the second custom-data field. For example,
	''' "F9,FA" adds 249 and 250.
	''' </summary>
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
	''' Untyped, so it holds an Object boxing an Integer. It is the number of milliseconds after the
	''' last disconnect during which CleanupRP1210 does nothing. The optional tenth custom-data
	''' field replaces it.
	''' </summary>
	Private CAN_RP1210_ReconnectTimeDelay = 10000
	Private CAN_RP1210_ExtensiveLogging As Boolean = False
	Private CAN_RP1210_PLCType As String = "LOGIX"
	Private CAN_RP1210_ResultTaggroup As String = "RP1210"
	Public CAN_RP1210_InfoTaggroup As String = "RP1210_INFO"
	''' <summary>
	''' These three full tag names are built once, from the value the info group has when the module
	''' is initialised. Assigning CAN_RP1210_InfoTaggroup later does not change them.
	''' </summary>
	Private CAN_INFO_VersionTagFullName = String.Format("TAGGROUP::{0}::TAG::Version", CAN_RP1210_InfoTaggroup)
	Private CAN_INFO_DetailVersionTagFullName = String.Format("TAGGROUP::{0}::TAG::DetailVersion", CAN_RP1210_InfoTaggroup)
	Private CAN_INFO_HardwareTagFullName = String.Format("TAGGROUP::{0}::TAG::Hardware", CAN_RP1210_InfoTaggroup)

	Private CAN_RP1210_DebugLoging As Boolean = False
	Private _CloseRequestedLock As New Object
	''' <summary>
	''' Set inside CloseRequested's lock and cleared just after the cleanup task is queued. An
	''' OpenJ1939Connection that takes the lock in that window skips connecting.
	''' </summary>
	Private CAN_RP1210_CloseRequested As Boolean = False
	''' <summary>
	''' True after CloseRequested has run. It lets BeginRP1210Monitoring start again and keeps the
	''' background cleanup loop going.
	''' </summary>
	Private CAN_RP1210_IsClosed As Boolean = False

	''' <summary>
	''' CloseRequested cancels this source and replaces it with a new one, so anything started after
	''' the close gets an uncancelled token.
	''' </summary>
	Private _OpenCancelSource As New CancellationTokenSource
	Private _LastRP1210DeviceCode As String = ""

	Private _MessageLock As New Object
	Private RP1210_Messages As New ObservableCollection(Of RP1210_Message)
	''' <summary>
	''' Keyed by channel number, the value side of _ChannelMap. DefaultsAfterChannelMap resets each
	''' entry to DateTime.MinValue, so a channel that has never answered shows a huge elapsed time.
	''' </summary>
	Private _LastResponseTime As New Concurrent.ConcurrentDictionary(Of Int32, DateTime)
	Private _LastRxMessage As New Concurrent.ConcurrentDictionary(Of Integer, String)
	Private _LastTxMessage As New Concurrent.ConcurrentDictionary(Of Integer, String)
	''' <summary>
	''' Milliseconds. It serves both as the receive-silence threshold for ForceWipe in
	''' UpdateInfoGroup and as the longest time CloseRequested waits for _InRead and InWrite to
	''' clear.
	''' </summary>
	Private _OpenTimeOut As Integer = 5000
	Private _WipeOnTimeout As Boolean = False
	Private _hasWiped As Boolean = False
	Private _InRead As Boolean = False
	Private InWrite As Boolean = False
	''' <summary>
	''' Baud per channel, either "Auto" or a rate string such as "250000". CloseRequested does not
	''' clear it, so the value survives a restart and DefaultsAfterChannelMap can alternate between
	''' rates.
	''' </summary>
	Private _setBaud As New Concurrent.ConcurrentDictionary(Of Integer, String)
	Private _LastBaudChange As New Concurrent.ConcurrentDictionary(Of Integer, DateTime)

	''' <summary>
	''' Channel used in the connect string and for the baud lookup in OpenJ1939Connection. The
	''' optional eighth custom-data field replaces it.
	''' </summary>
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

	''' <summary>
	''' Maps a key to a channel number. In RP1210 mode the single entry is 0 -&gt; 1. In
	''' gateway-socket mode each port maps to 1, 2, ... in the order the ports are listed.
	''' </summary>
	Private _ChannelMap As New Dictionary(Of Integer, Integer)

	Private _CleanupLock As New Object
	Private _InitilizeLock As New Object
	Private _USBProtocol As String = "J1939"


	Private _LastExecuteTime_Monitor As DateTime = DateTime.MinValue
	Private _ExecuteLock_Monitor As New Object
	Private _LastExecuteTime_ReadMonitor As DateTime = DateTime.MinValue
	Private _ExecuteLock_ReadMonitor As New Object
	Private _LastBaudChangeCloseRequestTime As DateTime = DateTime.MinValue

	''' <summary>
	''' Debounce stamp for BeginRP1210Monitoring. A second call within 1000 ms of the last accepted
	''' start returns at once.
	''' </summary>
	Private _LastBeginMonitorTime As DateTime = DateTime.MinValue

	Public Sub OpenRP1210TestForm()

		If CustomizationHandler.GetInstance.IsEnabled("RP1210_DPA_5") Then
			Dim customization = CustomizationHandler.GetInstance.GetCustomization("RP1210_DPA_5")

			Throw New NotImplementedException("RP1210 Test Form Is Not Implemented")

		Else
			MessageBox.Show("Cannot Open RP1210 Test Form, Customization Is Not Enabled.")
		End If
	End Sub

	Public ReadOnly Property WasCloseRequested As Boolean
		Get
			Return CAN_RP1210_CloseRequested
		End Get
	End Property
	''' <summary>
	''' Stays True whenever the library wrapper exists, including after a failed disconnect.
	''' CleanupRP1210 frees the wrapper only once CAN_RP1210_WasEnabled is False.
	''' </summary>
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

	''' <summary>
	''' Cleared by CloseRequested. In RP1210 mode a False value lets UpdateInfoGroup call ForceWipe
	''' on timeout even when _WipeOnTimeout is off.
	''' </summary>
	Public Property Open As Boolean = False
	Public Sub BeginRP1210Monitoring()

		Try
			' Optional gate: the custom data is an expression, and monitoring starts only if it
			' evaluates to True, either as a Tag's Value or as the parsed result itself. A value
			' of "False" exits here. A value Boolean.Parse rejects, such as "1", throws, and the
			' empty Catch lets the start continue.
			If CustomizationHandler.GetInstance.IsEnabled("RP1210-TagControlledConnect") Then
				Try
					Dim tagexpression As String = CustomizationHandler.GetInstance.GetCustomization("RP1210-TagControlledConnect").CustomData
					Dim control = RegularExpression.Parse(tagexpression, Nothing)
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

		' The gate above runs, and may log, on every call. The 1000 ms debounce and the
		' already-running check come after it.
		If (DateTime.Now - _LastBeginMonitorTime).TotalMilliseconds < 1000 Then
			Exit Sub
		End If
		' A live wrapper that has not been closed means monitoring is already running. After
		' CloseRequested, IsClosed is True and a new start is allowed.
		If CAN_RP1210 IsNot Nothing AndAlso Not CAN_RP1210_IsClosed Then
			Exit Sub
		End If
		_LastBeginMonitorTime = DateTime.Now

		' Clearing IsClosed also ends the background cleanup loop started by CloseRequested, whose
		' While condition requires IsClosed.
		CAN_RP1210_IsClosed = False
		SyncLock _MessageLock
			' Emptied before LoadMessages adds definitions again, so a restart does not hold each
			' message twice.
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

		' Expected layout is DLL path | hex tool IDs | PLC com-error tag | result tag group | wipe
		' tag | wipe value tag | debug flag. The optional fields are channel number, default baud
		' and reconnect delay. Fewer than seven non-empty fields aborts the start, because
		' RemoveEmptyEntries drops blank fields.
		Dim customDataItems() As String = customization.CustomData.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)

		If customDataItems.Length < 7 Then
			AllBeltadorLog.AddLogItem("Customization RP1210 is Not fully defined", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
			Exit Sub
		End If


		CAN_RP1210_DLL_Path = customDataItems(0)
		Dim uList = customDataItems(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
		For Each item In uList
			Try
				' An ID that is not valid hex, or is above FF, is logged and skipped. The
				' remaining IDs are still added.
				CAN_J1939_TOOL_IDS.Add(Convert.ToByte(item, 16))
			Catch ex As Exception
				AllBeltadorLog.AddLogItem($"RP1210 - Tool ID '{item}' is Invalid.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
			End Try
		Next
		CAN_RP1210_PLC_ComErrorTag = customDataItems(2)

		CAN_RP1210_ResultTaggroup = customDataItems(3)
		CAN_RP1210_WipeTag = customDataItems(4)
		CAN_RP1210_WipeValueTag = customDataItems(5)
		' Case-insensitive: "true", "True" and "TRUE" all turn debug logging on, and anything else
		' turns it off.
		CAN_RP1210_DebugLoging = customDataItems(6).ToUpper.Equals("TRUE")
		If customDataItems.Length >= 8 Then
			Try
				' A non-numeric channel field is ignored, leaving the previous value, which is 1
				' by default.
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

		' A DLL path starting with this prefix switches the whole start to gateway-socket mode.
		' The rest of the path then lists the sockets.
		If CAN_RP1210_DLL_Path.StartsWith("PCAN-GATEWAY-SOCKET") Then
			_ConnectionType = "PCAN-GATEWAY-SOCKET"
		End If

		' Order matters: the tags and the library exist before the channel map is built, and
		' DefaultsAfterChannelMap needs the finished map.
		LoadMessages()
		InitializeTags()
		InitializeMessageTags()
		InitializeRP1210()

		Select Case _ConnectionType
			Case "RP1210"
				' RP1210 mode uses one logical channel, 1. The Contains check keeps Add from
				' throwing when the map already holds 0 -> 1.
				If Not _ChannelMap.Contains(New KeyValuePair(Of Integer, Integer)(0, 1)) Then
					_ChannelMap.Add(0, 1)
				End If
				' CloseRequested disposes both timers and sets them to Nothing, so each start
				' after a close creates fresh timers before attaching the handlers.
				If CAN_RP1210_Send_Timer Is Nothing Then CAN_RP1210_Send_Timer = New System.Timers.Timer(250)
				AddHandler CAN_RP1210_Send_Timer.Elapsed, AddressOf CAN_RP1210_MonitorLoop
				CAN_RP1210_Send_Timer.Start()
				If CAN_RP1210_Read_Timer Is Nothing Then CAN_RP1210_Read_Timer = New System.Timers.Timer(250)
				AddHandler CAN_RP1210_Read_Timer.Elapsed, AddressOf CAN_RP1210_Read_MonitorLoop
				CAN_RP1210_Read_Timer.Start()
			Case "PCAN-GATEWAY-SOCKET"
				' Strips the prefix and parentheses, leaving "host:port,host:port". For example,
				' ports 5001 and 5002 give _ChannelMap {5001->1, 5002->2}.
				Dim showValue As String = CAN_RP1210_DLL_Path.Replace("PCAN-GATEWAY-SOCKET(", "").Replace(")", "")
				Dim allChannelStringList() = showValue.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
				Dim channelMapList As New List(Of KeyValuePair(Of String, Integer))
				Dim channel As Integer = 1
				_ChannelMap.Clear()
				For Each item In allChannelStringList
					Try
						Dim vals = item.Split({":"c}, StringSplitOptions.RemoveEmptyEntries)
						Dim ipaddress = vals(0)
						Dim port = vals(1)
						Dim portValue = Convert.ToInt32(port)
						' The channel number advances only after a successful Add. A malformed
						' entry, or a port already in the map, throws, is skipped and does not use
						' up a channel number.
						_ChannelMap.Add(portValue, channel)
						channelMapList.Add(New KeyValuePair(Of String, Integer)(ipaddress, portValue))
						channel += 1
					Catch ex As Exception

					End Try
				Next

				' Passes (host, port) pairs in the same order as their channel numbers.
				InitializePCANGATEWAYSOCKET(channelMapList.ToArray)

		End Select

		' Must follow the channel map setup, because it seeds per-channel state only for the
		' channels the map contains.
		DefaultsAfterChannelMap()

		InitializeInfoMonitor()

	End Sub
	''' <summary>
	''' For each mapped channel, clears the last Tx and Rx text, resets the response and baud-change
	''' times to DateTime.MinValue, and picks the baud to use. Precedence: the RP1210-OnlyAutoBaud
	''' customization forces "Auto". Next, a default of "UNIT-expr" takes the baud from that
	''' expression. Next, a bare "UNIT" default uses a fixed recipe expression. Otherwise the stored
	''' rate alternates.
	''' </summary>
	Private Sub DefaultsAfterChannelMap()
		For Each channelMap As KeyValuePair(Of Integer, Integer) In _ChannelMap
			Dim dpaChannelNum = channelMap.Value
			_LastTxMessage.AddOrUpdate(dpaChannelNum, "", Function(oldkey As Integer, oldvalue As String) As String
																	Return ""
																  End Function)
			_LastRxMessage.AddOrUpdate(dpaChannelNum, "", Function(oldkey As Integer, oldvalue As String) As String
																	Return ""
																  End Function)
			_LastResponseTime.AddOrUpdate(dpaChannelNum, DateTime.MinValue, Function(oldkey As Integer, oldvalue As DateTime) As DateTime
																				Return DateTime.MinValue
																			  End Function)
			If CustomizationHandler.GetInstance.IsEnabled("RP1210-OnlyAutoBaud") Then
				_setBaud.AddOrUpdate(dpaChannelNum, "Auto", Function(oldkey As Integer, oldvalue As String) As String
																Return "Auto"
															  End Function)
			ElseIf _defaultBaud.ToUpper.StartsWith("UNIT") AndAlso _defaultBaud.Contains("-") Then
				Dim unitBaudValue = "Auto"
				Try
					' Index 1 is the text after the first "-". For "UNIT-x", the expression is
					' "x". An empty result or a parse failure leaves "Auto".
					Dim baudExpression = _defaultBaud.Split({"-"c}, StringSplitOptions.RemoveEmptyEntries)(1)
					unitBaudValue = RegularExpression.Parse(baudExpression, Nothing)
					If String.IsNullOrEmpty(unitBaudValue) Then
						unitBaudValue = "Auto"
					End If
				Catch ex As Exception

				End Try
				_setBaud.AddOrUpdate(dpaChannelNum, unitBaudValue, Function(oldkey As Integer, oldvalue As String) As String
																		Return unitBaudValue
																	  End Function)
			ElseIf _defaultBaud.ToUpper.StartsWith("UNIT") Then
				Dim baudExpression = "RUNNINGCIRCUIT::RunTest_Circuit::ACTIVERECIPETABLEVALUE::ProgramDownload_Password_Baudrate"
				Dim unitBaudValue = "Auto"
				Try
					unitBaudValue = RegularExpression.Parse(baudExpression, Nothing)
					If String.IsNullOrEmpty(unitBaudValue) Then
						unitBaudValue = "Auto"
					End If
				Catch ex As Exception

				End Try
				_setBaud.AddOrUpdate(dpaChannelNum, unitBaudValue, Function(oldkey As Integer, oldvalue As String) As String
																		Return unitBaudValue
																	  End Function)
			Else
				' Otherwise each start flips a channel between 250000 and 500000, and replaces a
				' previous "Auto" with the configured default. Any other stored rate is kept as it
				' was. A channel without a stored rate (the first start) counts as "Auto".
				Dim lastOneUsed As String = _setBaud.GetOrAdd(dpaChannelNum, "Auto")
				' With a configured default of "250000": the first start finds no entry and stores
				' "250000", the second start stores "500000", and the third stores "250000" again.
				' With a default of "Auto", every start stays on "Auto".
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
			_LastBaudChange.AddOrUpdate(dpaChannelNum, DateTime.MinValue, Function(oldkey As Integer, oldvalue As DateTime) As DateTime
																			  Return DateTime.MinValue
																		  End Function)
		Next
	End Sub
	''' <summary>
	''' Reads message definitions from Customization-RP1210Messages.xml in the configuration folder.
	''' If the file is missing, or lacks the RP1210Message or RP1210_Data table, nothing is loaded
	''' and no error is raised.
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
					' Only data rows whose Level is 1 and whose message ID matches are passed to
					' the message.
					filteredRows = (From drow In _customDataSet.Tables.Item("RP1210_Data").Rows
						Where CType(drow, DataRow)("RP1210Message_Id") = ID AndAlso CType(drow, DataRow)("Level") = 1
									Select CType(drow, DataRow)).ToArray

					Dim filteredRows2() As DataRow = Nothing
					Dim allFilters() As DataRow = Nothing
					Dim filterList As New List(Of DataRow)

					If _customDataSet.Tables.Contains("RP1210_Filter") Then
						' When there is no RP1210_Filter table, filteredRows2 stays Nothing and
						' RP1210_Message receives Nothing and an empty filter-value array.
						filteredRows2 = (From drow In _customDataSet.Tables.Item("RP1210_Filter").Rows
										 Where CType(drow, DataRow)("RP1210Message_Id") = ID AndAlso CType(drow, DataRow)("Level") = 1
										Select CType(drow, DataRow)).ToArray
						If _customDataSet.Tables.Contains("RP1210_Filter_Values") Then
							For Each filterRow In filteredRows2
								Dim filterId = Convert.ToInt32(filterRow("RP1210_Filter_Id"))
								allFilters = (From drow In _customDataSet.Tables.Item("RP1210_Filter_Values").Rows
											Where CType(drow, DataRow)("RP1210_Filter_Id") = filterId
											Select CType(drow, DataRow)).ToArray
								' Filter values from every matching filter row are gathered into
								' one flat array. Which filter a value belongs to is known only
								' from its RP1210_Filter_Id column.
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

#Region "RP1210 Specific Methods"

    ''' <summary>
    ''' The attribute lets this method catch AccessViolationException thrown from the native library
    ''' instead of having the process end.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Sub CleanupRP1210()
        If CAN_RP1210 Is Nothing Then Exit Sub

        ' Assigning Nothing to a DateTime gives DateTime.MinValue, so the first cleanup always
        ' runs. After that, calls are ignored until the reconnect delay has passed since the last
        ' disconnect. With the default of 10000 ms, a call 6 s after a disconnect does nothing.
        If CAN_RP1210_LastDisconnectTime = Nothing OrElse (DateTime.Now - CAN_RP1210_LastDisconnectTime).TotalMilliseconds > CAN_RP1210_ReconnectTimeDelay Then

            Dim gotLock As Boolean = False
            Try
                ' TryEnter does not block. A second caller that arrives while a cleanup is running
                ' skips this pass instead of waiting.
                Monitor.TryEnter(_CleanupLock, gotLock)
                If gotLock Then
                    Try
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Cleanup Called.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Catch ex As Exception

                    End Try


                    Try
                        If CAN_RP1210_WasEnabled Then
                            If CAN_RP1210_DebugLoging Then
                                Try
                                    AllBeltadorLog.AddLogItem($"RP1210 DEBUG - Calling Stack of {System.Reflection.MethodBase.GetCurrentMethod().Name}", LogItem.DataservEvents.CustomizationCheckpoint, $"Detail DEBUG - Before ClientDisconnect", String.Join(vbCrLf, (New StackTrace()).GetFrames().Select(Function(frame) frame.GetMethod().Name)), LogLevel.Info)
                                Catch ex As Exception

                                End Try

                            End If
                            ' The disconnect is attempted only if a connection was completed. It
                            ' comes after a fixed one-second pause.
                            Thread.Sleep(1000)

                            Dim status As Short = CAN_RP1210.pRP1210_ClientDisconnect.Invoke(CAN_J1939_CLIENTID)
                            If status <> 0 Then
                                If CAN_RP1210_DebugLoging Then
                                    CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Failed to disconnect ClientID:'{CAN_J1939_CLIENTID}' with code {status}")
                                    status = CAN_RP1210.pRP1210_ClientDisconnect.Invoke(CAN_J1939_CLIENTID_LastGood)
                                    If status <> 0 Then
                                        If CAN_RP1210_DebugLoging Then
                                            CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Failed to disconnect LastGood ClientID:'{CAN_J1939_CLIENTID_LastGood}' with code {status}")
                                        End If
                                    End If
                                End If
                            End If
                            ' Only a zero status counts as disconnected. That clears
                            ' CAN_RP1210_WasEnabled, which in turn allows the library to be freed
                            ' below and ends CloseRequested's retry loop.
                            If status = 0 Then
                                CAN_RP1210_WasEnabled = False
                                CAN_J1939_CLIENTID = Short.MinValue
                                CAN_RP1210_LastDisconnectTime = DateTime.Now
                            End If

                        End If

                        Try
                            ' The version and hardware info tags are blanked whether or not the
                            ' disconnect succeeded.
                            AllBeltadorTaglist.Tag(CAN_INFO_VersionTagFullName).Value = String.Empty
                            AllBeltadorTaglist.Tag(CAN_INFO_DetailVersionTagFullName).Value = String.Empty
                            AllBeltadorTaglist.Tag(CAN_INFO_HardwareTagFullName).Value = String.Empty
                        Catch ex As Exception

                        End Try

                    Catch ex As AccessViolationException
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Managed Library Memory Corruption - Delay And try again. - {ex.Message}")
                    Catch ex As Exception
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.ClientDisconnect - Generic - Delay And try again. - {ex.Message}")
                    End Try
                    Try
                        Dim CheckCustomization As CustomizationHandler = CustomizationHandler.GetInstance()
                        If CheckCustomization.IsEnabled("RP1210-DisableLibraryCleanup") Then
                            Try
                                If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Library Cleanup is Disabled in Customization.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                            Catch ex As Exception

                            End Try
                            ' Leaving here still runs the Finally block below, so _CleanupLock is
                            ' released.
                            Exit Sub
                        End If

                        ' The library is unloaded only when no client is still connected. After a
                        ' failed disconnect, the wrapper stays in place for the next retry.
                        If CAN_RP1210_WasEnabled = False AndAlso CAN_RP1210 IsNot Nothing Then
                            CAN_RP1210.FreeLibraryAndFunctions()
                            CAN_RP1210 = Nothing
                            Thread.Sleep(1000)
                        End If
                    Catch ex As AccessViolationException
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.FreeLibraryAndFunctions - Managed Library Memory Corruption - Delay And try again. - {ex.Message}")
                    Catch ex As Exception
                        If CAN_RP1210_DebugLoging Then CAN_RP1210_ReportComFailure($"RP1210 - CleanupRP1210.FreeLibraryAndFunctions - Unknown Exception - Delay And try again. - {ex.Message}")
                    End Try
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("RP1210 - Failure Handling Cleanup Locking.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Finally
                If gotLock Then
                    Monitor.Exit(_CleanupLock)
                End If
            End Try
        End If
    End Sub

    <HandleProcessCorruptedStateExceptions>
    Public Sub CloseRequested()
        Try
            _OpenCancelSource.Cancel()
            SyncLock _CloseRequestedLock
                _OpenCancelSource = New CancellationTokenSource()
                CAN_RP1210_CloseRequested = True
                Open = False
                ' Clears the other module's Open flag as well as this one.
                BeltadorCustomizations.GaldeRix.BoschBridge.Open = False
                Try
                    If Not CAN_RP1210_Send_Timer Is Nothing Then
                        CAN_RP1210_Send_Timer.Stop()
                        RemoveHandler CAN_RP1210_Send_Timer.Elapsed, AddressOf CAN_RP1210_MonitorLoop
                        CAN_RP1210_Send_Timer.Dispose()
                        CAN_RP1210_Send_Timer = Nothing
                    End If
                Catch ex As Exception

                End Try
                Try
                    If Not CAN_RP1210_Read_Timer Is Nothing Then
                        CAN_RP1210_Read_Timer.Stop()
                        RemoveHandler CAN_RP1210_Read_Timer.Elapsed, AddressOf CAN_RP1210_Read_MonitorLoop
                        CAN_RP1210_Read_Timer.Dispose()
                        CAN_RP1210_Read_Timer = Nothing
                    End If
                Catch ex As Exception

                End Try
                Try
                    ' Emptying the map makes UpdateInfoGroup publish nothing per channel until the
                    ' next start rebuilds it.
                    _ChannelMap.Clear()
                Catch ex As Exception

                End Try
                CAN_RP1210_IsClosed = True
            End SyncLock

            ' Retries CleanupRP1210 once a second until a disconnect succeeds or a new start
            ' clears IsClosed. Each try is also subject to the reconnect delay inside
            ' CleanupRP1210.
            Task.Run(
                Sub()
                    While CAN_RP1210_WasEnabled AndAlso CAN_RP1210_IsClosed
                        Thread.Sleep(1000)
                        CleanupRP1210()
                    End While
                End Sub
            )

            CAN_RP1210_CloseRequested = False
            Dim cnt As Integer = 0
            ' Polls every 10 ms until both _InRead and InWrite are False. With _OpenTimeOut at
            ' 5000 it gives up once cnt reaches 5010, after about 501 polls.
            Do
                If _InRead OrElse InWrite Then
                    Thread.Sleep(10)
                    cnt += 10
                    If cnt > _OpenTimeOut Then Exit Do
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes diagnostics for each mapped channel into the info tag group. A tag is created with
    ''' AddOrUpdateIfNew on the first pass and updated after that. An error on one channel is logged
    ''' only with debug logging and does not stop the other channels.
    ''' </summary>
    Private Sub UpdateInfoGroup()
        For i As Integer = 0 To _ChannelMap.Count - 1
            Try
                Dim channel As Integer = _ChannelMap(_ChannelMap.Keys(i))
                Dim ChanString As String = $"Chan{channel}."
                ' The first channel, or the only one, gets unprefixed tag names. Later channels
                ' get "Chan<n>.". With map {5001->1, 5002->2}, the tags are TimeSinceLastRx and
                ' Chan2.TimeSinceLastRx.
                If _ChannelMap.Count = 1 OrElse i = 0 Then ChanString = ""
                Dim nameTarget As String = $"{ChanString}TimeSinceLastRx"
                Dim fullNameTarget As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget}"
                ' Right after DefaultsAfterChannelMap, the last response is DateTime.MinValue. The
                ' elapsed time is then far above _OpenTimeOut, so the wipe rules below apply until
                ' a response is recorded.
                Dim ms As Long = (DateTime.Now - _LastResponseTime(channel)).TotalMilliseconds
                If AllBeltadorTaglist.Tag(fullNameTarget) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.Real, 0, "N/A")
                    NewTag.Value = ms
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget).Value = ms
                End If

                Select Case _ConnectionType
                    Case "RP1210"
                        ' RP1210 mode calls ForceWipe after 5000 ms of silence only when not Open
                        ' or when wipe-on-timeout is on. Gateway-socket mode calls it on silence
                        ' alone.
                        If (Open = False OrElse _WipeOnTimeout) AndAlso ms > _OpenTimeOut Then
                            ForceWipe(channel)
                        End If
                    Case "PCAN-GATEWAY-SOCKET"
                        If ms > _OpenTimeOut Then
                            ForceWipe(channel)
                        End If
                End Select

                Dim nameTarget3 As String = $"{ChanString}LastTxMessage"
                Dim fullNameTarget3 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget3}"
                If AllBeltadorTaglist.Tag(fullNameTarget3) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget3, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                    NewTag.Value = _LastTxMessage(channel)
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget3).Value = _LastTxMessage(channel)
                End If

                Dim nameTarget4 As String = $"{ChanString}LastRxMessage"
                Dim fullNameTarget4 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget4}"
                If AllBeltadorTaglist.Tag(fullNameTarget4) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget4, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                    NewTag.Value = _LastRxMessage(channel)
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget4).Value = _LastRxMessage(channel)
                End If

                Dim nameTarget5 As String = $"{ChanString}CurrentBaud"
                Dim fullNameTarget5 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget5}"
                If AllBeltadorTaglist.Tag(fullNameTarget5) Is Nothing Then
                    Dim NewTag = New Tags.Tag(nameTarget5, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                    NewTag.Value = _setBaud(channel)
                    AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
                Else
                    AllBeltadorTaglist.Tag(fullNameTarget5).Value = _setBaud(channel)
                End If

            Catch ex As Exception
                If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Error Updating Info on Channel '{i}'", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next

        Try
            Dim nameTarget2 As String = $"LastConnectTime"
            Dim fullNameTarget2 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget2}"
            If AllBeltadorTaglist.Tag(fullNameTarget2) Is Nothing Then
                Dim NewTag = New Tags.Tag(nameTarget2, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                ' "O" is the round-trip ISO 8601 format. A time that has never been set shows
                ' DateTime.MinValue.
                NewTag.Value = CAN_RP1210_LastConnectTime.ToString("O")
                AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
            Else
                AllBeltadorTaglist.Tag(fullNameTarget2).Value = CAN_RP1210_LastConnectTime.ToString("O")
            End If

            Dim nameTarget3 As String = $"LastDisconnectTime"
            Dim fullNameTarget3 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget3}"
            If AllBeltadorTaglist.Tag(fullNameTarget3) Is Nothing Then
                Dim NewTag = New Tags.Tag(nameTarget3, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                NewTag.Value = CAN_RP1210_LastDisconnectTime.ToString("O")
                AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
            Else
                AllBeltadorTaglist.Tag(fullNameTarget3).Value = CAN_RP1210_LastDisconnectTime.ToString("O")
            End If

            Dim nameTarget4 As String = $"LastDeviceCode"
            Dim fullNameTarget4 As String = $"TAGGROUP::{CAN_RP1210_InfoTaggroup}::TAG::{nameTarget4}"
            If AllBeltadorTaglist.Tag(fullNameTarget4) Is Nothing Then
                Dim NewTag = New Tags.Tag(nameTarget4, CAN_RP1210_InfoTaggroup, "", Tags.Tag.Tag_Type.STR, 0, "N/A")
                NewTag.Value = _LastRP1210DeviceCode
                AllBeltadorTaglist.AddOrUpdateIfNew(NewTag)
            Else
                AllBeltadorTaglist.Tag(fullNameTarget4).Value = _LastRP1210DeviceCode
            End If

        Catch ex As Exception
            If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Error Updating Info Overall", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    <HandleProcessCorruptedStateExceptions>
    Public Sub OpenJ1939Connection()
        SyncLock _CloseRequestedLock
            ' For baud "500000" on channel 2, this builds "J1939:Baud=500000,Channel=2". Channel 1
            ' adds no Channel part.
            Dim ClientConnectString As New StringBuilder(String.Format("{0}:Baud={1}", _USBProtocol, _setBaud(_nChannelNum)))
            If _nChannelNum <> 1 Then ClientConnectString.Append(String.Format(",Channel={0}", _nChannelNum))

            ' Does nothing while a close is in progress or when a client is already connected.
            If CAN_RP1210_CloseRequested = False AndAlso CAN_RP1210_WasEnabled = False Then
                InitializeRP1210()

                If CAN_RP1210 Is Nothing Then Exit Sub

                Try
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Connecting", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    ' Passes no window handle, device ID 1 and the protocol string, with zero for
                    ' the last three arguments. The return value is either a client ID or an error
                    ' code.
                    CAN_J1939_CLIENTID = CAN_RP1210.pRP1210_ClientConnect.Invoke(IntPtr.Zero, &H1, ClientConnectString, &H0, &H0, &H0)
                    If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - Connected with '{CAN_J1939_CLIENTID}' & '{ClientConnectString.ToString}'", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                Catch ex1 As AccessViolationException
                    CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.ClientConnect - Managed Library Memory Corruption - Delay And try again.")
                    CleanupRP1210()
                    Thread.Sleep(6000)
                    Exit Sub
                Catch ex As Exception
                    Dim Message = "RP1210 - Failed issuing firmware request."
                    AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
                    Exit Sub
                End Try

                ' Any result outside 0..127 is treated as an error code. It is reported, followed
                ' by cleanup and a pause, and is never stored as the last good ID.
                If CAN_J1939_CLIENTID < 0 OrElse CAN_J1939_CLIENTID > 127 Then
                    CAN_RP1210_ReportComFailure($"ClientID Exceeded Range, from ClientConnectString '{ClientConnectString.ToString()}' - Error Code: {CAN_J1939_CLIENTID}")
                    CleanupRP1210()
                    Thread.Sleep(6000)
                    Exit Sub
                End If
                CAN_J1939_CLIENTID_LastGood = CAN_J1939_CLIENTID
                CAN_RP1210_LastConnectTime = DateTime.Now

                Dim AllClaimed As Boolean = True
                Dim FailedClaims As New List(Of Byte)
                ' Every ID is attempted even after a failure, so the log lists all the IDs that
                ' could not be claimed. An empty ID list counts as all claimed.
                For Each Tool_ID As Byte In CAN_J1939_TOOL_IDS
                    Try
                        Dim ClaimResult As Boolean = CAN_RP1210.ClaimJ1939Address(CAN_J1939_CLIENTID, Tool_ID)
                        If ClaimResult = False Then
                            AllClaimed = False
                            FailedClaims.Add(Tool_ID)
                        End If
                    Catch ex1 As AccessViolationException
                        CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.ClaimJ1939Address - Managed Library Memory Corruption - Delay And try again.")
                        CleanupRP1210()
                        Thread.Sleep(6000)
                        AllClaimed = False
                        Exit Sub
                    End Try
                Next

                If AllClaimed = True Then
                    Try
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - All Claimed", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)

                        ' CAN_RP1210_WasEnabled is set after this command whatever status it
                        ' returns. The status is only logged.
                        Dim rVal As Short = CAN_RP1210.pRP1210_SendCommand.Invoke(CAN_RP1210.RP1210_Set_All_Filters_States_to_Pass, CAN_J1939_CLIENTID, New StringBuilder(100), 0)

                        CAN_RP1210_WasEnabled = True
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem($"RP1210 - All Filter states to pass: {rVal}", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Catch ex1 As AccessViolationException
                        CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.SendCommand - Managed Library Memory Corruption - Delay And try again.")
                        CleanupRP1210()
                        Thread.Sleep(6000)
                        Exit Sub
                    End Try

                    Try
                        If CAN_RP1210_DebugLoging Then AllBeltadorLog.AddLogItem("RP1210 - Get Version and Hardware Status", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                        Dim maj_dll As New StringBuilder(255)
                        Dim min_dll As New StringBuilder(255)

                        Dim maj_api As New StringBuilder(255)
                        Dim min_api As New StringBuilder(255)
                        Try

                        Catch ex As Exception

                        End Try

                        Dim DLL_Fullversion As New StringBuilder(255)
                        Dim API_Fullversion As New StringBuilder(255)

                        Dim FW_Fullversion As New StringBuilder(255)
                        Try

                        Catch ex As Exception

                        End Try

                        Dim HW_Fullversion As New StringBuilder(255)
                        Try

                        Catch ex As Exception

                        End Try
                        Try
                            AllBeltadorTaglist.Tag(CAN_INFO_VersionTagFullName).Value = $"Version: DLL '{maj_dll}.{min_dll}' ; API '{maj_api}.{min_api}''"
                            AllBeltadorTaglist.Tag(CAN_INFO_DetailVersionTagFullName).Value = $"Detail Version: API '{API_Fullversion}' ; DLL '{DLL_Fullversion}' ; FW: '{FW_Fullversion}'"
                            AllBeltadorTaglist.Tag(CAN_INFO_HardwareTagFullName).Value = $"Hardware: '{HW_Fullversion}'"
                        Catch ex As Exception

                        End Try

                        Try

                        Catch ex As Exception
                            Dim Message = "RP1210 - Failed issuing firmware request."
                            AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
                        End Try

                    Catch ex1 As AccessViolationException
                        CAN_RP1210_ReportComFailure($"RP1210 - OpenJ1939Connection.SendCommand - Managed Library Memory Corruption - Delay And try again.")
                        CleanupRP1210()
                        Thread.Sleep(6000)
                        Exit Sub
                    End Try
                Else
                    ' The failed IDs are joined as decimal byte values. For example, IDs F9 and FA
                    ' appear as "249,250".
                    Dim Message = $"RP1210 - Could not Claim Tool IDs of RP1210 Network. IDs failed to claim: {String.Join(",", FailedClaims)}"
                    AllBeltadorLog.AddLogItem(Message, LogItem.DataservEvents.CustomizationCheckpoint, 5, LogLevel.Info)
                    CAN_RP1210_ReportComFailure(Message)
                    CleanupRP1210()
                    Thread.Sleep(6000)
                    Exit Sub
                End If
            End If
        End SyncLock
    End Sub

#End Region

End Module
