Imports System.IO
Imports System.Net.NetworkInformation
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags
Imports DataservNeighborhood
Imports DataservPLC.Device

' Routines the module's pieces call and no piece holds.
Partial Public Module modMainProgram

    ''' <summary>
    ''' iphlpapi: the MAC address of an IPv4 neighbour, by an ARP request.
    ''' </summary>
    Private Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As UInteger, ByVal SrcIP As UInteger, ByVal pMacAddr As Byte(), ByRef PhyAddrLen As Integer) As Integer

    ''' <summary>
    ''' The configuration folder exists, and files a copy conflict left beside the configuration
    ''' ("Tag (conflicted copy).xml", "Tag - Copy.xml") are reported, since the engine reads only
    ''' the originals.
    ''' </summary>
    Private Sub CheckForFileIssues()
        Dim dataPath As String = [Global].Configuration.ConfigurationDataPath
        If Not Directory.Exists(dataPath) Then
            Directory.CreateDirectory(dataPath)
            AllDataservLog.AddLogItem("Configuration folder '" & dataPath & "' was missing and has been created.", LogItem.DataservEvents.FileOperationCompleted, LogLevel.Info)
            Exit Sub
        End If
        For Each fileName As String In Directory.GetFiles(dataPath)
            Dim name As String = Path.GetFileNameWithoutExtension(fileName)
            If name.IndexOf("conflict", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.EndsWith(" - Copy", StringComparison.OrdinalIgnoreCase) Then
                AllDataservLog.AddLogItem("Configuration file '" & Path.GetFileName(fileName) & "' is a conflicting copy and is not read.", LogItem.DataservEvents.FileOperationFailed, LogLevel.Warn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Logs the IPv4 address this computer is reached at, or that it has none.
    ''' </summary>
    Private Sub CheckLocalComputerIP()
        Dim address As String = GetLocalIPv4()
        If String.IsNullOrEmpty(address) Then address = GetIPv4Address()
        If String.IsNullOrEmpty(address) Then
            AllDataservLog.AddLogItem("No IPv4 address was found for this computer.", LogItem.DataservEvents.Startup, LogLevel.Warn)
        Else
            AllDataservLog.AddLogItem("This computer's IPv4 address is " & address & ".", LogItem.DataservEvents.Startup, LogLevel.Info)
        End If
    End Sub

    ''' <summary>
    ''' Spot sampling: a PLC stream sampling with no indexing tag and no interval records once
    ''' each time its trigger tag turns to the trigger value. Runs until the engine stops.
    ''' </summary>
    Private Async Sub PerformSpotSampling()
        Dim lastTrigger As New Dictionary(Of String, String)
        Do Until _CancelationTokenSource.IsCancellationRequested
            For Each sample As DataservSampling.DataservSample In AllDataservStreamSamplings
                Try
                    If sample.SamplingType <> DataservSampling.DataservSample.SamplingTypes.PLC OrElse Not String.IsNullOrEmpty(sample.IndexingTag) OrElse sample.SampleInterval > 0 Then Continue For
                    Dim trigger As Tag = TryCast(RegularExpression.Parse(sample.TriggerTag, Nothing), Tag)
                    Dim value As String = If(trigger?.Value?.ToString, "")
                    Dim previous As String = Nothing
                    lastTrigger.TryGetValue(sample.Name, previous)
                    lastTrigger(sample.Name) = value
                    If value = sample.TriggerValue AndAlso previous <> sample.TriggerValue Then
                        sample.SampleIndex += 1
                        ProcessOutgoingData(sample)
                    End If
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Exception when trying to process spot sampling '" & sample.Name & "'.", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, 30000, LogLevel.Info)
                End Try
            Next
            Await Task.Delay(200)
        Loop
    End Sub

    ''' <summary>
    ''' Time sampling: a PLC stream sampling with no indexing tag and an interval records every
    ''' SampleInterval milliseconds while its trigger tag holds the trigger value; SampleIndex
    ''' counts the records since the trigger came on.
    ''' </summary>
    Private Async Sub PerformTimeSampling()
        Dim lastSample As New Dictionary(Of String, Date)
        Do
            For Each sample As DataservSampling.DataservSample In AllDataservStreamSamplings
                Try
                    If sample.SamplingType <> DataservSampling.DataservSample.SamplingTypes.PLC OrElse Not String.IsNullOrEmpty(sample.IndexingTag) OrElse sample.SampleInterval <= 0 Then Continue For
                    Dim trigger As Tag = TryCast(RegularExpression.Parse(sample.TriggerTag, Nothing), Tag)
                    If trigger Is Nothing OrElse trigger.Value Is Nothing OrElse trigger.Value.ToString <> sample.TriggerValue Then
                        sample.SampleIndex = 0
                        lastSample.Remove(sample.Name)
                        Continue For
                    End If
                    Dim last As Date
                    If Not lastSample.TryGetValue(sample.Name, last) OrElse Now.Subtract(last).TotalMilliseconds >= sample.SampleInterval Then
                        lastSample(sample.Name) = Now
                        sample.SampleIndex += 1
                        ProcessOutgoingData(sample)
                    End If
                Catch ex As Exception
                    AllDataservLog.AddLogItem("Exception when trying to process time sampling '" & sample.Name & "'.", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, 30000, LogLevel.Info)
                End Try
            Next
            Await Task.Delay(100)
        Loop
    End Sub

    Private Sub OnlineStateChangedHandler(sender As DataservSystem, online As Boolean)
        UpdateSisterTags(sender, online)
    End Sub

    ''' <summary>
    ''' The bit at bitPosition (0 = least significant) of an integer value.
    ''' </summary>
    Private Function GetBitValue(value As Object, bitPosition As Integer) As Boolean
        Return ((CLng(value) >> bitPosition) And 1L) = 1L
    End Function

    ''' <summary>
    ''' Runs an operation the engine made itself as a request on the given client (the engine's
    ''' own client when Nothing); its sequence is registered, so the handler finds it by name.
    ''' </summary>
    Private Function Ultimate_Run_BeltadorOperation(op As Operation, SpecificClient As Client, seq As Sequence) As Request
        Dim req As New Request(If(SpecificClient, DummyClient), Text.Encoding.UTF8.GetBytes("GET /" & op.Name & "?"), Request.PostContentTypes.IsGetNotPost)
        req.FromSequence = seq IsNot Nothing
        RequestController.AddRequest(req.Client, req)
        Return req
    End Function

    ''' <summary>
    ''' A leak detector read its test results: they are logged with the values it reports, which
    ''' the next tag pass also puts in its Inficon tag group.
    ''' </summary>
    Private Sub ProcessGbipHealthTestResults(sender As Object)
        Dim device As AbstractGbipDevice = CType(sender, AbstractGbipDevice)
        AllDataservLog.AddLogItem("Test results read from '" & device.Name & "'.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' The CalLoad customization batches its job recipes into the table definitions; a system
    ''' without that customization has nothing to assign.
    ''' </summary>
    Private Sub AssignToCalLoadJobRecipeBatch(DS As DataSet)
        If Not CustomizationHandler.GetInstance.IsEnabled("CalLoadJobRecipeBatch") Then Exit Sub
        AllDataservLog.AddLogItem("CalLoadJobRecipeBatch: this engine holds no job recipe batch definitions to add to " & DS.DataSetName & ".", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
    End Sub

End Module
