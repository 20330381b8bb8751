' Bridges PLC tags to a vehicle diagnostic bus through an ISO 15765 pass-through interface. It
' also wires up a separate ABS bridge, recipe-test variables and other customization start-ups.
' BeginISO15765Monitoring loads a pipe-delimited customization string into module fields and
' starts a 100 ms timer. The timer's handler, CANABS_MonitorLoop, opens the link, starts a
' diagnostic session (with a seed/key login when configured), sends the message text chosen by a
' PLC index tag and keeps the session alive. Every ISO 15765 send goes through CANABS_SendMessage
' and every reply through CANABS_GetResponse, which write OK or error values back to PLC tags.
' CANABS_WasEnabled and CANABS_SessionStarted are shared by these methods and cleared together on
' failure, so the next tick rebuilds the link and session from scratch.
Imports System.IO
Imports System.Net.Http
Imports DataservAnalytics
Imports DataservCustomizations
Imports DataservCustomizations.ISO_15765_DPA_5
Imports DataservCustomizations.ISO_15765_DPA_5.m15765_Declarations
Imports AlveZa.Components.Tags
Imports BeltadorGlobal
Imports DataservHybridUI
Imports BeltadorScanning
Imports BeltadorTag
Imports Newtonsoft.Json
Imports ParallelExtensionsExtras

Partial Module modEngineCustomizations

#Region " BrineNexInficon "
    ''' <summary>
    ''' Filled in order from the BrinenexRecipeTest fields by AddCustomVariables.
    ''' </summary>
    Public BrineNexInficon_RetestTag As String
    Public BrineNexInficon_PassFailTag As String
    Public BrineNexInficon_CircuitName As String
    Public BrineNexInficon_CycleName As String
    Public BrineNexInficon_StepNumberTag As String
    ''' <summary>
    ''' Assigned straight from a split string in AddCustomVariables, so the text must convert to a
    ''' Decimal or that assignment throws.
    ''' </summary>
    Public BrineNexInficon_StepToBegin As Decimal
#End Region

#Region " ISO 15765 "

    ''' <summary>
    ''' Name of the PLC tag whose integer value selects which entry of CANABS_PLC_Messages is sent;
    ''' the loop reacts only when this value changes.
    ''' </summary>
    Private CANABS_PLC_Message_Tag As String
    Private CANABS_PLC_Ack_Tag As String
    ''' <summary>
    ''' Tag names built by GenerateCommandTags, one per index from 0 to CANABS_CommandCount - 1; the
    ''' message tag's value indexes into this list.
    ''' </summary>
    Private CANABS_PLC_Messages As List(Of String)
    Private CANABS_DLL_Path As String
    Private CANABS_PLC_ComErrorTag As String
    Private CANABS_EnableStepParseStatement As String
    Private CANABS_EnableSequenceParseStatement As String
    ''' <summary>
    ''' Upper bound for both the generated tag list and the accepted message index; values must
    ''' satisfy 0 &lt; value &lt; CANABS_CommandCount to be sent.
    ''' </summary>
    Private CANABS_CommandCount As Integer
    ''' <summary>
    ''' Last message-tag value seen, whether or not it was sent, so that each distinct value is
    ''' acted on only once until the PLC changes it.
    ''' </summary>
    Private CANABS_LastMessageValue As Object
    ''' <summary>
    ''' True once OpenPassThruSession has succeeded; cleared with CANABS_SessionStarted whenever the
    ''' library is freed, which forces a reopen on a later tick.
    ''' </summary>
    Private CANABS_WasEnabled As Boolean
    ''' <summary>
    ''' True once CANABS_BeginSession has succeeded, including the login exchange when
    ''' CANABS_PerformLogin is set.
    ''' </summary>
    Private CANABS_SessionStarted As Boolean
    ''' <summary>
    ''' Stamped by CANABS_SendMessage before every send attempt; the loop sends a keep-alive only
    ''' when more than 100 ms have passed since this time.
    ''' </summary>
    Private CANABS_LastSendTime As Date
    Private CANABS_ExtensiveLogging As Boolean
    Private CANABS_PLCType As String
    ''' <summary>
    ''' This and the following identifier and response fields are chosen together by the tenth
    ''' customization field, so they always describe one consistent target.
    ''' </summary>
    Private CANABS_PerformLogin As Boolean
    Private CANABS_PositiveSessionResponse As String
    Private CANABS_SessionRequest As String
    Private CANABS_RequestIdentifier As String
    Private CANABS_ResponseIdentifier As String
    ''' <summary>
    ''' Byte form of CANABS_RequestIdentifier, passed when the pass-through session is opened; the
    ''' string form is prefixed to every outgoing request.
    ''' </summary>
    Private CANABS_RequestBytes As Byte()

    ''' <summary>
    ''' Reads the customization string once and starts the polling timer; all later bus work happens
    ''' in CANABS_MonitorLoop on the timer thread.
    ''' </summary>
    Public Sub BeginISO15765Monitoring()

        '   If we have the 15765 customization enabled...
        If CustomizationHandler.GetInstance().IsEnabled("ISO_15765_DPA_5") Then
            AllBeltadorLog.AddLogItem("Enabling ISO 15765 Monitoring.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
            '   Get the customization.
            Dim ISO15765Customization As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("ISO_15765_DPA_5")
            '   Break into sub components
            Dim customizationComponents() As String = ISO15765Customization.CustomData.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

            '   Sub components are:
            '   PLC Message Tag Name|
            '   PLC Message Value Tag Name|
            '   PLC Command Acknowlegement Tag Name|
            '   PLC Com Error Acknowlegement Tag Name|
            '   Tetra DPA Path|
            '   Extensive Logging


            For x = 0 To customizationComponents.Count - 1

                ' Fields are assigned by position, so a customization string with fewer fields
                ' simply leaves the later module fields at their defaults.
                Select Case x

                    Case 0
                        '   This tag monitors the message to be sent to the drive
                        CANABS_PLC_Message_Tag = customizationComponents(x)
                    ' At this point CANABS_PLCType has not been read yet, so tags are built in the
                    ' non-LOGIX form; Case 8 rebuilds them once the type is known.
                    Case 1
                        '   This tag contains the tag data.
                        GenerateCommandTags(customizationComponents(x))
                    Case 2
                        '   This tag will report OK / Error of the message sent to the drive
                        CANABS_PLC_Ack_Tag = customizationComponents(x)
                    Case 3
                        '   This tag will report OK / Error of the communication with the drive
                        CANABS_PLC_ComErrorTag = customizationComponents(x)
                    Case 4
                        '   This is the path where the Tetra Vehicle Diagnostics DPA is found.
                        CANABS_DLL_Path = customizationComponents(x)
                    Case 5
                        '   Enable heavy logging - only do during testing.
                        Try
                            ' Any positive number turns on extensive logging; text that is not
                            ' numeric throws in CDbl, is caught, and leaves logging off.
                            CANABS_ExtensiveLogging = CDbl(customizationComponents(x)) > 0
                        Catch ex As Exception

                        End Try
                    Case 6
                        CANABS_EnableStepParseStatement = customizationComponents(x)
                    Case 7
                        CANABS_EnableSequenceParseStatement = customizationComponents(x)
                    Case 8
                        CANABS_PLCType = customizationComponents(x)
                        ' Rebuilds the tag list from field 1 now that the PLC type is set, for
                        ' example "Msg[x]" becomes "Msg[0]" for LOGIX and "Msg0" otherwise.
                        GenerateCommandTags(customizationComponents(1))
                    Case 9
                        Select Case customizationComponents(x).ToUpper

                            Case "ELTABEX"
                                CANABS_PerformLogin = False
                                CANABS_PositiveSessionResponse = "50 03 00 14 07 D0"
                                CANABS_SessionRequest = "10 03"
                                CANABS_RequestIdentifier = "18 DA 0B FA"
                                CANABS_ResponseIdentifier = "18 DA FA 0B"
                                CANABS_RequestBytes = New Byte() {&H18, &HDA, &HB, &HFA}
                            ' Any value other than the one matched above, in any letter case,
                            ' selects the login variant with seed/key security access.
                            Case Else

                                CANABS_PerformLogin = True
                                CANABS_PositiveSessionResponse = "50 40"
                                CANABS_SessionRequest = "10 40"
                                CANABS_RequestIdentifier = "18 DA 0B F9"
                                CANABS_ResponseIdentifier = "18 DA F9 0B"
                                CANABS_RequestBytes = New Byte() {&H18, &HDA, &HB, &HF9}
                        End Select
                End Select

            Next

            ' The timer is created only once, but the handler is attached on every call.
            If CANABS_Timer Is Nothing Then
                CANABS_Timer = New Timers.Timer(100)
            End If
            ' The handler takes the timer itself as sender, which is what lets the loop stop and
            ' restart it.
            AddHandler CANABS_Timer.Elapsed, AddressOf CANABS_MonitorLoop
            CANABS_Timer.Start()

        End If

    End Sub

    ''' <summary>
    ''' Opens the ABS bridge connection only when the AM_ABS customization is enabled;
    ''' StopStraightCanMonitoring reverses it.
    ''' </summary>
    Public Sub StartStraightCanMonitoring()
        If CustomizationHandler.GetInstance().IsEnabled("AM_ABS") Then
            GaldeRix.AbsBridge.OpenConnection()
        End If
    End Sub

    Public Sub StopStraightCanMonitoring()
        If CustomizationHandler.GetInstance().IsEnabled("AM_ABS") Then
            GaldeRix.AbsBridge.ExitDiagnosticMode()
            GaldeRix.AbsBridge.Open = False
        End If
    End Sub

    ''' <summary>
    ''' Replaces the "[x]" placeholder in tagBase with each index to produce the per-command tag
    ''' names; with CANABS_CommandCount at zero the list is left empty.
    ''' </summary>
    Private Sub GenerateCommandTags(tagBase As String)
        '   Build the list.
        If CANABS_PLC_Messages Is Nothing Then CANABS_PLC_Messages = New List(Of String)
        '   Clear the list
        CANABS_PLC_Messages.Clear()
        '   Iterate through the count and initialize the list.
        For i = 0 To CANABS_CommandCount - 1
            Dim tag = ""
            ' LOGIX tags keep array brackets ("[3]"), while other PLC types use the bare index
            ' appended in place of the placeholder ("3").
            If CANABS_PLCType = "LOGIX" Then
                tag = tagBase.Replace("[x]", $"[{i}]")
            Else
                tag = tagBase.Replace("[x]", $"{i}")
            End If

            CANABS_PLC_Messages.Add(tag)
        Next
    End Sub

    Private Sub CANABS_MonitorLoop(sender As Timers.Timer, e As EventArgs)
        ' Stopping the timer for the whole pass, and restarting it in Finally, keeps ticks from
        ' overlapping even when this pass sleeps for seconds or a minute.
        sender.Stop()
        Dim CMTag As Components.Tags.Tag = AllBeltadorTaglist.Tag(CANABS_PLC_Message_Tag)
        Try
            ' Both statements must evaluate to True for the loop to talk to the bus; if either is
            ' False, an open link is torn down in the Else branch below.
            Dim EnableStepParse As Boolean = CBool(RegularExpression.Parse(CANABS_EnableStepParseStatement, Nothing))
            Dim EnableSequenceParse As Boolean = CBool(RegularExpression.Parse(CANABS_EnableSequenceParseStatement, Nothing))
            If EnableStepParse AndAlso EnableSequenceParse Then
                If CANABS_ExtensiveLogging Then
                    Try
                        AllBeltadorLog.AddLogItem($"ISO 15765 - StepParseResult And SequenceParseResult Are True, Evaluating", LogItem.DataservEvents.CustomizationCheckpoint, 5, LogLevel.Info)
                    Catch ex As Exception

                    End Try

                End If
                ' Opening the pass-through link is done once; if it fails, the com-error tag is
                ' set and the thread waits 60 seconds before the next tick retries.
                If Not CANABS_WasEnabled Then
                    Dim retMsg As String = "Success"
                    '   Opening is a one time operation to establish the links.
                    Dim ret = m15765_Declarations.OpenPassThruSession(CANABS_RequestBytes, retMsg)
                    If retMsg.Equals("Success", StringComparison.CurrentCultureIgnoreCase) Then
                        CANABS_WasEnabled = True
                    Else
                        CANABS_ReportComFailure(retMsg)
                        Threading.Thread.Sleep(60000)
                    End If
                End If

                ' A session is attempted on every tick until one succeeds, so a failed session
                ' start is retried about every 100 ms.
                If CANABS_WasEnabled AndAlso Not CANABS_SessionStarted Then
                    CANABS_SessionStarted = CANABS_BeginSession()
                End If

                If CANABS_SessionStarted AndAlso CANABS_WasEnabled Then

                    If CANABS_ExtensiveLogging Then
                        Try
                            ' The message-text lookup here can throw when the tag value is out of
                            ' range; the Catch logs that and the main logic continues.
                            AllBeltadorLog.AddLogItem($"Checking State:{vbNewLine}" &
                                                      $"MessageTag Value : '{CMTag.Value}'{vbNewLine}" &
                                                      $"Last Value: '{CANABS_LastMessageValue}'{vbNewLine}" &
                                                      $"Message Text: '{AllBeltadorTaglist.Tag(CANABS_PLC_Messages(CMTag.Value)).Value}'", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)


                        Catch ex As Exception
                            AllBeltadorLog.AddLogItem($"Could Not Check State.", LogItem.DataservEvents.CustomizationNotice, ex.Message, ex.StackTrace, LogLevel.Info)
                        End Try

                    End If


                    '   If the message has been updated...
                    If CMTag IsNot Nothing AndAlso CMTag.Value IsNot Nothing Then
                        ' A Nothing previous value counts as a change, so the first value read
                        ' after start-up is processed.
                        If CANABS_LastMessageValue Is Nothing OrElse Not CMTag.Value.Equals(CANABS_LastMessageValue) Then
                            '   Faults can occur with a value of 0, since that's typically the end of the list.
                            If CMTag.Value > 0 AndAlso
                                   CMTag.Value < CANABS_CommandCount Then
                                ' The message tag's value picks the tag that holds the request
                                ' text, for example a value of 3 reads the tag named by
                                ' CANABS_PLC_Messages(3).
                                Dim MessageTextTag = AllBeltadorTaglist.Tag(CANABS_PLC_Messages(CMTag.Value))
                                If MessageTextTag.Value IsNot Nothing Then

                                    Dim CommandSuccess As Boolean = False

                                    ' The PLC text is sent as the request bytes, with "6F 00 02
                                    ' 03" treated as the positive reply prefix and "7F 2F" as the
                                    ' negative one.
                                    Dim isoRequest As New ISO15765Request(MessageTextTag.Value, "6F 00 02 03", "7F 2F", 1000, Guid.NewGuid.ToString(), $"send - {MessageTextTag.Value}")
                                    Dim SendResult = CANABS_SendMessage(isoRequest)

                                    AllBeltadorLog.AddLogItem($"Send - '{MessageTextTag.Value}' was '{IIf(SendResult, "Good", "Bad")}'.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)

                                    If SendResult Then

                                        ' Passing True lets a positive reply write 1 to the
                                        ' acknowledgement tag; a failure writes 2 through
                                        ' CANABS_ReportCommandFailure either way.
                                        Dim GetResponseResult = CANABS_GetResponse(isoRequest, True)
                                        CommandSuccess = GetResponseResult

                                    End If

                                    If Not CommandSuccess Then
                                    End If
                                End If

                            End If
                            ' Recorded even when the value was out of range or the send failed, so
                            ' the same value is not retried until the PLC changes it.
                            CANABS_LastMessageValue = CMTag.Value
                        End If
                    End If

                    ' Keep-alive runs only when no send has been attempted for over 100 ms; any
                    ' command sent on this tick postpones it, because sending stamps
                    ' CANABS_LastSendTime.
                    If (Now() - CANABS_LastSendTime).TotalMilliseconds > 100 Then
                        Dim KeepAliveSuccess As Boolean = False
                        ' Tester-present style request; success is logged only when extensive
                        ' logging is on, and it never writes the PLC acknowledgement tag.
                        Dim isoRequest As New ISO15765Request($"3E 00", "7E 00", "7F 3E", 100, Guid.NewGuid.ToString(), "KEEP Alive")
                        Dim SendResult = CANABS_SendMessage(isoRequest)
                        If SendResult Then
                            '   So sometimes, in pauses in customer monitoring GetTelegram I suppose, the C# com wrapper apparently seems
                            '   to loose track of the outbound message or something.
                            '   So we lose the opportunity to match the response to the request... to overcome this, the log
                            '   file Beltador Link object will take note of CAN traffic to match the incoming to the outgoing.
                            '   We'll just log here.
                            Dim responseSuccess = CANABS_GetResponse(isoRequest, False)
                            KeepAliveSuccess = responseSuccess
                        End If
                        ' A failed keep-alive waits three seconds, frees the library and clears
                        ' both flags, so the next tick reopens the link and restarts the session.
                        If Not KeepAliveSuccess Then
                            '   This can also occur when the drive is powered off or Ignition power is lost.
                            Threading.Thread.Sleep(3000)
                            FreeLibraryAndFunctions()
                            CANABS_WasEnabled = False
                            CANABS_SessionStarted = False
                        End If
                    End If


                End If
            Else
                ' When the enable statements go False, an open link is released after a
                ' three-second wait; nothing happens if the link was never opened.
                If CANABS_WasEnabled Then
                    Threading.Thread.Sleep(3000)
                    m15765_Declarations.FreeLibraryAndFunctions()
                    CANABS_WasEnabled = False
                    CANABS_SessionStarted = False
                End If
            End If


        Catch ex As Exception
            ' Any exception in the pass is logged here; the flags are left as they were and the
            ' timer still restarts in Finally.
            AllBeltadorLog.AddLogItem("ISO 15765 Failed During Loop.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, 5, LogLevel.Info)
        Finally
            sender.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Writes 1 to the com-error tag so the PLC can see a link failure; if the tag name does not
    ''' resolve, it only logs, and any exception is swallowed.
    ''' </summary>
    Private Sub CANABS_ReportComFailure(message As String)
        Try
            AllBeltadorLog.AddLogItem($"ISO 15765 - Com Error : {message}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Dim COMErrorTag As Components.Tags.Tag = AllBeltadorTaglist.Tag(CANABS_PLC_ComErrorTag)
            If COMErrorTag Is Nothing Then
                AllBeltadorLog.AddLogItem($"ISO 15765 - Com Error Tag '{CANABS_PLC_ComErrorTag}' is Nothing, cannot report.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Else
                COMErrorTag.Value = 1
                WriteSpecificTag(COMErrorTag)
                AllBeltadorLog.AddLogItem($"ISO 15765 - Com Error Tag '{CANABS_PLC_ComErrorTag}' Set to '1'.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes 2 to the acknowledgement tag; CANABS_ReportCommandSuccess writes 1 to the same tag,
    ''' so the PLC reads 1 for OK and 2 for error.
    ''' </summary>
    Private Sub CANABS_ReportCommandFailure(message As String)
        Try

            AllBeltadorLog.AddLogItem($"ISO 15765 - Command Error : {message}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Dim CommandAckTag As Components.Tags.Tag = AllBeltadorTaglist.Tag(CANABS_PLC_Ack_Tag)
            If CommandAckTag Is Nothing Then
                AllBeltadorLog.AddLogItem($"ISO 15765 - Command Error Tag '{CANABS_PLC_Ack_Tag}' is Nothing, Cannot Write.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Else
                CommandAckTag.Value = 2
                WriteSpecificTag(CommandAckTag)
                AllBeltadorLog.AddLogItem($"ISO 15765 - Command Error Tag '{CANABS_PLC_Ack_Tag}' Set to '2'.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Always logs the success, but writes to the PLC only when sendToPLC is True, which keeps
    ''' session, login and keep-alive replies off the acknowledgement tag.
    ''' </summary>
    Private Sub CANABS_ReportCommandSuccess(message As String, sendToPLC As Boolean)
        AllBeltadorLog.AddLogItem($"ISO 15765 - Command Success : {message}", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
        If sendToPLC Then
            Dim CommandAckTag As Components.Tags.Tag = AllBeltadorTaglist.Tag(CANABS_PLC_Ack_Tag)
            If CommandAckTag Is Nothing Then
                AllBeltadorLog.AddLogItem($"ISO 15765 - Command Error Tag '{CANABS_PLC_Ack_Tag}' is Nothing, Cannot Write.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Else
                CommandAckTag.Value = 1
                WriteSpecificTag(CommandAckTag)
                If CANABS_ExtensiveLogging Then
                    AllBeltadorLog.AddLogItem($"ISO 15765 - Command Tag '{CANABS_PLC_Ack_Tag}' Set to '1'.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the session request and, when CANABS_PerformLogin is set, the seed request; a positive
    ''' seed reply chains the key exchange inside CANABS_GetResponse, so the result covers the whole
    ''' login.
    ''' </summary>
    Private Function CANABS_BeginSession() As Boolean
        Dim ret As Boolean = False
        '   Initial CmdSent ..
        Dim isoRequest As New ISO15765Request(CANABS_SessionRequest, CANABS_PositiveSessionResponse, "7F 10", 1000, Guid.NewGuid.ToString(), "StartSession")
        Dim SendResult = CANABS_SendMessage(isoRequest)
        Dim SessionSuccessfullyBegun As Boolean = False
        If SendResult Then
            SessionSuccessfullyBegun = CANABS_GetResponse(isoRequest, False)
        End If


        ' When login is not required, the session reply alone decides the result; when it is
        ' required, the result comes from the seed/key exchange instead.
        If SessionSuccessfullyBegun AndAlso CANABS_PerformLogin Then
            '   If we're actually doing a session where we log-in, continue with the following:
            Dim isoSeedRequest As New ISO15765Request($"27 03", $"67 03", $"7F 27", 2000, Guid.NewGuid.ToString(), "Login")
            Dim SeedRequestResult As Boolean = CANABS_SendMessage(isoSeedRequest)
            Dim SeedResponseSuccess As Boolean = False
            If SeedRequestResult Then
                SeedResponseSuccess = CANABS_GetResponse(isoSeedRequest, False)
            End If
            ret = SeedResponseSuccess
        Else
            ret = SessionSuccessfullyBegun
        End If
        AllBeltadorLog.AddLogItem($"ISO 15765 - Session Begin Result '{ret}''.", LogItem.DataservEvents.CustomizationNotice, 5, LogLevel.Info)
        Return ret

    End Function

    ''' <summary>
    ''' Sends the request prefixed with the request identifier, for example "18 DA 0B F9 3E 00";
    ''' returns False when the text cannot be turned into bytes or the send fails.
    ''' </summary>
    Private Function CANABS_SendMessage(request As ISO15765Request) As Boolean
        Dim msg = m15765_Declarations.GetBytesFromString($"{CANABS_RequestIdentifier} {request.Request}")
        If msg Is Nothing Then
            CANABS_ReportCommandFailure($"'{CANABS_RequestIdentifier} {request.Request}' could not be processed.")
            Return False
        End If
        ' Stamped before the send, so failed attempts also reset the keep-alive interval in
        ' CANABS_MonitorLoop.
        CANABS_LastSendTime = Now
        Dim ulRet As UInteger = 0
        Dim retMessage As String = ""

        Dim Success = m15765_Declarations.SendMessage(msg, ulRet, retMessage)

        If Not Success Then

            ' The 250000 fallback and the single retry happen only when the baud was 500000; a
            ' failure at any other baud goes straight to the failure branch.
            If m15765_Declarations.ulProtocolBaud = 500000ul Then
                '   The customer is complaining that the Tetra CAN drivers appear to be
                '   putting hte CAN chip into passive mode occasionally.
                '   This will automatically switch to 250,000 baud, and if it works,
                '   will subsequently set the baud back to 500,000 periodically.
                m15765_Declarations.ulProtocolBaud = 250000
                m15765_Declarations.SetBaudRate(m15765_Declarations.ulProtocolBaud)
                Threading.Thread.Sleep(3000)
                Success = m15765_Declarations.SendMessage(msg, ulRet, retMessage)
            End If

        End If

        If Success Then


        Else

            ' A failed send reports the error, frees the library and clears both flags, so a later
            ' tick rebuilds the link and the session.
            CANABS_ReportCommandFailure($"Tx: [{CANABS_RequestIdentifier}] {request.Request} - Failed, ulRet = '{ulRet}', Msg: '{retMessage}'")
            FreeLibraryAndFunctions()
            CANABS_WasEnabled = False
            CANABS_SessionStarted = False
        End If
        Return Success

    End Function

    '   With the async stuff there was the sense that we could be sending entries for the same GUID
    '   routinely - that led to stacking results of BSE and NRC - this was tackled in the BeltadorLink object
    '   for CANABS customization, so that is used for reporting all messages.

    Private Function CANABS_GetResponse(request As ISO15765Request, Optional PLCSend As Boolean = False) As Boolean

        ' Starts True, so a reply that matches neither the positive nor the negative prefix still
        ' counts as success.
        Dim ret As Boolean = True
        Dim pm As m15765_Declarations.PASSTHRU_MSG = m15765_Declarations.ReadMessage()
        Dim counter = 0
        Try

            ' Polls every 25 ms and gives up after 100 retries past the first read, so roughly 2.5
            ' seconds of waiting before returning False.
            While pm.Data Is Nothing
                Threading.Thread.Sleep(25)         '   Get Our Response, if any, from the head guy.
                pm = m15765_Declarations.ReadMessage()
                counter += 1

                If counter > 100 Then
                    ret = False
                    AllBeltadorLog.AddLogItem($"ISO 15765 - Failed to Read Message In 2500 seconds, abandoning.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Return ret
                End If
            End While

            If pm.Data IsNot Nothing Then

                ' A message object with a zero DataSize is reported to the PLC as a command error
                ' rather than treated as no reply.
                If pm.DataSize = 0 Then
                    CANABS_ReportCommandFailure("Message is empty: " & If(pm.Data IsNot Nothing, "Data is zero-length", "Data is nothing"))
                    ret = False
                    Return ret
                End If

                '   Now, let's get a hex string of bytes
                Dim hs = m15765_Declarations.GetHexStringFromBytes(pm.Data, pm.DataSize)

                ' Strips the response identifier for prefix matching, for example "18 DA F9 0B 50
                ' 40" becomes "50 40", which matches a positive prefix of "50 40".
                Dim removeResponseIdentifier = Replace(hs, $"{CANABS_ResponseIdentifier} ", "")

                Dim ConsequentRequest As ISO15765Request = Nothing

                '   Start over from the top if we already had a response
                If hs <> CANABS_RequestIdentifier Then
                    '   The 'down below' comparisons require the Message ID as part of the string,
                    '   so add the identifier back in here.
                    hs = Replace(hs, CANABS_ResponseIdentifier, $"[{CANABS_ResponseIdentifier}] ")

                    ' The positive prefix is tested first, so it decides the outcome when both
                    ' prefixes could match.
                    If removeResponseIdentifier.StartsWith(request.PositiveResponse) OrElse removeResponseIdentifier.StartsWith(request.NegativeResponse) Then

                        If removeResponseIdentifier.StartsWith(request.PositiveResponse) = False Then
                            ' Overwrites a text file in the current working directory with the
                            ' reply each time a negative reply arrives, keeping only the latest
                            ' one.
                            System.IO.File.WriteAllText("SecuritySeedResponse.txt", removeResponseIdentifier & vbNewLine & $"Positive Response Starts With '{request.PositiveResponse}'")
                        End If
                        ' Only a positive reply to the seed request "27 03" creates a follow-up
                        ' key request; every other request ends here.
                        If request.Request = "27 03" AndAlso removeResponseIdentifier.StartsWith(request.PositiveResponse) Then
                            '   Check for the need to log in.
                            ConsequentRequest = GenerateLoginRequest(request, pm)

                        Else

                        End If


                        If removeResponseIdentifier.StartsWith(request.NegativeResponse) Then
                            '   The request failed.
                            ret = False
                            CANABS_ReportCommandFailure(
                                $"{request.Request} - Failed.{vbNewLine}" &
                                $"Response: {hs}")
                        Else
                            ' Keep-alive successes ("3E 00") are reported only with extensive
                            ' logging on; all other successes are reported, and sent to the PLC
                            ' when PLCSend is True.
                            If request.Request.Equals("3E 00") = False OrElse CANABS_ExtensiveLogging Then
                                CANABS_ReportCommandSuccess(
                                    $"{request.Request} - Success.{vbNewLine}" &
                                    $"Response: {hs}", PLCSend)
                            End If
                        End If

                    End If

                    ' The key request is sent and its own reply read recursively, so the seed
                    ' request's result becomes the result of the key exchange.
                    If ConsequentRequest IsNot Nothing Then
                        Dim sendResult = CANABS_SendMessage(ConsequentRequest)
                        If sendResult Then
                            ret = CANABS_GetResponse(ConsequentRequest, PLCSend)
                        Else
                            ret = False
                        End If

                    Else

                    End If
                Else
                    '   We have the same message, start over and look for responses.
                    Return CANABS_GetResponse(request, PLCSend)
                End If
            End If
        Catch ex As Exception
            ret = False
            AllBeltadorLog.AddLogItem($"ISO 15765 Failed During Get Response for request '{request.Request}'.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Builds the key request from the seed reply; the seed is read from data bytes 6 to 9, after
    ''' the four identifier bytes and the two reply bytes "67 03".
    ''' </summary>
    Private Function GenerateLoginRequest(R As ISO15765Request, msg As m15765_Declarations.PASSTHRU_MSG) As ISO15765Request


        '   ID = CAN ID DA 0B FA|27 03 00 00 00 67 03 00 00
        Dim seed As String = ""
        ' Each byte becomes two upper-case hex digits, so four bytes give an eight-character seed
        ' string.
        For i As Integer = 6 To 9

            seed &= msg.Data(i).ToString("X2")
        Next

        '   Update the initial request to show it's been responded to.
        R.Responded = True

        ' The key string is split into four two-character pairs, for example "A1B2C3D4" gives "27
        ' 04 A1 B2 C3 D4"; a shorter key gives shorter or empty pairs.
        Dim ReturnedKey As String = m15765_Declarations.GetSecurityKey(seed)
        '   Next we'd want to "Key" response from the head unit.
        Dim keyRequest As String = "27 04 " & Mid(ReturnedKey, 1, 2) & " " &
          Mid(ReturnedKey, 3, 2) & " " & Mid(ReturnedKey, 5, 2) & " " & Mid(ReturnedKey, 7, 2)
        R.Responded = True
        ' Keeps the original GUID and command, so the key exchange is logged as part of the same
        ' request, and expects "67 04" for a positive reply.
        Dim ret As New ISO15765Request(keyRequest, "67 04", "7F 27", 2000, R.GUID, R.Command)
        Return ret
    End Function

#End Region

#Region " Manual Actions"
    ''' <summary>
    ''' Registers the manual operations of both customizations in a fixed order.
    ''' </summary>
    Sub AddManualOperations()

        AddManualOperations_BrineNexValveOperations()
        AddManualOperations_MelremexFendenoTetraCOMMS()

    End Sub

    ''' <summary>
    ''' Loads the recipe-test settings only when that customization is enabled and has data,
    ''' assigning six fields by position.
    ''' </summary>
    Public Sub AddCustomVariables()

        If CustomizationHandler.GetInstance().IsEnabled("BrinenexRecipeTest") AndAlso
                CustomizationHandler.GetInstance().GetCustomization("BrinenexRecipeTest").CustomData <> "" Then
            ' Split keeps empty fields, so every "|" advances the position; fewer than six fields
            ' throws when a later index is read.
            Dim BrinenexRecipeTestData() As String = Split(CustomizationHandler.GetInstance().GetCustomization("BrinenexRecipeTest").CustomData, "|")

            BrineNexInficon_RetestTag = BrinenexRecipeTestData(0)
            BrineNexInficon_PassFailTag = BrinenexRecipeTestData(1)
            BrineNexInficon_CircuitName = BrinenexRecipeTestData(2)
            BrineNexInficon_CycleName = BrinenexRecipeTestData(3)
            BrineNexInficon_StepNumberTag = BrinenexRecipeTestData(4)
            BrineNexInficon_StepToBegin = BrinenexRecipeTestData(5)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Starts each enabled customization; the ABS branch must give the bridge its tag list, log and
    ''' write delegate before attaching the receive handler.
    ''' </summary>
    Public Sub AddCustomActions()
        If CustomizationHandler.GetInstance.IsEnabled("GalradexWorkOrderImport") Then
            StartGalradexImportTimer()
        End If
        If CustomizationHandler.GetInstance.IsEnabled("OptionCodes") Then
            DataservOptionCodes.DataservOptionCodes.modOptionCodes.BeginImport()
        End If

        If CustomizationHandler.GetInstance.IsEnabled("AM_ABS") Then
            GaldeRix.AbsBridge.Tags = AllBeltadorTaglist
            GaldeRix.AbsBridge.BeltadorLog = Log.GetInstance
            GaldeRix.AbsBridge.WriteSpecificTag = New Func(Of Components.Tags.Tag, Integer)(AddressOf WriteSpecificTag)

            Dim ABSCustomization As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("AM_ABS")
            ' Empty fields are removed here, so "A||B" still gives "A" as the command tag and "B"
            ' as the result tag; fewer than two fields throws.
            Dim customizationComponents() As String = ABSCustomization.CustomData.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

            GaldeRix.AbsBridge.CommandTag = customizationComponents(0)
            GaldeRix.AbsBridge.ResultTag = customizationComponents(1)

            AddHandler GaldeRix.AbsBridge.OnMessageReceived, AddressOf AbsMessageReceived
        End If


    End Sub

    ''' <summary>
    ''' Decodes each ABS reply by locating the first header byte and checking the addressing byte
    ''' after it. The service byte three positions after the header then decides the outcome. A
    ''' match to the last command plus 0x40 writes 1 to the result tag, 0x7F writes 2 and
    ''' reconnects, and anything else may trigger a reconnect.
    ''' </summary>
    Private Sub AbsMessageReceived(obj As Object, args As GaldeRix.AbsResponseArgs)

        Dim Header As Byte = &HFA   ' 250
        Dim Addressing As Byte = &HB    ' 11
        Dim NegResponse As Byte = &H7F  ' 127
        Dim BadCommand As Byte = &H78   '120
        Dim ResponseHeaderIndex = Array.IndexOf(args.ResponseBuffer, Header)

        ' Requires at least five bytes after the header, because the checks below read up to
        ' header + 5 (the service byte at header + 3, plus two more).
        If ResponseHeaderIndex < 0 OrElse ResponseHeaderIndex + 5 >= args.ResponseBuffer.Length Then
            Return
        End If

        ' Buffers whose byte after the header is not the addressing byte are ignored; otherwise
        ' the index moves to the service byte, for example header at 2 means service byte at 5.
        If args.ResponseBuffer(ResponseHeaderIndex + 1) = Addressing Then
            ResponseHeaderIndex = ResponseHeaderIndex + 3
        Else
            Return
        End If

        If args.ResponseBuffer(ResponseHeaderIndex) = GaldeRix.Tools.LastCommand + &H40 Then
            Console.WriteLine()
        End If

        ' Positive replies echo the command code plus 0x40, for example a last command of &H2F is
        ' confirmed by &H6F; a third byte equal to BadCommand excludes the reply.
        If args.ResponseBuffer(ResponseHeaderIndex) = GaldeRix.Tools.LastCommand + &H40 AndAlso Not args.ResponseBuffer(ResponseHeaderIndex + 2) = BadCommand Then
            ' good response
            Dim Tag = AllBeltadorTaglist.Tag(GaldeRix.AbsBridge.ResultTag)
            If Tag IsNot Nothing Then
                Tag.Value = 1
            End If
            ' The write happens even when the tag lookup returned Nothing; only the value
            ' assignment is guarded.
            WriteSpecificTag(AllBeltadorTaglist.Tag(GaldeRix.AbsBridge.ResultTag))
            AllBeltadorLog.AddLogItem("Good command: " + GaldeRix.Tools.GetHexStringFromBytes(args.ResponseBuffer), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
        ElseIf args.ResponseBuffer(ResponseHeaderIndex) = &H7F AndAlso Not args.ResponseBuffer(ResponseHeaderIndex + 2) = BadCommand Then
            ' bad response
            AllBeltadorLog.AddLogItem("Bad command: " + GaldeRix.Tools.GetHexStringFromBytes(args.ResponseBuffer), LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Dim Tag = AllBeltadorTaglist.Tag(GaldeRix.AbsBridge.ResultTag)
            If Tag IsNot Nothing Then
                Tag.Value = 2
            End If
            WriteSpecificTag(AllBeltadorTaglist.Tag(GaldeRix.AbsBridge.ResultTag))

            '   If bad, pass the fact that it's bad to the larger customization for Flushing
            GaldeRix.AbsBridge.ErrorReceived(args.ResponseBuffer(ResponseHeaderIndex + 2))

            Try
                ' Exits diagnostic mode and reopens the bridge after an error reply; any exception
                ' during the restart is swallowed so the handler never throws.
                GaldeRix.AbsBridge.ExitDiagnosticMode()
                GaldeRix.AbsBridge.OpenConnection()

            Catch
            End Try

        ElseIf args.ResponseBuffer(ResponseHeaderIndex + 2) = &H22 Then
            '   Restart the DPA after ECU Reset.
            Try
                ' Only reached when neither earlier branch matched; the bridge is closed and
                ' reopened, and a failed reopen is logged.
                GaldeRix.AbsBridge.ExitDiagnosticMode()

                If Not GaldeRix.AbsBridge.OpenConnection() Then
                    AllBeltadorLog.AddLogItem("Unable to open DPA after 0x22 - Conditions not met!!!", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                End If
            Catch
            End Try

        End If

    End Sub
End Module
