' Exposes shared logging, tag-list and environment objects under alternate property names, and
' wraps plugin calls so that a failure is logged and may halt that plugin. It reacts to Hypot
' command updates by copying their results into RuntestStream tags. It decides the live license
' type by checking a license file against the local serial, the PLC's MAC address and grace state,
' falling back to a backup license file. It also rebuilds running cycles from a saved
' CycleState.bin by polling each saved circuit's ID tag. These paths share AllBeltadorTaglist,
' AllRunningCycles, eLiveLicenseType and the log, and tag reads through RegularExpression.Parse
' must be live before cycle recovery can match any circuit.
#Region " Imports "

Imports System.Data
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports BeltadorAnalytics.AnalyticValue
Imports DataservCommunications
Imports DataservCycle
Imports DataservData
Imports AlveZa.[Global]
Imports AlveZa.[Global].Functions
Imports BeltadorGlobal.Enums
Imports DataservGraphics
Imports DataservPlugin
Imports DataservSecurity
Imports BeltadorTag
Imports System.Text.RegularExpressions
Imports DataservParseEngine
Imports DataservLog

Imports DataservCustomizations.Galradex
Imports DataservCustomizations

#End Region

Partial Public Module modMainProgram
#Region " Shared Variables (Data) "

    ''' <summary>
    ''' Returns AllDataservLog itself, so entries written here and through AllDataservLog go to the
    ''' same log.
    ''' </summary>
    Public ReadOnly Property AllBeltadorLog As Log
        Get
            Return AllDataservLog
        End Get
    End Property

#End Region

#Region " Macroed Variables (Use the *worst* language user nomenclature possible) "
#End Region

#Region " Components "

    ''' <summary>
    ''' Reads and writes AllDataservTaglist directly; assigning here replaces the tag list that
    ''' every later lookup in this module uses.
    ''' </summary>
    Public Property AllBeltadorTaglist As Components.Tags.TagList
        Get
            Return AllDataservTaglist
        End Get
        Set(value As Components.Tags.TagList)
            AllDataservTaglist = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of AllDataservEnvironmentItems; RecoverFromCycleState indexes it by item
    ''' name.
    ''' </summary>
    Public ReadOnly Property AllBeltadorEnvironmentItems As DataservEnvironment.DataservEnvironmentItemCollection
        Get
            Return AllDataservEnvironmentItems
        End Get
    End Property

#End Region

#Region " Galradex Components "

#End Region

#Region " Program Status "


#End Region

#Region " Plugin Error Handling "

    ''' <summary>
    ''' Runs a plugin callback and returns its result, or Nothing if it threw. On failure the
    ''' exception is logged at Error level and the plugin's Severity decides the outcome: High
    ''' cancels the task at once, Infrequent cancels only when two failures come less than two
    ''' seconds apart, and None only logs.
    ''' </summary>
    Public Function HandlePluginErrors(p As AbstractPlugin, action As Func(Of Object)) As Object
        Try
            Return action.Invoke
        Catch ex As Exception
            ' This overload logs the whole exception object at Error level; the Sub overload below
            ' logs only the message at Trace level.
            p.AddLogItem("Unexpected plugin error", ex, LogLevel.Error)
            If p.Severity = ErrorSeverity.High Then
                modMainProgram.NotifyAllClients("Plugin: " & p.GetType.Name & " Critical Error, Halted, report immediately.")
                p.TaskCancelled = True
            ElseIf p.Severity = ErrorSeverity.Infrequent Then
                ' LastError still holding the default date means no failure has been recorded yet,
                ' so the first failure only stamps the time. Example: a failure at 10:00:00.0 sets
                ' LastError; another at 10:00:01.5 is 1.5 seconds later and cancels the task,
                ' while one at 10:00:03 only moves LastError forward.
                If p.LastError <> Nothing AndAlso Now() _
                    .Subtract(p.LastError).TotalSeconds < 2 Then
                    modMainProgram.NotifyAllClients("Plugin: " & p.GetType.Name &
                                                    " (Frequent) Critical Error, Halted, report immediately.")
                    p.TaskCancelled = True
                Else
                    p.LastError = Now()
                End If
            ElseIf p.Severity = ErrorSeverity.None Then

            End If
            ' Callers cannot tell a failed callback from one that returned Nothing.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same severity handling as the function overload, for callbacks that return nothing.
    ''' </summary>
    Public Sub HandlePluginErrors(p As AbstractPlugin, action As Action)
        Try
            action.Invoke
        Catch ex As Exception
            ' Only the message text is kept here, at Trace level, so the stack trace of the
            ' failure is not logged.
            p.AddLogItem("ERROR: " & ex.Message, LogLevel.Trace)
            If p.Severity = ErrorSeverity.High Then
                modMainProgram.NotifyAllClients("Plugin: " & p.GetType.Name &
                                                " Critical Error, Halted, report immediately.")
                p.TaskCancelled = True
            ElseIf p.Severity = ErrorSeverity.Infrequent Then
                If p.LastError <> Nothing AndAlso Now() _
                    .Subtract(p.LastError).TotalSeconds < 2 Then
                    modMainProgram.NotifyAllClients("Plugin: " & p.GetType.Name &
                                                    " (Frequent) Critical Error, Halted, report immediately.")
                    p.TaskCancelled = True
                Else
                    p.LastError = Now()
                End If
            ElseIf p.Severity = ErrorSeverity.None Then

            End If
        End Try

    End Sub

    ''' <summary>
    ''' Hides the splash before disposing and closing it; does nothing when no splash exists.
    ''' </summary>
    Private Sub DisableSplash()
        If Splash IsNot Nothing Then
            Splash.Visible = False

            Splash.Dispose()
            Splash.Close()
        End If
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Event handler for a Hypot command value change; sender must be a HypotCommand, otherwise
    ''' DirectCast throws before anything is written.
    ''' </summary>
    Public Sub HypotValueUpdated(sender As Object, e As EventArgs)
        Dim casted As HypotCommand = DirectCast(sender, HypotCommand)
        ' The tag is found in the "Hypot" tag group by the command's ShortName, and the new value
        ' is stored before any completion or error checks run.
        Dim hypotUpdateTag As Components.Tags.Tag = AllBeltadorTaglist.Tag("Hypot", casted.ShortName)
        ' This lookup and write sit outside the Try, so an exception here goes back to whoever
        ' raised the event instead of being logged below.
        hypotUpdateTag.Value = casted.Value

        Try
            ' Completion and error are checked independently, so one update can write both stream
            ' entries.
            If HypotInteractions.CheckCompletion(Hypot, AllBeltadorTaglist) Then
                ' Copies the current value of the Hypot LAST tag into element 119 of the
                ' DSRunTest1 stream.
                modMainProgram.WriteSpecificTag("TAGGROUP::RuntestStream::TAG::DSRunTest1.STREAM[119]",
                                                RegularExpression.Parse("TAGGROUP::Hypot::TAG::LAST").Value.ToString)
                AllBeltadorLog.AddLogItem("COMPLETED CheckCompletion!", LogItem.DataservEvents.ResponseCompleted,
                                          LogLevel.Info)
            End If

            If HypotInteractions.CheckError(Hypot, AllBeltadorTaglist) Then
                ' Copies the current value of the Hypot ERROR tag into element 123 of the
                ' DSRunTest1 stream.
                modMainProgram.WriteSpecificTag("TAGGROUP::RuntestStream::TAG::DSRunTest1.STREAM[123]",
                                                RegularExpression.Parse("TAGGROUP::Hypot::TAG::ERROR").Value.ToString)
                AllBeltadorLog.AddLogItem("COMPLETED CheckError!", LogItem.DataservEvents.ResponseCompleted,
                                          LogLevel.Info)
            End If

        Catch exception As Exception
            ' Any failure in the checks or writes is logged at Info level and swallowed, so the
            ' event source never sees it.
            AllBeltadorLog.AddLogItem("Hypot Customization Encountered An Error!",
                                      LogItem.DataservEvents.ResponseAttempted, exception.Message, exception.StackTrace,
                                      LogLevel.Info)

        End Try

    End Sub

#End Region

#Region " Versioning "

#End Region

#Region " Licensing "

    Public Function VersionString() As String
        Dim version = Reflection.Assembly.GetEntryAssembly.GetName().Version
        Return String.Format("{0}.{1}.{2}", version.Major, version.Minor, version.Build)
    End Function

    ''' <summary>
    ''' Decides whether the program may run and sets eLiveLicenseType. A valid primary license is
    ''' backed up and its grace period reset. An invalid one still passes as LimitedFunctionality
    ''' while in grace, or when the serial and type are good but the PLC MAC could not be read.
    ''' Otherwise the backup license is checked once through a recursive call and, if valid,
    ''' restored.
    ''' </summary>
    Private Function CheckLicense(Optional isBackupCheck As Boolean = False) As Boolean
        Dim licFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DSELicense.lic")

        If isBackupCheck Then
            ' With isBackupCheck set, the same checks run against the backup file path derived
            ' from the primary path.
            licFilePath = BeltadorSecurity.SecurityManager.GetBackupLicensePath(licFilePath)
        End If

        Dim licenseData = BeltadorSecurity.SecurityManager.GetLicenseInfo(licFilePath)

        If licenseData IsNot Nothing Then
            Dim localSerial As String
            Dim localSNId = ""
            ' The local serial generated here is the value the license's SerialID must equal.
            localSerial = BeltadorSecurity.SecurityManager.GenerateLocalSerial(localSNId)

            Dim actualMac As String
            Dim expectedMac = licenseData.PLC_MAC
            Dim expectedSerial = licenseData.SerialID
            Dim plcIp = GetPlcIpAddress()

            ' The raw license bytes are Base64-encoded for the invalid-license form; if the file
            ' is missing both stay Nothing.
            Dim licFileBytes = Nothing
            Dim licBase64 = Nothing

            If File.Exists(licFilePath) Then
                licFileBytes = File.ReadAllBytes(licFilePath)
                licBase64 = Convert.ToBase64String(licFileBytes)
            End If

            Dim invalidLicenseForm As New BeltadorSecurity.InvalidLicenseForm(licBase64, "")
            Dim isValidSerial = licenseData.SerialID = localSerial
            Dim inGrace = licenseData.InGrace

            If licenseData.Type = BeltadorSecurity.SecurityManager.LicenseTypes.SuperLicense Then
                ' A SuperLicense lifts the license level limit to Integer.MaxValue, whatever the
                ' rest of the checks decide.
                eLiveLicenseLevels = Integer.MaxValue
            End If

            ' Only DataservEngine and SuperLicense types count as supporting this engine; any
            ' other type fails validation even with a matching serial.
            Dim hasDseSupport = licenseData.Type = BeltadorSecurity.SecurityManager.LicenseTypes.DataservEngine OrElse
                                licenseData.Type = BeltadorSecurity.SecurityManager.LicenseTypes.SuperLicense

            actualMac = GetPlcMacAddress(plcIp)
            ' An empty expected MAC in the license means the MAC is not checked and always counts
            ' as valid.
            Dim isMacValid As Boolean = String.IsNullOrEmpty(expectedMac) OrElse actualMac = expectedMac
            ' A MAC result of "-1" is treated as unreadable, which blocks verification only when
            ' the license actually expects a MAC.
            Dim canVerifyMac As Boolean = (actualMac <> "-1") OrElse String.IsNullOrEmpty(expectedMac)
            'only want to fail MAC verification if we *can* check the MAC and it doesn't match

            invalidLicenseForm.GraceValid = inGrace
            invalidLicenseForm.GraceExpirationDate = licenseData.GraceInfo.GetBackupGraceEnd
            invalidLicenseForm.ActualSerial = localSerial
            invalidLicenseForm.ActualMac = actualMac
            invalidLicenseForm.ExpectedMac = expectedMac
            invalidLicenseForm.ExpectedSerial = expectedSerial
            invalidLicenseForm.SerialNumber = GetSerialNumber()
            invalidLicenseForm.PlcAddress = GetPlcIpAddress()
            invalidLicenseForm.PcAddress = GetLocalIPv4()

            ' The license is fully valid only when the serial matches, the type is supported, the
            ' MAC matches and the MAC could be checked. Example: good serial and type, expected
            ' MAC set, actual MAC "-1" gives isMacValid False and canVerifyMac False, so this
            ' branch is taken.
            If Not (isValidSerial AndAlso hasDseSupport AndAlso isMacValid) OrElse Not (canVerifyMac) Then

                ' True only when the license names a MAC but the PLC's MAC could not be read.
                Dim invalidMacGrace = Not String.IsNullOrEmpty(expectedMac) AndAlso actualMac = "-1"
                ' AndAlso binds tighter than OrElse, so this reads as inGrace OrElse (serial valid
                ' AndAlso type supported AndAlso MAC unreadable). The "-1" MAC example above
                ' therefore lands here and runs with limited functionality.
                If inGrace OrElse (isValidSerial AndAlso hasDseSupport) AndAlso invalidMacGrace Then
                    'License grace period currently active for the original license file
                    eLiveLicenseType = BeltadorSecurity.SecurityManager.LicenseTypes.LimitedFunctionality
                    AllBeltadorLog.AddLogItem(String.Format("License invalid for current system, but system was in Grace Period (or could not check MAC)" & vbCrLf & _
                                                                                     "                            Expected Serial: {0}{1}_" & vbCrLf & _
                                                                                     "                            Actual Serial: {2}{3}_" & vbCrLf & _
                                                                                     "                            Expected Mac: {4}{5}_" & vbCrLf & _
                                                                                     "                            Actual Mac: {6}{7}_" & vbCrLf & _
                                                                                     "                            In Grace: {8}{9}", _
                                               expectedSerial, Environment.NewLine, _
                                               localSerial, Environment.NewLine,
                                      expectedMac, Environment.NewLine, _
                                      actualMac, Environment.NewLine, _
                                      inGrace, Environment.NewLine), _
                                              LogItem.DataservEvents.LicensingFailure, LogLevel.Info)
                    ' The dialog is shown even though the method then returns True, so the user
                    ' sees the mismatch details before running in limited mode.
                    invalidLicenseForm.ShowDialog()

                    Return True
                Else
                    ' Only the primary check ever falls back to the backup; the backup check
                    ' returns False here without showing a form.
                    If Not isBackupCheck 'Don't run this nested to avoid infinite recursion booms
                        ' The recursive call runs the full check against the backup file,
                        ' including its own assignment of eLiveLicenseType when it passes.
                        Dim validBackup = CheckLicense(True)
                        If Not validBackup Then
                            'Backup license isn't valid either. Nothing to salvage, predoom.
                            AllBeltadorLog.AddLogItem(String.Format("License invalid for current system._" & vbCrLf & _
                                                                    "                             Expected Serial: {0}{1}_" & vbCrLf & _
                                                                    "                            Actual Serial: {2}{3}_" & vbCrLf & _
                                                                    "                            Expected Mac: {4}{5}_" & vbCrLf & _
                                                                    "                            Actual Mac: {6}{7}_" & vbCrLf & _
                                                                    "                            In Grace: {8}{9}", _
                                                       expectedSerial, Environment.NewLine, _
                                                       localSerial, Environment.NewLine, _
                                                       expectedMac, Environment.NewLine, _
                                                       actualMac, Environment.NewLine, _
                                                       inGrace, Environment.NewLine), _
                                                              LogItem.DataservEvents.LicensingFailure, LogLevel.Info)
                            ' Both the primary and backup files failed, so the form is shown and
                            ' the caller is told the license is invalid.
                            invalidLicenseForm.ShowDialog()

                            Return False
                        Else
                            AllBeltadorLog.AddLogItem("Original license was not valid, but backup was. It will be restored", _
                                                      LogItem.DataservEvents.LicensingFailure, LogLevel.Info)
                            ' The type assigned here comes from the primary license data read at
                            ' the start of this call.
                            eLiveLicenseType = licenseData.Type
                        End If

                        'Original license wasn't valid but backup was. Restore it, give it a fresh grace period and call it a day
                        BeltadorSecurity.SecurityManager.ResetGracePeriod(licFilePath)
                        ' The grace period is reset before the backup file is restored over the
                        ' primary path.
                        BeltadorSecurity.SecurityManager.RestoreLicenseFile(licFilePath)

                        Return True
                    Else
                        'Backup license is invalid
                        Return False
                    End If
                End If
            Else
                'License is valid, back it up and reset the grace period in case status changed from set up to limited
                If Not isBackupCheck Then
                    ' Only a valid primary license is copied to the backup location, so the backup
                    ' always comes from a license that passed every check.
                    BeltadorSecurity.SecurityManager.BackupLicenseFile(licFilePath)
                    BeltadorSecurity.SecurityManager.ResetGracePeriod(licFilePath)
                End If

            End If
        End If

        ' Reached when the license is fully valid; if GetLicenseInfo returned Nothing, the Type
        ' access here throws instead.
        eLiveLicenseType = licenseData.Type
        Return True

    End Function

    ''' <summary>
    ''' Reads the SerialNumber entry from Environment.xml, which is loaded with an inline schema
    ''' describing ENVIRONMENTITEM rows of Name, Value, Display, DataType and optional range fields.
    ''' Any read or parse failure is swallowed and "Unknown" is returned.
    ''' </summary>
    Public Function GetSerialNumber() As Object
        Try
            Dim environmentData As New DataSet()
            environmentData.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                                                           "  <xs:element name=""ENVIRONMENT"">" & _
                                                           "    <xs:complexType>" & _
                                                           "      <xs:sequence>" & _
                                                           "        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">" & _
                                                           "          <xs:complexType>" & _
                                                           "            <xs:sequence>" & _
                                                           "              <xs:element name=""Name"" type=""xs:string"" />" & _
                                                           "              <xs:element name=""Value"" type=""xs:string"" />" & _
                                                           "              <xs:element name=""Display"" type=""xs:string"" />" & _
                                                           "              <xs:element name=""DataType"" type=""xs:string"" />" & _
                                                           "              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />" & _
                                                           "              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />" & _
                                                           "              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />" & _
                                                           "            </xs:sequence>" & _
                                                           "          </xs:complexType>" & _
                                                           "        </xs:element>" & _
                                                           "      </xs:sequence>" & _
                                                           "    </xs:complexType>" & _
                                                           "  </xs:element>" & _
                                                           "</xs:schema>"))
            ' Joined with & rather than Path.Combine, so ConfigurationDataPath must already end
            ' with a directory separator.
            environmentData.ReadXml(Configuration.ConfigurationDataPath & "Environment.xml")

            If environmentData.Tables.Contains("ENVIRONMENTITEM") Then
                ' Takes the Value of the first row whose Name is exactly "SerialNumber"; with no
                ' such row, FirstOrDefault gives Nothing and that is returned instead of
                ' "Unknown".
                Dim serialNumber As String = (From row As DataRow In environmentData.Tables("ENVIRONMENTITEM").Rows
                                              Where row("Name").ToString() = "SerialNumber"
                                              Select row("Value")).ToArray().FirstOrDefault()
                Return serialNumber
            End If
        Catch ex As Exception
        End Try

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Scans Ethernet and Wi-Fi adapters that are up and returns the first IPv4 address on an
    ''' adapter without DHCP. If none is static, the last IPv4 address seen is returned, and with no
    ''' IPv4 address at all the result is Nothing.
    ''' </summary>
    Public Function GetLocalIPv4() As String
        Dim localAddress As Object = Nothing
        For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If (adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse
                adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211) AndAlso
                adapter.OperationalStatus = OperationalStatus.Up Then
                For Each unicastAddress As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses
                    If unicastAddress.Address.AddressFamily = AddressFamily.InterNetwork Then
                        localAddress = unicastAddress.Address.ToString()
                        ' A static address ends the search at once; a DHCP address is only
                        ' remembered, so a later static address takes its place.
                        If Not adapter.GetIPProperties().GetIPv4Properties().IsDhcpEnabled Then
                            Return CStr(localAddress)
                        End If
                    End If
                Next
            End If
        Next
        Return CStr(localAddress)
    End Function

    ''' <summary>
    ''' Reads PLC.xml with an inline schema of PLC rows holding PLCName, PLCType, DriverType and IP,
    ''' and returns the trimmed IP of the first PLC whose type is 1 through 8. If the file is
    ''' missing, unreadable or has no such row, the result is Nothing, which GetPlcMacAddress passes
    ''' straight through.
    ''' </summary>
    Friend Function GetPlcIpAddress() As Object
        Dim plcFilePath As String = Path.Combine(Configuration.ConfigurationDataPath, "PLC.xml")

        If File.Exists(plcFilePath) Then
            Dim plcData As New DataSet()
            plcData.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                                                   "  <xs:element name=""PLCS"">" & _
                                                   "    <xs:complexType>" & _
                                                   "      <xs:sequence>" & _
                                                   "        <xs:element name=""PLC"">" & _
                                                   "          <xs:complexType>" & _
                                                   "            <xs:sequence>" & _
                                                   "              <xs:element name=""PLCName"" type=""xs:string"" />" & _
                                                   "              <xs:element name=""PLCType"" type=""xs:int"" />" & _
                                                   "              <xs:element name=""DriverType"" type=""xs:int"" />" & _
                                                   "              <xs:element name=""IP"" type=""xs:string"" />" & _
                                                   "            </xs:sequence>" & _
                                                   "          </xs:complexType>" & _
                                                   "        </xs:element>" & _
                                                   "      </xs:sequence>" & _
                                                   "    </xs:complexType>" & _
                                                   "  </xs:element>" & _
                                                   "</xs:schema>"))
            Try
                plcData.ReadXml(plcFilePath)
                ' Looking up the "PLC" table throws if the file produced no PLC rows; the empty
                ' Catch below turns that into a Nothing result.
                For Each row As DataRow In plcData.Tables("PLC").Rows
                    ' Example: a row with PLCType 3 returns its IP, while a row with type 0 or 9
                    ' is logged as incompatible and the loop moves on to the next PLC.
                    If row("PLCType") > 0 AndAlso row("PLCType") <= 8 Then
                        Return row("IP").ToString().Trim()
                    End If
                    AllBeltadorLog.AddLogItem("License specifies a PLC MAC check, but the configured PLC isn't compatible with this check yet.",
                                              LogItem.DataservEvents.LicensingFailure, LogLevel.Info)
                Next
            Catch ex As Exception
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the PLC's MAC address as a hyphen-separated hex string, for example bytes 00 and 1A
    ''' become "00-1A". A Nothing address returns Nothing, and an address that is not a valid IP
    ''' makes IPAddress.Parse throw.
    ''' </summary>
    Public Function GetPlcMacAddress(plcAddress As String) As Object
        If plcAddress Is Nothing Then
            Return Nothing
        Else
            Dim plcIpAddress As Net.IPAddress = Net.IPAddress.Parse(plcAddress)
            Dim macBytes(6) As Byte
            Dim macLength As Integer = macBytes.Length
            ' The IPv4 address is passed as an unsigned integer taken from the obsolete Address
            ' property, which only works for IPv4 addresses.
            SendARP(CUInt(plcIpAddress.Address), 0UI, macBytes, macLength)
            ' Only the first macLength bytes are formatted, so a length of zero yields an empty
            ' string.
            Dim macAddress As String = BitConverter.ToString(macBytes, 0, macLength)
            ' An empty ARP result falls back to the security manager's own lookup of the PLC MAC.
            If String.IsNullOrEmpty(macAddress) Then
                macAddress = BeltadorSecurity.SecurityManager.FastGetPLCMACAddress(plcAddress)
            End If
            Return macAddress
        End If
    End Function

#End Region

#Region " Cycle State Management "

    ''' <summary>
    ''' Rebuilds running cycles from CycleState.bin. A saved cycle is restored when one of its
    ''' running circuits has an ID tag whose live value equals the saved CircuitID. Once any cycle
    ''' is restored, and the environment allows it, recipe values are written back to tags in
    ''' lookup-enabled tag groups. A read timeout or a tag exception ends the whole recovery,
    ''' leaving later cycles unchecked.
    ''' </summary>
    Private Sub RecoverFromCycleState()
        Try
            Dim cycleCollectionJustRead As CycleCollection = Nothing
            ' Checked with & but loaded with Path.Combine, so the two only name the same file when
            ' ConfigurationDataPath ends with a separator.
            If File.Exists(Configuration.ConfigurationDataPath & "CycleState.bin") Then
                AllBeltadorLog.AddLogItem("CycleState.bin found, checking if CycleState is relevent.",
                                          LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                cycleCollectionJustRead =
                    DirectCast(DeserializeFromFile(Path.Combine(Configuration.ConfigurationDataPath,
                                                                "CycleState.bin")), CycleCollection)
            Else
                AllBeltadorLog.AddLogItem("No CycleState.bin to load from.", LogItem.DataservEvents.Checkpoint, _
                                          LogLevel.Info)
                Exit Sub
            End If

            ' Set once any cycle is restored and never cleared, so it stays True for every later
            ' cycle in the file.
            Dim allowedToRestoreCycleTaggroupValues = False
            For Each savedCycle As Cycle In cycleCollectionJustRead
                'First reassign the Circuits
                AllBeltadorLog.AddLogItem(String.Format("Cycle State Recovery - Checking Recovery of Cycle '{0}'.",
                                                        savedCycle.Name),
                                          LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Dim CircuitsRecovered As Boolean = False
                For Each savedCircuit As Circuit In savedCycle.RunningCircuits
                    ' Circuits without a CircuitIDTag cannot be matched and are skipped.
                    If Not String.IsNullOrEmpty(savedCircuit.CircuitIDTag) Then
                        'Current Circuit has a defined CircuitID
                        Dim currentCircuitID As Components.Tags.Tag = RegularExpression.Parse(savedCircuit.CircuitIDTag)
                        Dim swTimeout As New Stopwatch()
                        swTimeout.Start()
                        Try
                            ' The tag is read again every 500 ms while its value is below -100,
                            ' and the wait stops once the value reaches -100 or above or the tag
                            ' resolves to Nothing.
                            While currentCircuitID IsNot Nothing AndAlso currentCircuitID.Value < -100
                                currentCircuitID = RegularExpression.Parse(savedCircuit.CircuitIDTag)

                                ' After 30 seconds without a usable value the whole recovery
                                ' exits, not just this circuit.
                                If swTimeout.ElapsedMilliseconds > 30000 Then
                                    AllBeltadorLog.AddLogItem(String.Format( _
                                                         "Cycle State Recovery - CircuitID Set to '{0}' for Circuit '{1}', Current Value is '{2}' PLC Read Not Happening. - Over Time",
                                          savedCircuit.CircuitIDTag, savedCircuit.Name,
                                          If(currentCircuitID IsNot Nothing, currentCircuitID.Value, "null")),
                             LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                    Exit Sub

                                End If
                                Threading.Thread.Sleep(500)
                            End While
                        Catch cycleStateTimeout As Exception
                            AllBeltadorLog.AddLogItem(String.Format( _
                                                         "Cycle State Recovery - CircuitID Set to '{0}' for Circuit '{1}', Current Value is '{2}' PLC Read Not Happening.",
                                          savedCircuit.CircuitIDTag, savedCircuit.Name,
                                          If(currentCircuitID IsNot Nothing, currentCircuitID.Value, "null")),
                             LogItem.DataservEvents.Checkpoint, cycleStateTimeout.Message, cycleStateTimeout.StackTrace, LogLevel.Info)
                            ' A read exception also ends the whole recovery rather than moving on
                            ' to the next circuit.
                            Exit Sub

                        End Try

                        swTimeout.Stop()

                        AllBeltadorLog.AddLogItem(String.Format( _
                            "Cycle State Recovery - CircuitID Set to '{0}' for Circuit '{1}', Current Value is '{2}'",
                            savedCircuit.CircuitIDTag, savedCircuit.Name,
                            If(currentCircuitID IsNot Nothing, currentCircuitID.Value, "null")),
                                               LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        ' The live value must equal the saved CircuitID exactly; any other value,
                        ' or a missing tag, leaves this circuit unrecovered.
                        If currentCircuitID IsNot Nothing _
                            AndAlso currentCircuitID.Value = savedCircuit.CircuitID Then
                            'Entire Cycle is recoverable on this current Circuit Assumption
                            'due to operator error, there is a case where: 2 of the same circuit may exist on 2 different multipath cycles.
                            'Therefor, we need the ability to determine which cycle was running a specific test FROM THE SAME CIRCUIT.
                            'Do not break potentially recoverable cycles due to operator error after the Proof Of Concept.
                            AllRunningCycles.Add(DirectCast(Clone(savedCycle), Cycle))
                            AllBeltadorLog.AddLogItem(String.Format(
                                "Cycle State Recovery - Circuit '{0}' Recovered with Circuit_ID '{1}'. Restoring entire Cycle '{2}'.",
                                savedCircuit.Name, currentCircuitID.Value, savedCycle.Name), LogItem.DataservEvents.Checkpoint,
                                                      LogLevel.Info)

                            ' Every circuit of the restored cycle has its final-data trigger reset
                            ' to -999 and FinalDataWritten cleared, while LastOpenTimestamp is
                            ' left as saved.
                            For Each circ As Circuit In AllRunningCycles(savedCycle.Name).Circuits
                                'Reset any events occuring on the Circuit object.
                                'Ensure only reseting the LastFinalDataTriggerValue & FinalDataWritten (Not LastOpenTimestamp)
                                circ.LastFinalDataTriggerValue = -999
                                circ.FinalDataWritten = False
                            Next

                            CircuitsRecovered = True

                            allowedToRestoreCycleTaggroupValues = True
                            ' One matching circuit is enough to restore the cycle, so the
                            ' remaining saved circuits are not checked.
                            Exit For
                        End If
                    End If
                Next

                ' The environment item must exist and be True; otherwise no tag values are
                ' restored for any cycle.
                If AllBeltadorEnvironmentItems("AllowRestoreOfLookupTaggroups") IsNot Nothing AndAlso _
                    AllBeltadorEnvironmentItems("AllowRestoreOfLookupTaggroups").Value = True Then
                    'Restore Taggroups
                    If allowedToRestoreCycleTaggroupValues Then
                        Try
                            ' Collects the names of tag groups whose ENABLE_CHANNEL_LOOKUP setting
                            ' is True; only destinations naming one of these groups are written.
                            Dim okayToWriteLookupTaggroups = (From str As Components.Tags.TagGroup In (AllBeltadorTaglist.TagGroups) _
                                               Where str.TagGroupSettings.HasSetting("ENABLE_CHANNEL_LOOKUP") AndAlso _
                                               DirectCast(str.TagGroupSettings("ENABLE_CHANNEL_LOOKUP").Value, Boolean) = True) _
                                               .Select( _
                                                   Function(group) _
                                                       group.Name).ToList()

                            ' Walks every cycle in AllRunningCycles, including those restored in
                            ' earlier passes of the outer loop, so their values are written again.
                            For Each runningCycle As Cycle In AllRunningCycles
                                For Each runningCircuit As Circuit In runningCycle.Circuits
                                    For Each field As RecipeField In
                                    runningCircuit.ActiveRecipe.RecipeFields
                                        ' The "TAGGROUP" test ignores case, but the group name
                                        ' match below is a case-sensitive substring match.
                                        If field.Destination.ToUpper.Contains("TAGGROUP") Then
                                            For Each currentTaggroup In okayToWriteLookupTaggroups
                                                If field.Destination.Contains(currentTaggroup) Then
                                                    Try
                                                        ' Writes the recipe table value stored under the
                                                        ' field's Source key to the field's Destination tag.
                                                        WriteSpecificTag(field.Destination, _
                                                            CStr(runningCircuit.ActiveRecipe.RecipeTableValues( _
                                                                       field.Source)))
                                                    Catch IndividualEx As Exception
                                                        ' A failed write is logged and skipped, so the
                                                        ' remaining fields and circuits are still written.
                                                        AllBeltadorLog.AddLogItem( _
                                                                     String.Format( _
                                                                      "Failed Processing `CycleState.bin` Beltador Tag Recovery Write on '{0}' with '{1}'.", _
                                                                      field.Destination, _
                                                                      runningCircuit.ActiveRecipe.RecipeTableValues(field.Source)), _
                                                                     LogItem.DataservEvents.LoadConfigFailed, _
                                                                     IndividualEx.Message, _
                                                                     IndividualEx.StackTrace, _
                                                                     LogLevel.Info)

                                                    End Try

                                                    ' Stops at the first matching group name so each
                                                    ' field is written at most once.
                                                    Exit For
                                                End If
                                            Next

                                        End If
                                    Next
                                Next
                            Next

                        Catch ex As Exception
                            ' A failure outside a single write, such as a circuit with no active
                            ' recipe, stops the tag restore for this pass but not cycle recovery.
                            AllBeltadorLog.AddLogItem("Failed Processing `CycleState.bin` Beltador Tag Recovery.", _
                                           LogItem.DataservEvents.LoadConfigFailed, _
                                           ex.Message, _
                                           ex.StackTrace, _
                                           LogLevel.Info)

                        End Try
                    End If
                End If

                ' Logged for every saved cycle none of whose circuits matched a live CircuitID.
                If CircuitsRecovered = False Then
                    AllBeltadorLog.AddLogItem(String.Format("Cycle State Recovery - No Circuits to Recover in Cycle '{0}'.",
                                                            savedCycle.Name),
                                              LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                End If
            Next
        Catch ex As Exception
            ' A failure to read or cast the state file lands here, and the program continues with
            ' whatever cycles were already added.
            AllBeltadorLog.AddLogItem("Failed Processing `CycleState.bin`.", LogItem.DataservEvents.LoadConfigFailed, _
                                      ex.Message, _
                                      ex.StackTrace, _
                                      LogLevel.Info)

        End Try

    End Sub

#End Region
End Module
