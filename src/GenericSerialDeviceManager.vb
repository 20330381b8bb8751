' Loads serial devices from a local dataset into a shared dictionary keyed by name, and wires each
' device's events to handlers that publish received values, errors, log messages and read age as
' tags. LoadDevices starts two background loops that share one cancellation source. The first
' rereads the dataset every 250 ms and adds only names not yet present. The second polls each
' device's wipe tag every 50 ms and blanks the device's tags when that tag changes to the
' configured wipe value. Cleanup, or a device's own cleanup request, detaches handlers, wipes tags
' and disposes the device; only the request also removes the dictionary entry.
Imports System.IO
Imports System.Text
Imports System.Threading

Imports AlveZa.Components
Imports AlveZa.Components.Tags

Imports DataservPLC.Device.GenericSerial

Imports Newtonsoft.Json

Public Module GenericSerialDeviceManager

    ''' <summary>
    ''' Keyed by device name. ReprocessLoadDevices and ProcessCleanupRequested change it under a
    ''' SyncLock on the dictionary itself, and Cleanup copies its values under that lock; the wipe
    ''' loop enumerates it without the lock and catches any failure.
    ''' </summary>
    Public AllBeltadorGenericSerialDevices As New Dictionary(Of String, GenericSerialDevice)
    ''' <summary>
    ''' Its token ends both the reload loop and the wipe loop.
    ''' </summary>
    Private _cts As New CancellationTokenSource()
    Private _wipeTask As Task = Nothing
    Private _loadTask As Task = Nothing

    ''' <summary>
    ''' Filled on the first LogDeviceText call with a SerialDevices folder under the configuration
    ''' data path, then reused.
    ''' </summary>
    Private _logPath As String = Nothing

#Region "Load and Cleanup"
    ''' <summary>
    ''' Each background task is started only when its field is Nothing or its status is not Running,
    ''' so repeated calls reuse a running task instead of adding another.
    ''' </summary>
    Public Sub LoadDevices()
        AllBeltadorLog.AddLogItem("Loading GenericSerialDevices", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        ' EX-11741
        ' * Reload & monitor GenericSerialDevice work.

        If _loadTask Is Nothing OrElse _loadTask.Status <> TaskStatus.Running Then
            ' The token is also passed to Task.Run, so a source already cancelled keeps the loop
            ' from starting. Inside the loop, a failed reload is logged and retried after the
            ' delay.
            _loadTask = Task.Run(Async Sub()
                                     While Not _cts.Token.IsCancellationRequested
                                         Try
                                             ReprocessLoadDevices()
                                         Catch ex As Exception
                                             AllBeltadorLog.AddLogItem("GenericSerialDeviceManager - Load  - Failed", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                                         End Try

                                         Await Task.Delay(TimeSpan.FromMilliseconds(250))
                                     End While

                                     AllBeltadorLog.AddLogItem("GenericSerialDeviceManager Reload Monitor Task Completed.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                 End Sub, _cts.Token)
        End If

        ' EX-11741
        ' * The value for the wipe tag to kick off the wipe of tags needs to be independent of the Serial Read task.

        If _wipeTask Is Nothing OrElse _wipeTask.Status <> TaskStatus.Running Then
            ' Gets the same token, so cancelling _cts stops this loop as well.
            _wipeTask = Task.Run(Sub() ProcessSerialDeviceTagWipe(_cts.Token))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the dataset is missing or has no tables. Devices are matched only by
    ''' DeviceName, so a loaded name is skipped even if its row changed. A changed row takes effect
    ''' only after a cleanup request removes that name, because the next pass then builds a fresh
    ''' device.
    ''' </summary>
    Private Sub ReprocessLoadDevices()
        ' Devices
        Dim ds As DataSet = Files.ReadLocalDataSet(Files.GENERICSERIALDEVICES, Files.GetSchema(Files.GENERICSERIALDEVICES))
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then
            Exit Sub
        End If

        ' GenericDevices 
        If ds.Tables.Contains("GenericSerialDevice") Then
            For Each dr As DataRow In ds.Tables("GenericSerialDevice").Rows
                If AllBeltadorGenericSerialDevices.ContainsKey(dr("DeviceName").ToString()) Then
                    Continue For
                End If

                Dim gsd As New GenericSerialDevice(dr)
                SyncLock AllBeltadorGenericSerialDevices
                    ' Add throws if two rows in one dataset share a DeviceName. That aborts the
                    ' rest of this pass, and the reload loop logs it. The next pass skips the name
                    ' already added and continues past it.
                    AllBeltadorGenericSerialDevices.Add(gsd.Name, gsd)
                End SyncLock
                AllBeltadorLog.AddLogItem($"Added Generic Serial Device: {gsd.Name}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                ' Handlers are attached only after the device is in the dictionary, so a later
                ' CleanupRequested can find and remove it by name.
                AddHandler gsd.DataReceivedEvent, AddressOf ProcessGenericSerialDataRecieved
                AddHandler gsd.ErrorEvent, AddressOf ProcessGenericSerialErrorEvent
                AddHandler gsd.LogEvent, AddressOf ProcessGenericSerialLogEvent
                AddHandler gsd.HeartbeatEvent, AddressOf ProcessGenericSerialHeartbeatEvent
                AddHandler gsd.CleanupRequested, AddressOf ProcessCleanupRequested
            Next
        End If

        ' ASCIISerialDevices
        If ds.Tables.Contains("ASCIISerialDevice") Then
            For Each dr As DataRow In ds.Tables("ASCIISerialDevice").Rows
                If AllBeltadorGenericSerialDevices.ContainsKey(dr("DeviceName").ToString()) Then
                    Continue For
                End If

                ' Collects every RegexValidator and AcceptedValues row whose ASCIISerialDevice_ID
                ' equals this device's ID, using late-bound comparison. A missing table gives an
                ' empty array.
                Dim regexValidatorRows As New List(Of DataRow)
                If ds.Tables.Contains("RegexValidator") Then
                    For Each rdr As DataRow In ds.Tables("RegexValidator").Rows
                        If rdr("ASCIISerialDevice_ID") = dr("ASCIISerialDevice_ID") Then
                            regexValidatorRows.Add(rdr)
                        End If
                    Next
                End If

                Dim av As New List(Of DataRow)
                If ds.Tables.Contains("AcceptedValues") Then
                    For Each rdr As DataRow In ds.Tables("AcceptedValues").Rows
                        If rdr("ASCIISerialDevice_ID") = dr("ASCIISerialDevice_ID") Then
                            av.Add(rdr)
                        End If
                    Next
                End If

                ' ASCII devices share the dictionary and the same five handlers; the data handler
                ' later picks the ASCII path by the object's runtime type.
                Dim ad As New ASCIISerialDevice(dr, regexValidatorRows.ToArray, av.ToArray)
                SyncLock AllBeltadorGenericSerialDevices
                    AllBeltadorGenericSerialDevices.Add(ad.Name, ad)
                End SyncLock
                AllBeltadorLog.AddLogItem($"Added ASCII Serial Device: {ad.Name}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                AddHandler ad.DataReceivedEvent, AddressOf ProcessGenericSerialDataRecieved
                AddHandler ad.ErrorEvent, AddressOf ProcessGenericSerialErrorEvent
                AddHandler ad.LogEvent, AddressOf ProcessGenericSerialLogEvent
                AddHandler ad.HeartbeatEvent, AddressOf ProcessGenericSerialHeartbeatEvent
                AddHandler ad.CleanupRequested, AddressOf ProcessCleanupRequested
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each handler is removed in its own Try, so one failure does not stop the rest; then tags are
    ''' wiped and the device disposed. The entries stay in the dictionary.
    ''' </summary>
    Public Sub Cleanup()
        ' The devices are taken under the lock the reload loop and cleanup requests change them by.
        Dim devices As GenericSerialDevice()
        SyncLock AllBeltadorGenericSerialDevices
            devices = AllBeltadorGenericSerialDevices.Values.ToArray
        End SyncLock
        For Each sp In devices
            Try : RemoveHandler sp.DataReceivedEvent, AddressOf ProcessGenericSerialDataRecieved : Catch ex As Exception : End Try
            Try : RemoveHandler sp.ErrorEvent, AddressOf ProcessGenericSerialErrorEvent : Catch ex As Exception : End Try
            Try : RemoveHandler sp.LogEvent, AddressOf ProcessGenericSerialLogEvent : Catch ex As Exception : End Try
            Try : RemoveHandler sp.HeartbeatEvent, AddressOf ProcessGenericSerialHeartbeatEvent : Catch ex As Exception : End Try
            Try : RemoveHandler sp.CleanupRequested, AddressOf ProcessCleanupRequested : Catch ex As Exception : End Try
            WipeSerialDeviceTags(sp)

            Try : sp.Dispose() : Catch ex As Exception : End Try
        Next
    End Sub

    ''' <summary>
    ''' Handlers are removed first so no further events write tags after the wipe. The entry then
    ''' leaves the dictionary so a later reload pass can create a fresh device from the same row.
    ''' </summary>
    Private Sub ProcessCleanupRequested(sender As GenericSerialDevice, e As EventArgs)
        Try : AllBeltadorLog.AddLogItem($"Generic Serial Device: '{sender.Name}' on '{sender.PortName}' has requested cleanup.", LogItem.DataservEvents.Checkpoint, LogLevel.Info) : Catch ex As Exception : End Try
        Try : RemoveHandler sender.DataReceivedEvent, AddressOf ProcessGenericSerialDataRecieved : Catch ex As Exception : End Try
        Try : RemoveHandler sender.ErrorEvent, AddressOf ProcessGenericSerialErrorEvent : Catch ex As Exception : End Try
        Try : RemoveHandler sender.LogEvent, AddressOf ProcessGenericSerialLogEvent : Catch ex As Exception : End Try
        Try : RemoveHandler sender.HeartbeatEvent, AddressOf ProcessGenericSerialHeartbeatEvent : Catch ex As Exception : End Try
        Try : RemoveHandler sender.CleanupRequested, AddressOf ProcessCleanupRequested : Catch ex As Exception : End Try
        WipeSerialDeviceTags(sender)
        SyncLock AllBeltadorGenericSerialDevices
            AllBeltadorGenericSerialDevices.Remove(sender.Name)
        End SyncLock
        Try : sender.Dispose() : Catch ex As Exception : End Try
    End Sub
#End Region

#Region "EventProcessing"
    ''' <summary>
    ''' Uses TryEnter on the device's AccessLock, so if the lock is held elsewhere this call does
    ''' nothing and the queued data waits for a later call. Exceptions are swallowed, and Finally
    ''' releases the lock only when it was taken.
    ''' </summary>
    Private Sub ProcessGenericSerialDataRecieved(sender As GenericSerialDevice, e As EventArgs)
        Dim locked = False
        Try
            locked = Monitor.TryEnter(sender.AccessLock)
            If locked Then
                ' Each delivery first clears the SerialError tag, so a stale error disappears once
                ' data flows again.
                Dim errTag = New Tag("SerialError", sender.Name, "", Tag.Tag_Type.STR, 0, "", Nothing)
                errTag.Value = ""
                AllBeltadorTaglist.AddOrUpdateIfNew(errTag)

                ' there should only be one 'element' in the deque at a time...
                ' but it should be a dequeue - just in case more than one replacement enters in before the data is used
                While sender.DataQueue.Count > 0
                    Dim value As Byte() = Nothing
                    If sender.DataQueue.TryDequeue(value) Then
                        ' Select Case on GetType matches the exact type only, so any other type,
                        ' including a subclass of ASCIISerialDevice, falls to the hex branch.
                        Select Case sender.GetType
                            Case GetType(ASCIISerialDevice)
                                Console.WriteLine(Encoding.ASCII.GetString(value))
                                LogDeviceText(sender, Encoding.ASCII.GetString(value))
                                ProcessASCIIPacket(sender, value)
                            Case Else
                                ' Non-ASCII data is only printed and logged, never tagged. Bytes
                                ' 0x0A 0xFF, for example, become "0AFF".
                                Console.WriteLine(BitConverter.ToString(value).Replace("-", ""))
                                LogDeviceText(sender, BitConverter.ToString(value).Replace("-", ""))
                        End Select
                    End If
                End While
            End If
        Catch ex As Exception
        Finally
            If locked Then
                Monitor.Exit(sender.AccessLock)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates the device's tag group if needed, then writes the message to SerialError, where it
    ''' stays until the next received data clears it.
    ''' </summary>
    Private Sub ProcessGenericSerialErrorEvent(sender As GenericSerialDevice, e As GenericSerialDevice.ErrorEventArgs)
        ' make sure there is a folder to store the tags collected from this device
        If AllBeltadorTaglist.TagGroups(sender.Name) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(sender.Name, sender.Name, 0L, sender.Name))
        End If

        Dim errTag = New Tag("SerialError", sender.Name, "", Tag.Tag_Type.STR, 0, "", Nothing)
        errTag.Value = e.Message
        AllBeltadorTaglist.AddOrUpdateIfNew(errTag)

        AllBeltadorLog.AddLogItem($"Error on GenericSerialDevice '{sender.PortName}' - {e.Message}", LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Same pattern as the error handler, but writes to a separate SerialLog tag that received data
    ''' does not clear.
    ''' </summary>
    Private Sub ProcessGenericSerialLogEvent(sender As GenericSerialDevice, e As GenericSerialDevice.LogEventArgs)
        ' make sure there is a folder to store the tags collected from this device
        If AllBeltadorTaglist.TagGroups(sender.Name) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(sender.Name, sender.Name, 0L, sender.Name))
        End If

        Dim errTag = New Tag("SerialLog", sender.Name, "", Tag.Tag_Type.STR, 0, "", Nothing)
        errTag.Value = e.Message
        AllBeltadorTaglist.AddOrUpdateIfNew(errTag)

        AllBeltadorLog.AddLogItem($"Log Item from GenericSerialDevice '{sender.PortName}' - {e.Message}", LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
    End Sub

    Private Sub ProcessGenericSerialHeartbeatEvent(sender As GenericSerialDevice, e As GenericSerialDevice.HeartbeatEventArgs)
        ' make sure there is a folder to store the tags collected from this device
        If AllBeltadorTaglist.TagGroups(sender.Name) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(sender.Name, sender.Name, 0L, sender.Name))
        End If

        ' Read age in milliseconds, as a Real. A LastReadTime 1.5 seconds before now gives 1500.
        Dim timeTag = New Tag("Time Since Last Read", sender.Name, "", Tag.Tag_Type.Real, 0, "", Nothing)
        timeTag.Value = (Date.Now - e.LastReadTime).TotalMilliseconds
        AllBeltadorTaglist.AddOrUpdateIfNew(timeTag)
    End Sub

#End Region

#Region "ASCII Processing"
    ''' <summary>
    ''' A Nothing packet returns before any tag group is created.
    ''' </summary>
    Private Sub ProcessASCIIPacket(sender As ASCIISerialDevice, br As Byte())
        If br Is Nothing Then
            Exit Sub
        End If

        ' make sure there is a folder to store the tags collected from this device
        If AllBeltadorTaglist.TagGroups(sender.Name) Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup(sender.Name, sender.Name, 0L, sender.Name))
        End If

        Dim data As String = Encoding.ASCII.GetString(br)
        ' remove any leading line feeds before processing the Regex
        If data.StartsWith(vbLf) Then
            data = data.Substring(1)
        End If

        ' A non-Nothing result gives the tag name in Item1 and its string value in Item2, stored
        ' in the device's group. Nothing means no validator matched, and only a console line is
        ' written.
        Dim values = sender.ProcessRegexValidators(data)
        If values IsNot Nothing Then
            Dim valueTag = New Tag(values.Item1, sender.Name, "", Tag.Tag_Type.STR, 0, "", Nothing)
            valueTag.Value = values.Item2
            AllBeltadorTaglist.AddOrUpdateIfNew(valueTag)
        Else
            Console.WriteLine($"'{sender.Name}' Has No Regex Configured for '{data}'.")
        End If
    End Sub
#End Region

#Region "Misc Serial Device Commands"

    Private Sub WipeSerialDeviceTags(sp As GenericSerialDevice)
        ' String tags are set to an empty string. Other types get Tag.GetDefaultValue for their
        ' type. A tag that rejects the value is skipped without stopping the loop. A device that
        ' has raised no event yet has no tag group, so nothing to wipe.
        If AllBeltadorTaglist.TagGroups(sp.Name) Is Nothing Then Exit Sub
        For Each deviceTag As Tag In AllBeltadorTaglist.TagGroups(sp.Name).Tags.Values
            Try
                If deviceTag.Type = Tag.Tag_Type.STR Then
                    deviceTag.Value = String.Empty
                Else
                    deviceTag.Value = Tag.GetDefaultValue(deviceTag.Type)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Appends to the newest file in the device's folder, chosen by LastWriteTime, until that file
    ''' exceeds 10,000,000 bytes. For example, a newest file of 10,000,001 bytes causes a new
    ''' timestamped file. Directory.CreateDirectory returns the existing folder without error, so it
    ''' also serves as the lookup.
    ''' </summary>
    Private Sub LogDeviceText(device As GenericSerialDevice, text As String)
        If String.IsNullOrEmpty(_logPath) Then
            _logPath = Path.Combine(Global.AlveZa.[Global].Configuration.ConfigurationDataPath, "SerialDevices")
        End If

        Dim devicePath = Path.Combine(_logPath, device.Name)
        Dim info = Directory.CreateDirectory(devicePath)

        Dim fi = (From f In info.GetFiles Order By f.LastWriteTime Descending Select f).FirstOrDefault

        Dim logFileName = ""
        If fi IsNot Nothing Then
            If fi.Length > 10000000 Then
                logFileName = ""
            Else
                logFileName = fi.FullName
            End If
        End If

        If String.IsNullOrEmpty(logFileName) Then
            ' New files are named device_yyyy-dd-M--HH-mm-ss.log, the same format as the timestamp
            ' prefix on each line.
            logFileName = Path.Combine(devicePath, $"{device.Name}_{DateTime.Now.ToString("yyyy-dd-M--HH-mm-ss")}.log")
        End If

        File.AppendAllText(logFileName, $"{Date.Now.ToString("yyyy-dd-M--HH-mm-ss")}: {text}{vbCrLf}")
    End Sub

    Public Enum GenericTypes
        Bytes
        ASCII
    End Enum

    ''' <summary>
    ''' Opens the device editor as an MDI child of BeltadorForm, pointed at the configuration data
    ''' path.
    ''' </summary>
    Public Sub ShowAdminForm_GenericSerialDeviceEditor()
        Dim admin As New DataservAdministration.AdministrationGenericSerialDevice
        admin.DataPath = AlveZa.[Global].Configuration.ConfigurationDataPath
        admin.MdiParent = BeltadorForm
        admin.Show()
    End Sub

#Region "Tag Wipe Task"
    ''' <summary>
    ''' Polls every 50 ms until cancelled. One device's failure is logged and the loop moves on to
    ''' the next device.
    ''' </summary>
    Private Async Sub ProcessSerialDeviceTagWipe(cancel As CancellationToken)
        While Not cancel.IsCancellationRequested

            Await Task.Delay(TimeSpan.FromMilliseconds(50))

            Try
                For Each sp In AllBeltadorGenericSerialDevices.Values
                    Try
                        If String.IsNullOrEmpty(sp.WipeTag) OrElse AllBeltadorTaglist.Tag(sp.WipeTag) Is Nothing Then
                            Continue For
                        End If

                        Dim currentTag = AllBeltadorTaglist.Tag(sp.WipeTag)
                        ' A wipe fires only on a change. An unchanged value is skipped. The first
                        ' read, while PreviousWipeTagValue is Nothing, counts as a change, so a
                        ' tag already at the wipe value triggers one wipe.
                        If sp.PreviousWipeTagValue IsNot Nothing AndAlso sp.PreviousWipeTagValue.Equals(currentTag.Value) Then
                            Continue For
                        End If

                        sp.PreviousWipeTagValue = currentTag.Value

                        Dim doit = False
                        ' When both sides are numeric, each is converted by
                        ' CommonFunctions.GetAppropriateNumericType and the results are compared.
                        ' Otherwise WipeValue is compared case-sensitively with the tag value's
                        ' text.
                        If IsNumeric(currentTag.Value) AndAlso IsNumeric(sp.WipeValue) Then
                            doit = CommonFunctions.GetAppropriateNumericType(sp.WipeValue).Equals(CommonFunctions.GetAppropriateNumericType(CStr(currentTag.Value)))
                        Else
                            doit = sp.WipeValue.Equals(currentTag.Value.ToString)
                        End If

                        If doit Then WipeSerialDeviceTags(sp)
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem($"GenericSerialDeviceManager - Wipe for Device {sp.Name} - Failed", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace)
                    End Try
                Next
            Catch ex As Exception
                ' Catches failures of the enumeration itself, such as the dictionary changing
                ' during the For Each; the scan simply resumes on the next tick.
                AllBeltadorLog.AddLogItem($"GenericSerialDeviceManager - List of devices changed - Failed", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace)
            End Try
        End While

        AllBeltadorLog.AddLogItem("GenericSerialDeviceManager Wipe Task Completed.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
    End Sub
#End Region

End Module
