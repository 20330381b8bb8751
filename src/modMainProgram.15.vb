' Runs the engine's periodic jobs from timer callbacks and also provides a broadcast of a
' screenshot request to HMI clients and a loader for field lookup lists. The jobs cover
' auto-starts, notification display, the output cache sweep, stream sampling and circuit/cycle
' processing. Every job reads and writes the shared global collections and tag values, resolving
' tags through RegularExpression.Parse. Most handlers stop their timer on entry and start it again
' at the end, so ticks cannot overlap. The output cache handler is different: it restarts
' DataTimer only after a sweep that reports no error.
Imports AlveZa.[Global].Functions
Imports AlveZa.[Global].Configuration
Imports AlveZa.Components
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Communications.Management
Imports DataservData
Imports AlveZa.BeltadorData.FileDataOperations
Imports System.Threading
Imports System.Timers
Imports DataservAdministration
Imports DataservParseEngine
Imports DataservCycle

Imports System.ServiceProcess
Imports System.Configuration
Imports DataservCommunications
Imports DataservLog
Imports DataservSecurity
Imports System.IO
Imports BeltadorGlobal

Imports DataservTranslation
Imports DataservComponents
Imports DataservSampling
Imports System.Data.SqlTypes
Imports BeltadorCycle.Requesting
Imports System.Reflection
Imports BeltadorData
Imports DataservAutoDiscovery
Imports BeltadorManualOperations
Imports DataservPLC
Imports System.Runtime.Remoting
Imports DataservGraphics
Imports DataservKeyComponent
Imports DataservScheduledTasks
Imports System.Collections.Concurrent
Imports DataservTetraCOMM
Imports Newtonsoft.Json
Imports DataservPlugin
Imports DataservImport

Partial Public Module modMainProgram

#Region "Global Collections"

  ''' <summary>
  ''' Returns AllDataservStreamSamplings under this name; ProcessStreamSamplings walks the
  ''' collection through this property.
  ''' </summary>
  Public ReadOnly Property AllBeltadorStreamSamplings As DataservSampling.DataservSampleCollection
      Get
          Return AllDataservStreamSamplings
      End Get
  End Property
#End Region


#Region "Global Empty Client"
#End Region

  ''' <summary>
  ''' Request a screen-shot from all currently connected HMI clients.  This allows the BeltaDor Engine to monitor the client starts
  ''' and screens, so operators can know what problems are and see what the end user is seeing.
  ''' </summary>
  Public Sub RequestScreenFromAllHMI(ByVal key As String)
    ' Builds a one-row DataSet in the BeltaDor_Response shape, so the screenshot command reaches
    ' HMI clients packaged like a response message.
    Dim requestDataset As System.Data.DataSet = New System.Data.DataSet

    ' The schema defines a single Response table; Tables("Response") below depends on that element
    ' name. ObjectVersion is nillable, so leaving it unset is valid.
    requestDataset.ReadXmlSchema(New IO.StringReader("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?><xs:schema attributeFormDefault=" & Chr(34) & "unqualified" & Chr(34) & " elementFormDefault=" & Chr(34) & "qualified" & Chr(34) & " xmlns:xs=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & ">  <xs:element name=" & Chr(34) & "BeltaDor_Response" & Chr(34) & ">    <xs:complexType>      <xs:sequence>        <xs:element name=" & Chr(34) & "Response" & Chr(34) & ">          <xs:complexType>            <xs:sequence>              <xs:element name=" & Chr(34) & "OriginalRequest" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " />              <xs:element name=" & Chr(34) & "RequestGUID" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " />              <xs:element name=" & Chr(34) & "ResponseStatus" & Chr(34) & " type=" & Chr(34) & "xs:int" & Chr(34) & " />              <xs:element name=" & Chr(34) & "ObjectClass" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " nillable=" & Chr(34) & "true" & Chr(34) & " />              <xs:element name=" & Chr(34) & "ObjectVersion" & Chr(34) & " type=" & Chr(34) & "xs:decimal" & Chr(34) & " nillable=" & Chr(34) & "true" & Chr(34) & " />              <xs:element name=" & Chr(34) & "ObjectData" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " />              <xs:element name=" & Chr(34) & "ObjectCompressed" & Chr(34) & " type=" & Chr(34) & "xs:boolean" & Chr(34) & " />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
    Dim requestRow As System.Data.DataRow = requestDataset.Tables("Response").NewRow
    requestRow("OriginalRequest") = "N/A"
    requestRow("RequestGUID") = ""
    requestRow("ResponseStatus") = 1
    requestRow("ObjectClass") = "System.String"
    ' The command name and key are joined by a backslash. For example, key "abc" produces
    ' "ScreenShotRequest\abc".
    requestRow("ObjectData") = String.Format("ScreenShotRequest\{0}", key)
    requestRow("ObjectCompressed") = False
    requestDataset.Tables("Response").Rows.Add(requestRow)

    ' Only clients whose Type is HMI are collected into this separate list, and the send loop
    ' works from it.
    Dim AllHMIClients As List(Of Client) = New List(Of Client)

    For i1 As Integer = 0 To AllBeltadorClients.Count - 1
      Dim currentClient As Client = AllBeltadorClients.Item(i1)
      If currentClient.Type = Client.ClientType.HMI Then
        AllHMIClients.Add(currentClient)
      End If
    Next


    ' The whole DataSet is serialized to Base64 and carried in the query string of a GET
    ' /SendDirect line. The same bytes are queued for every HMI client.
    Dim http As String = String.Format("GET /SendDirect?Message={0}", AlveZa.[Global].Functions.SerializeToBase64(requestDataset))
    Dim HTTPData() As Byte
    HTTPData = System.Text.UTF8Encoding.UTF8.GetBytes(http)


    For Each hmiClient As Client In AllHMIClients
      Try
        ' Socket.RemoteEndPoint throws ObjectDisposedException on a closed socket. The Catch below
        ' absorbs it, so one dead client does not stop the broadcast to the rest.
        AllBeltadorLog.AddLogItem(String.Format("Sending Operation Prompt Request To '{0}'", hmiClient.Socket.RemoteEndPoint.ToString), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        AllBeltadorRequests.Add(New Components.Communications.Request(hmiClient, HTTPData, Request.PostContentTypes.IsGetNotPost), True)
      Catch ex As ObjectDisposedException
        ' A client whose socket is already disposed is skipped.
      End Try
    Next
  End Sub
  ''' <summary>
  ''' Stops its own timer while it runs. Every exception inside the Try is caught, so the timer is
  ''' started again at the end of every pass.
  ''' </summary>
  Private Sub ProcessAutoStarts(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    CType(sender, System.Timers.Timer).Stop()

    Dim gotLock As Boolean = False
    Try
      ' TryEnter does not wait. If another thread holds _AutoStartProcessLock, this tick skips the
      ' whole pass and only restarts the timer.
      Monitor.TryEnter(_AutoStartProcessLock, gotLock)

      If gotLock Then
        For Each asg As AutoStart In AllBeltadorAutoStarts
          Dim EvaluationTagValue As String
          ' The evaluation tag may resolve to a Tag object or to a plain value. A Tag contributes
          ' its Value, and anything else is converted with CStr.
          If TypeOf (RegularExpression.Parse(asg.EvaluationTag, Nothing)) Is Tags.Tag Then
            EvaluationTagValue = CType(RegularExpression.Parse(asg.EvaluationTag, Nothing), Tags.Tag).Value.ToString
          Else
            EvaluationTagValue = CStr(RegularExpression.Parse(asg.EvaluationTag, Nothing))
          End If
          Dim EvaluationTagCheckValue As String = RegularExpression.Parse(asg.EvaluationValue, Nothing).ToString

          ' The trigger is examined only while the evaluation tag equals its configured value.
          ' Otherwise LastEvaluationValue is left untouched for this auto-start.
          If EvaluationTagValue = EvaluationTagCheckValue Then
            AllBeltadorLog.AddLogItem(String.Format("Checking Autostart Trigger Values for '{0}'", asg.Name), LogItem.DataservEvents.Checkpoint, 1 * 60 * 1000, LogLevel.Info)

            Dim TriggerTag As Object = RegularExpression.Parse(asg.TriggerTag, Nothing)
            Dim Tagvalue As String
            If TypeOf (TriggerTag) Is Tags.Tag Then
              Tagvalue = CType(TriggerTag, Tags.Tag).Value.ToString
            Else
              Tagvalue = CStr(TriggerTag)
            End If
            Dim CheckValue As String = RegularExpression.Parse(asg.TriggerValue, Nothing).ToString

            If Tagvalue = CheckValue Then
              AllBeltadorLog.AddLogItem(String.Format("Trigger Value matches compare for '{0}'", asg.Name), LogItem.DataservEvents.Checkpoint, 1 * 60 * 1000, LogLevel.Info)
            End If

            ' Starts only on a change into the trigger value. For example, with TriggerValue "1"
            ' and LastEvaluationValue "0", a read of "1" starts the cycle, and further reads of
            ' "1" do nothing. The value must go back to "0" and then return to "1" before it fires
            ' again.
            If Tagvalue = CheckValue AndAlso Tagvalue <> asg.LastEvaluationValue Then
              ProcessAutoStart(asg)
            End If

            ' The trigger reading is stored on every gated tick, whether or not it matched, so the
            ' comparison above always sees the previous reading.
            asg.LastEvaluationValue = Tagvalue
          End If
        Next
      End If
    Catch ex As Exception
      AllBeltadorLog.AddLogItem("Failed to process Auto Starts", LogItem.DataservEvents.AutoStartProcessingFailed, ex.Message, ex.StackTrace, BeltadorLog.LogLevel.Info)
    Finally
      If gotLock Then Monitor.Exit(_AutoStartProcessLock)
    End Try
    CType(sender, System.Timers.Timer).Start()
  End Sub
  ''' <summary>
  ''' Builds a GET /StartCycle query from the auto-start's scan-item mappings and queues it through
  ''' RequestController as a request from DummyClient.
  ''' </summary>
  Private Sub ProcessAutoStart(ByVal ast As AutoStart)
    AllBeltadorLog.AddLogItem(String.Format("Processing autostart for '{0}'", ast.Name), LogItem.DataservEvents.Checkpoint, LogLevel.Info)

    Dim startcycle As String = "GET /StartCycle?"
    ' For "OUTGOING" assignments the IsOutgoing flag is placed ahead of all scan-item pairs.
    If ast.ScanItemAssignment = "OUTGOING" Then startcycle &= "IsOutgoing=True&"

    For idx As Integer = 0 To ast.SourceTags.Count - 1
      Dim sourcetag As AutoStartScanItemSourceTag = ast.SourceTags.Item(idx)
      Dim tagvalue As Object = RegularExpression.Parse(sourcetag.SourceTag, Nothing)
      ' A source tag that parses to Nothing is logged and contributes no pair, but the remaining
      ' mappings are still added.
      If tagvalue Is Nothing Then
        AllBeltadorLog.AddLogItem(String.Format("Autostart mapping is currently invalid, failed to parse '{0}', returned nothing.", sourcetag.SourceTag), LogItem.DataservEvents.AutoStartProcessingFailed, LogLevel.Info)
      Else
        Dim tagdisplay As String
        If TypeOf (tagvalue) Is Tags.Tag Then
          tagdisplay = CType(tagvalue, Tags.Tag).Value.ToString
        Else
          tagdisplay = tagvalue.ToString
        End If
        ' Names and values are both escaped. For example, scan item "Lot No" with value "A&B"
        ' becomes "Lot%20No=A%26B".
        startcycle &= String.Format("{0}={1}", Uri.EscapeDataString(sourcetag.ScanItem), Uri.EscapeDataString(tagdisplay))
        ' The separator depends on the index rather than on whether a pair was added. If the last
        ' mapping is skipped, the query ends in "&".
        If idx <> ast.SourceTags.Count - 1 Then
          startcycle &= "&"
        End If
      End If
    Next

    Dim httpData() As Byte
    httpData = System.Text.UTF8Encoding.UTF8.GetBytes(startcycle)
    ' The same DummyClient is given both to the Request and to AddRequest as its originator.
    Dim req As Request = New Components.Communications.Request(DummyClient, httpData, Request.PostContentTypes.IsGetNotPost)

    RequestController.AddRequest(DummyClient, req)
  End Sub
  ''' <summary>
  ''' Shows one notification at a time through the NOTIFICATION tag group. It sets the Message and
  ''' Active tags, then waits for the Acknowledged tag to become greater than 0.
  ''' </summary>
  Private Sub ProcessNotifications(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    ' These Static values keep their state across ticks. The initial time lies far in the past, so
    ' the three-second gap check below passes on the first run.
    Static LastNotification As Notification = Nothing
    Static LastNotificationTime As Date = Date.Parse("1/1/2000")

    BeltadorNotificationTimer.Stop()

    Dim DateDifference As Integer

    Try
      If LastNotification IsNot Nothing Then
        DateDifference = CInt(DateDiff(DateInterval.Second, LastNotification.DateStarted, Now()))
        ' An acknowledgement counts only after the notification has been shown for at least 2
        ' seconds. An earlier acknowledgement stays in the tag and is handled on a later tick.
        If DateDifference >= 2 AndAlso CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Acknowledged", Nothing), Tags.Tag).Value > 0 Then
          ' Acknowledged is reset to 0 so the next notification needs a fresh acknowledgement.
          CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Acknowledged", Nothing), Tags.Tag).Value = 0
          AllBeltadorNotifications.Remove(LastNotification)
          LastNotification = Nothing
          ClearNotificationRegisters()
          ' Starts the gap timer. If acknowledgement is handled at t=5 s, the next notification
          ' appears no earlier than t=8 s.
          LastNotificationTime = Now()
        End If
      End If

      If LastNotification Is Nothing AndAlso DateDiff(DateInterval.Second, LastNotificationTime, Now()) >= 3 Then

        ' Takes the first unstarted notification in collection order. Exit For ensures only one is
        ' activated per tick.
        For Each notification As Notification In AllBeltadorNotifications
          If Not notification.Started Then
            'Show Notification
            LastNotification = notification
            notification.Started = True
            notification.DateStarted = Now()

            CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Message", Nothing), Tags.Tag).Value = notification.Message
            CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Active", Nothing), Tags.Tag).Value = 1

            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      AllBeltadorLog.AddLogItem("Failed to process Notification", LogItem.DataservEvents.NotificationProcessingFailed, ex.Message, ex.StackTrace, BeltadorLog.LogLevel.Info)
    End Try

    ' Restarts BeltadorNotificationTimer by name rather than through sender. It is reached whether
    ' or not an exception was logged.
    BeltadorNotificationTimer.Start()

  End Sub
  ''' <summary>
  ''' Called only after an acknowledgement. It turns the Active flag off and empties the message so
  ''' HMI displays clear.
  ''' </summary>
  Private Sub ClearNotificationRegisters()
    CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Active", Nothing), Tags.Tag).Value = 0
    CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Message", Nothing), Tags.Tag).Value = ""
  End Sub

  ''' <summary>
  ''' Stops the timer and hands the sweep to the thread pool, so the timer thread returns at once.
  ''' Restarting is left to SweepOutputCache.
  ''' </summary>
  Private Sub ProcessOutputCache(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    CType(sender, System.Timers.Timer).Stop()

    ThreadPool.QueueUserWorkItem(Sub() SweepOutputCache())
  End Sub
  ''' <summary>
  ''' Passes the log, tables, a parse callback and a client-notify callback to the cache agent.
  ''' ErrorDetected is handed to the agent call and is also set by the Catch below.
  ''' </summary>
  Private Sub SweepOutputCache()
    Dim ErrorDetected As Boolean = False

    Try
      DataservData.CacheAgent.GetInstance.ProcessOutputCache(AllBeltadorLog, AllBeltadorTables, AddressOf RegularExpression.FuncParse, ErrorDetected, AddressOf NotifyAllClients)
    Catch ex As Exception
      ErrorDetected = True
      AllBeltadorLog.AddLogItem("Error Processing Output Cache", LogItem.DataservEvents.OutputCacheProcessingFailed, ex.Message, ex.StackTrace, BeltadorLog.LogLevel.Info)
    End Try

    ' Sweeping resumes only through DataTimer.Start. After an error nothing here restarts it, and
    ' all clients are told that output writing has stopped.
    If Not ErrorDetected Then
      DataTimer.Start()
    Else
      NotifyAllClients("An error has occured processing the output cache, all attempts to write output data will cease for this instance of the BeltaDor Engine.  Please review the log for the source of the problem.")
    End If
  End Sub

  ''' <summary>
  ''' Unlike the other handlers, this one does not stop its timer while it runs. Only samples of
  ''' type PLC are examined.
  ''' </summary>
  Private Sub ProcessStreamSamplings(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    For Each sample As DataservSampling.DataservSample In AllBeltadorStreamSamplings
      If sample.SamplingType = DataservSampling.DataservSample.SamplingTypes.PLC Then
        ' A Parse result that is not a Tag makes CType throw. Nothing passes through and is
        ' rejected by the check below.
        Dim TriggerTagValue As Tags.Tag = CType(RegularExpression.Parse(sample.TriggerTag, Nothing), Tags.Tag)

        If TriggerTagValue IsNot Nothing AndAlso TriggerTagValue.Value.ToString = sample.TriggerValue Then
          Dim IndexingTagValue As String = CStr(CType(RegularExpression.Parse(sample.IndexingTag, Nothing), Tags.Tag).Value)

          ' The indexing tag prevents repeat sends. While the trigger holds and the index stays
          ' "42", data is sent once; when the index changes to "43", it is sent again.
          If IndexingTagValue <> sample.LastValue Then
            ProcessOutgoingData(sample)
            sample.LastValue = IndexingTagValue
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Walks every running cycle and every circuit in each. Each circuit gets its own Try blocks, so
  ''' one failing circuit does not stop the others.
  ''' </summary>
  Private Sub ProcessCircuitsAndCycles(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    CType(sender, System.Timers.Timer).Stop()

    If IsVerboseLogging Then
      AllBeltadorLog.AddLogItem("Processing Circuits and Cycles", LogItem.DataservEvents.CyclesAndCircuitsProcessed, 5 * 1000, BeltadorLog.LogLevel.Info)
    End If

    Try
      Dim CurrentCycle As Cycle = Nothing
      Dim CurrentCircuit As Circuit = Nothing
      ' Counting down from the last index keeps the remaining indexes valid if an item at or after
      ' the current position is removed during the pass.
      For CycleIndex As Integer = AllRunningCycles.Count - 1 To 0 Step -1
        CurrentCycle = AllRunningCycles(CycleIndex)

        For CircuitIndex As Integer = CurrentCycle.Circuits.Count - 1 To 0 Step -1
          CurrentCircuit = CurrentCycle.Circuits(CircuitIndex)

          Try
            ' The final-data check runs first, and only when FinalDataTrigger is non-empty. Its
            ' separate Try lets state or step handling still run if it fails.
            If CurrentCircuit.FinalDataTrigger <> "" Then ProcessCircuitIfComplete(CurrentCircuit)
          Catch ex As Exception
            AllBeltadorLog.AddLogItem(String.Format("Failed 'ProcessFinalData' for Circuit '{0}", CurrentCircuit.Name), LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, BeltadorLog.LogLevel.Info)
          End Try

          Try
            ' Exactly one kind of handling runs per circuit per tick. Without a StepNumberTag the
            ' circuit is handled by state, otherwise by step number.
            If CurrentCircuit.StepNumberTag = "" Then
              ProcessCircuitState(CurrentCircuit)
            Else
              ProcessStepNumber(CurrentCircuit)
            End If
          Catch ex As Exception
            AllBeltadorLog.AddLogItem(String.Format("Failed 'ProcessStepNumber' or 'ProcessCircuitState' for Circuit '{0}", CurrentCircuit.Name), LogItem.DataservEvents.CircuitProcessError, ex.Message, ex.StackTrace, BeltadorLog.LogLevel.Info)
          End Try

        Next
      Next
    Catch ex As Exception
      ' Catches failures outside the per-circuit blocks, such as reading the collections. The rest
      ' of the pass is abandoned, but the timer is still restarted.
      AllBeltadorLog.AddLogItem("General error processing Circuits and Cycles", LogItem.DataservEvents.CycleProcessError, ex.Message, ex.StackTrace, BeltadorLog.LogLevel.Info)
    End Try

    CType(sender, System.Timers.Timer).Start()
  End Sub

  ''' <summary>
  ''' Reads IDLookups.xml from the configuration data path on every call, against a fixed schema. It
  ''' compiles the lookups and returns the list for Field, or Nothing if there is none.
  ''' </summary>
  Private Function GetLookupStateForField(ByVal Field As String) As LookupList
    Dim table As System.Data.DataSet = New System.Data.DataSet
    ' The schema allows a ROOT with LOOKUPLIST elements holding a description, one UNKNOWNSTATE,
    ' one SOURCE and any number of ITEM entries. ITEM isDefault defaults to false and isSubmitable
    ' to true.
    table.ReadXmlSchema(New IO.StringReader("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-16" & Chr(34) & "?><xs:schema attributeFormDefault=" & Chr(34) & "unqualified" & Chr(34) & " elementFormDefault=" & Chr(34) & "qualified" & Chr(34) & " xmlns:xs=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & ">  <xs:element name=" & Chr(34) & "ROOT" & Chr(34) & ">    <xs:complexType>      <xs:sequence>        <xs:element name=" & Chr(34) & "LOOKUPLIST" & Chr(34) & ">          <xs:complexType>            <xs:sequence>              <xs:element name=" & Chr(34) & "UNKNOWNSTATE" & Chr(34) & ">                <xs:complexType>                  <xs:attribute name=" & Chr(34) & "display" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "spanish" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "forecolor" & Chr(34) & " type=" & Chr(34) & "xs:int" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "backcolor" & Chr(34) & " type=" & Chr(34) & "xs:int" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                </xs:complexType>              </xs:element>              <xs:element name=" & Chr(34) & "SOURCE" & Chr(34) & ">                <xs:complexType>                  <xs:attribute name=" & Chr(34) & "path" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "parameter1" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "parameter2" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=" & Chr(34) & "unbounded" & Chr(34) & " name=" & Chr(34) & "ITEM" & Chr(34) & ">                <xs:complexType>                  <xs:attribute name=" & Chr(34) & "value" & Chr(34) & " type=" & Chr(34) & "xs:decimal" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "display" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "spanish" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "forecolor" & Chr(34) & " type=" & Chr(34) & "xs:int" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "backcolor" & Chr(34) & " type=" & Chr(34) & "xs:int" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "isDefault" & Chr(34) & " type=" & Chr(34) & "xs:boolean" & Chr(34) & " default=" & Chr(34) & "false" & Chr(34) & " />                  <xs:attribute name=" & Chr(34) & "isSubmitable" & Chr(34) & " type=" & Chr(34) & "xs:boolean" & Chr(34) & " default=" & Chr(34) & "true" & Chr(34) & " />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=" & Chr(34) & "description" & Chr(34) & " type=" & Chr(34) & "xs:string" & Chr(34) & " use=" & Chr(34) & "required" & Chr(34) & " />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

    ' Nothing catches a missing or unreadable file here, so the exception reaches the caller.
    table.ReadXml(AlveZa.[Global].Configuration.ConfigurationDataPath & "IDLookups.xml")

    Dim CompiledLookupCollection As LookupListCollection = AlveZa.[Global].Functions.CompileLookupListCollectionFromDataset(table, New String() {"TABLE"})
    Dim CompiledLookupListForField As LookupList = CompiledLookupCollection.LookupListFor(Field)

    ' Both branches return the lookup result as is, so a field without a list yields Nothing.
    If CompiledLookupListForField Is Nothing Then
      Return Nothing
    Else
      Return CompiledLookupListForField
    End If
  End Function

End Module
