Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports AlveZa.Components
Imports AlveZa.Components.Communications
Imports AlveZa.Global
Imports AlveZa.Global.Models

Public Module modFileUpload

    ''' <summary>
    ''' One instance watches one configuration: it polls the trigger tag and issues a file upload
    ''' request when the tag changes to the trigger value.
    ''' </summary>
    Private Class FileUploadConfigMonitor
        Implements IDisposable

        Private _Configuration As FileUploadConfiguration
        ''' <summary>
        ''' Cancelled by Dispose or after a loop error, stopping only this monitor.
        ''' </summary>
        Public ReadOnly cts As New CancellationTokenSource
        ''' <summary>
        ''' The module-wide source shared by every monitor; cancelling it stops them all.
        ''' </summary>
        Public ReadOnly GlobalCTS As CancellationTokenSource = Nothing
        ''' <summary>
        ''' Starts as an empty string, so a trigger tag already equal to the trigger value fires on
        ''' the first poll.
        ''' </summary>
        Private _LastValue As Object = String.Empty
        Private _monitorTask As Task = Nothing

        Public Sub New(config As FileUploadConfiguration, ByRef GlobalCancelationSource As CancellationTokenSource)
            _Configuration = config
            Me.GlobalCTS = GlobalCancelationSource
            ' MonitorLoop is an Async Sub, so this task finishes at the loop's first Await; the
            ' loop then carries on alone and stops only through the two tokens.
            _monitorTask = New Task(Sub() MonitorLoop())
            _monitorTask.Start()
        End Sub

        ''' <summary>
        ''' Read again on every poll, so setting a new configuration changes the tags and values
        ''' used on the next pass.
        ''' </summary>
        Public Property Configuration As FileUploadConfiguration
            Get
                Return _Configuration
            End Get
            Set(value As FileUploadConfiguration)
                _Configuration = value
            End Set
        End Property

        ' To detect redundant calls
        Private disposedValue As Boolean


        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The loop notices the cancel only at its next condition check, up to about 50
                    ' ms later.
                    cts.Cancel()
                    _monitorTask.Dispose()
                    _monitorTask = Nothing
                End If
                Me.disposedValue = True
            End If
        End Sub

        Private Async Sub MonitorLoop()
            While Not GlobalCTS.Token.IsCancellationRequested AndAlso Not cts.Token.IsCancellationRequested
                Await Task.Delay(TimeSpan.FromMilliseconds(50))
                Try
                    Dim triggerTag = AllDataservTaglist.Tag(Configuration.TriggerTag)
                    ' Fires on a change into the trigger value: with a trigger value of 1, the tag
                    ' going 0 to 1 fires once, staying at 1 does not, and 1 to 0 to 1 fires again.
                    If Not triggerTag.Value.Equals(_LastValue) AndAlso triggerTag.Value = RegularExpression.Parse(Configuration.TriggerValue, Nothing) Then
                        Dim statement = RegularExpression.Parse(Configuration.TriggerKeyStatement, Nothing)
                        ' The request carries the parsed key statement together with the
                        ' configuration's root path, browse path and acknowledge tag.
                        modFileUpload.IssueFileUploadRequest(New FileUploadRequest(statement, Configuration.RootPath, Configuration.DefaultBrowsePath, Configuration.AcknowledgeTag))
                    End If
                    ' Updated on every poll, fired or not, so the change test always compares
                    ' against the previous poll.
                    _LastValue = triggerTag.Value
                Catch ex As Exception
                    AllDataservLog.AddLogItem("File Upload Request Monitor Loop encountered an error. Monitor is exiting.", LogItem.DataservEvents.RequestHandleFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    ' Any error, such as the trigger tag no longer existing, ends this monitor
                    ' only; it stays in ConfigMonitors, so a duplicate name is still rejected
                    ' until a reload.
                    Me.cts.Cancel()
                End Try
            End While
        End Sub
    End Class

    Dim _cts As New CancellationTokenSource
    ''' <summary>
    ''' Guards changes to the configuration collection; CollectionChanged is raised inside Add and
    ''' Clear, so monitor creation and disposal also run under this lock.
    ''' </summary>
    Dim _configLock As New Object
    Dim WithEvents _AllFileUploadConfigs As New ObservableCollection(Of FileUploadConfiguration)
    ''' <summary>
    ''' Keyed by configuration name, so at most one monitor exists per name.
    ''' </summary>
    Dim ConfigMonitors As New Dictionary(Of String, FileUploadConfigMonitor)

    Public Sub Load()
        SyncLock _configLock
            ' Clear raises a Reset, which disposes every running monitor before the configurations
            ' are read again.
            _AllFileUploadConfigs.Clear()
        End SyncLock
        Dim fileUploadConfigDS = Files.ReadLocalDataSet(Files.FILEUPLOADCONFIGURATION, Files.GetSchema(Files.FILEUPLOADCONFIGURATION))
        For Each row As DataRow In fileUploadConfigDS.Tables("FileUploadConfig").Rows
            SyncLock _configLock
                ' Each Add raises CollectionChanged, so a monitor is created as soon as its row is
                ' added.
                _AllFileUploadConfigs.Add(New FileUploadConfiguration(row))
            End SyncLock
        Next row
    End Sub

    Private Sub FileUploadConfigsChanged(sender As Object, args As Specialized.NotifyCollectionChangedEventArgs) Handles _AllFileUploadConfigs.CollectionChanged
        Select Case args.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each item As FileUploadConfiguration In args.NewItems
                    If ConfigMonitors.ContainsKey(item.Name) Then
                        AllDataservLog.AddLogItem("Duplicate Creation of a File Upload Monitor was Attempted.", LogItem.DataservEvents.LoadConfigFailed, LogLevel.Info)
                        Continue For
                    End If

                    ' An invalid configuration is logged and skipped; it is not checked again
                    ' until the next Load.
                    If Not ValidateConfig(item) Then
                        AllDataservLog.AddLogItem($"File Upload Config {item.Name} is not valid for monitoring.", LogItem.DataservEvents.LoadConfigFailed, LogLevel.Info)
                        Continue For
                    End If

                    ConfigMonitors.Add(item.Name, New FileUploadConfigMonitor(item, _cts))
                Next item
            Case Specialized.NotifyCollectionChangedAction.Remove
            Case Specialized.NotifyCollectionChangedAction.Reset
                For Each monitor As FileUploadConfigMonitor In ConfigMonitors.Values
                    monitor.Dispose()
                Next monitor
                ConfigMonitors.Clear()
        End Select
    End Sub

    ''' <summary>
    ''' The trigger tag must exist; the acknowledge tag is optional, but if one is named it must
    ''' also exist.
    ''' </summary>
    Private Function ValidateConfig(config As FileUploadConfiguration) As Boolean
        Dim retVal As Boolean = True
        If AllDataservTaglist.Tag(config.TriggerTag) Is Nothing Then retVal = False
        If Not String.IsNullOrEmpty(config.AcknowledgeTag) AndAlso AllDataservTaglist.Tag(config.AcknowledgeTag) Is Nothing Then retVal = False
        Return retVal
    End Function

    Public Sub IssueFileUploadRequest(furequest As FileUploadRequest, Optional SpecificClient As Client = Nothing)

        AllDataservLog.AddLogItem("Issue Prompt Request Hit.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        ' The request object travels as Base64 inside the ObjectData column of a response-shaped
        ' dataset.
        Dim furequestSerialized = SerializeToBase64(furequest)

        Dim requestDS As New DataSet
        requestDS.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""DataServ_Response"">    <xs:complexType>      <xs:sequence>        <xs:element name=""Response"">          <xs:complexType>            <xs:sequence>              <xs:element name=""OriginalRequest"" type=""xs:string"" />              <xs:element name=""RequestGUID"" type=""xs:string"" />              <xs:element name=""ResponseStatus"" type=""xs:int"" />              <xs:element name=""ObjectClass"" type=""xs:string"" nillable=""true"" />              <xs:element name=""ObjectVersion"" type=""xs:decimal"" nillable=""true"" />              <xs:element name=""ObjectData"" type=""xs:string"" />              <xs:element name=""ObjectCompressed"" type=""xs:boolean"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

        Dim row = requestDS.Tables("Response").NewRow
        row("OriginalRequest") = "N/A"
        row("RequestGUID") = ""
        ' ObjectClass names the type the receiver should rebuild from ObjectData, and
        ' ObjectCompressed states the data is not compressed.
        row("ResponseStatus") = 1
        row("ObjectClass") = "Global.Models.FileUploadRequest"
        row("ObjectData") = furequestSerialized
        row("ObjectCompressed") = False
        requestDS.Tables("Response").Rows.Add(row)

        Dim clients As New List(Of Client)
        ' This sentinel stands both for no specific client and for a client whose socket is
        ' already disposed.
        Dim disconnectedClient As String = "NOTHING"
        Try
            If SpecificClient IsNot Nothing Then disconnectedClient = SpecificClient.Socket.RemoteEndPoint.ToString()
        Catch ex As ObjectDisposedException
            disconnectedClient = "NOTHING"
        End Try
        ' A specific client whose socket is disposed falls back to a broadcast, so the request
        ' goes to every HMI client instead.
        If SpecificClient IsNot Nothing AndAlso Not disconnectedClient = "NOTHING" Then
            clients.Add(SpecificClient)
        Else
            For Each c As Client In AllDataservClients
                ' Only HMI clients get the broadcast; other client types are skipped.
                If c.Type <> Client.ClientType.HMI Then Continue For
                clients.Add(c)
            Next c
        End If

        ' The whole dataset is serialized again into Base64 and sent as the Message query value of
        ' a GET line.
        Dim GETString = "GET /SendDirect?Message=" & SerializeToBase64(requestDS)

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(GETString)
        For Each c As Client In clients
            Try
                AllDataservLog.AddLogItem($"Sending FileUpload Request To '{c.Socket.RemoteEndPoint.ToString}'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                AllDataservRequests.Add(New Request(c, bytes, Request.PostContentTypes.IsGetNotPost), True)
            Catch ex As ObjectDisposedException
                ' A client whose socket is already disposed is skipped.
            End Try
        Next

    End Sub

End Module
