Imports System.IO
Imports AlveZa.Components.Communications
Imports DataservData
Imports AlveZa.Global

Partial Public Module modMainProgram

    ''' <summary>
    ''' This wraps the annotation in a one-row Response DataSet and queues it for the given client,
    ''' or for every HMI client when none is given or its socket is disposed.
    ''' </summary>
    Public Sub IssueTableAnnotation(ByVal RequestedAnnotation As TableAnnotation, Optional SpecificClient As Components.Communications.Client = Nothing)
        'The DataServ server is now issuing a tableannotation message.  For HMI, this should cause the
        'HMI to create a window (if not already available) and display the table.

        AllDataservLog.AddLogItem("Issue Annotation Request Hit.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        Dim Base64EncodedTableAnnotation As String = Functions.SerializeToBase64(RequestedAnnotation)

        Dim dsResponse As New DataSet()
        dsResponse.ReadXmlSchema(New StringReader(My.Resources.Schema_DataservResponse_v3_2))

        'Build the 'response row'.
        Dim drResponse As DataRow = dsResponse.Tables("Response").NewRow()
        drResponse("OriginalRequest") = "N/A"       'This value is intentionally listed as 'N/A'
        drResponse("RequestGUID") = ""              'identify this message as a response.
        drResponse("ResponseStatus") = 1            'This value specifies whether the 'Response' is an 'ACK', 'NACK', 'Timeout', or 'Exception'.
        drResponse("ObjectClass") = "AlveZa.DataservData.TableAnnotation"     'This identifies the Object Class that we are about to send.
        drResponse("ObjectData") = Base64EncodedTableAnnotation   'This is the base64 encoded property collection we are about to send.
        drResponse("ObjectCompressed") = False

        dsResponse.Tables("Response").Rows.Add(drResponse)


        Dim ClientTargetList As New List(Of Client)
        ' "NOTHING" marks that no usable specific client exists. If the given client's socket is
        ' already disposed, the message goes to every HMI client instead of being dropped.
        Dim SpecificClientIP As String = "NOTHING"
        Try
            If SpecificClient IsNot Nothing Then
                ' RemoteEndPoint on a disposed socket throws ObjectDisposedException. Only that
                ' exception is caught here; any other propagates to the caller.
                SpecificClientIP = SpecificClient.Socket.RemoteEndPoint.ToString()
            End If
        Catch ex As ObjectDisposedException
            SpecificClientIP = "NOTHING"
        End Try

        If SpecificClient IsNot Nothing AndAlso SpecificClientIP <> "NOTHING" Then
            ClientTargetList.Add(SpecificClient)
        Else
            ' Only HMI clients receive the broadcast. An empty collection, or one without HMI
            ' clients, sends nothing.
            For Each CurrentClient As Client In AllDataservClients
                Select Case CurrentClient.Type
                    Case Client.ClientType.HMI
                        'The 'select' clients should only be HMI's
                        ClientTargetList.Add(CurrentClient)
                End Select
            Next
        End If

        ' The whole one-row Response DataSet is Base64-encoded again and carried in the query of a
        ' GET line. One byte array is built and shared by every target client.
        Dim GetString As String = "GET /SendDirect?Message=" & Functions.SerializeToBase64(dsResponse)
        Dim ByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(GetString)

        For Each CurrentClient As Client In ClientTargetList
            Try
                AllDataservLog.AddLogItem("Sending TableAnnotation Request To '" & CurrentClient.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                AllDataservRequests.Add(New Request(CurrentClient, ByteArray, Request.PostContentTypes.IsGetNotPost), True)
            Catch ex As ObjectDisposedException
                ' A client whose socket is already disposed is skipped.
            End Try
        Next

    End Sub

    ''' <summary>
    ''' There is no client argument, so the sound always goes to every HMI client.
    ''' </summary>
    Public Sub IssueSoundFromFile(ByVal filePath As String)
        Dim RequestedSound As New DataservSound(filePath)
        IssuePlaySound(RequestedSound)
    End Sub

    ''' <summary>
    ''' This has the same wrapping and targeting as IssueTableAnnotation, with a DataservSound as
    ''' the payload.
    ''' </summary>
    Public Sub IssuePlaySound(ByVal RequestedSound As DataservSound, Optional SpecificClient As Components.Communications.Client = Nothing)

        AllDataservLog.AddLogItem("Issue Sound Hit.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        Dim Base64EncodedTableAnnotation As String = Functions.SerializeToBase64(RequestedSound)

        Dim dsResponse As New DataSet()
        dsResponse.ReadXmlSchema(New StringReader(My.Resources.Schema_DataservResponse_v3_2))

        'Build the 'response row'.
        Dim drResponse As DataRow = dsResponse.Tables("Response").NewRow()
        drResponse("OriginalRequest") = "N/A"       'This value is intentionally listed as 'N/A'
        drResponse("RequestGUID") = ""              'identify this message as a response.
        drResponse("ResponseStatus") = 1            'This value specifies whether the 'Response' is an 'ACK', 'NACK', 'Timeout', or 'Exception'.
        drResponse("ObjectClass") = "AlveZa.DataservSound"     'This identifies the Object Class that we are about to send.
        drResponse("ObjectData") = Base64EncodedTableAnnotation   'This is the base64 encoded property collection we are about to send.
        drResponse("ObjectCompressed") = False

        dsResponse.Tables("Response").Rows.Add(drResponse)

        Dim ClientTargetList As New List(Of Client)


        Dim SpecificClientIP As String = "NOTHING"
        Try
            If SpecificClient IsNot Nothing Then
                SpecificClientIP = SpecificClient.Socket.RemoteEndPoint.ToString()
            End If
        Catch ex As ObjectDisposedException
            SpecificClientIP = "NOTHING"
        End Try

        If SpecificClient IsNot Nothing AndAlso SpecificClientIP <> "NOTHING" Then
            ClientTargetList.Add(SpecificClient)
        Else
            For Each CurrentClient As Client In AllDataservClients
                Select Case CurrentClient.Type
                    Case Client.ClientType.HMI
                        'The 'select' clients should only be HMI's
                        ClientTargetList.Add(CurrentClient)
                End Select
            Next
        End If

        Dim GetString As String = "GET /SendDirect?Message=" & Functions.SerializeToBase64(dsResponse)
        Dim ByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(GetString)

        For Each CurrentClient As Client In ClientTargetList
            Try
                AllDataservLog.AddLogItem("Sending TableAnnotation Request To '" & CurrentClient.Socket.RemoteEndPoint.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                AllDataservRequests.Add(New Request(CurrentClient, ByteArray, Request.PostContentTypes.IsGetNotPost), True)
            Catch ex As ObjectDisposedException
                ' A client whose socket is already disposed is skipped.
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Convert.ToByte limits the result to 0..255, and it returns Object because no return type is
    ''' declared. With base 16 the "0x" prefix is accepted, so "0x1F" gives 31. "256" or "0x100"
    ''' throws OverflowException.
    ''' </summary>
    Private Function StringToInt(ByVal input As String)

        If input.ToLower.StartsWith("0x") Then
            'Parse as hexadecimal
            Return Convert.ToByte(input, 16)
        Else
            'Parse as decimal
            Return Convert.ToByte(input)
        End If

    End Function

    Public Sub LoadLookups()

        'Preprare an empty ID Lookup
        Dim IDLookupDataSet = New DataSet
        IDLookupDataSet.ReadXmlSchema(New StringReader(My.Resources.Schema_IDLookup_v4))

        'Populate IDLookupDataSet with the Saved Values.
        If File.Exists(Configuration.ConfigurationDataPath & "IDLookups.xml") Then
            ' Without IDLookups.xml the DataSet holds only the schema, so lookups come from
            ' CheckDefaultLookups alone.
            IDLookupDataSet.ReadXml(Configuration.ConfigurationDataPath & "IDLookups.xml")
        End If

        ' Invokes default field lookups to be depreciated
        Try
            ' A failure while applying defaults is logged and loading continues with the DataSet
            ' as read.
            modMainProgram.CheckDefaultLookups(IDLookupDataSet)
        Catch ex As Exception
            AllDataservLog.AddLogItem("Could not apply default lookups to IDLookups Dataset.", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Try
            ' If objIDLookup_Lock is Nothing, SyncLock throws. The outer Catch then logs "Error
            ' Loading Lookups" and AllDataservLookups keeps its previous value.
            SyncLock objIDLookup_Lock
                'Compile the IDLookup Dataset into a IDLookupCollection Object
                AllDataservLookups = Functions.CompileLookupListCollectionFromDataset(IDLookupDataSet, ({"TAG", "ENV"}))
                ' This snippet of code resolves the lookup's source tag.
                ' Populate each DataSource Path (for object of type TAG) to its actual tag in AllDataservTags.
                For Each LookupListObject As LookupList In AllDataservLookups
                    For Each DataSourceObject As LookupSource In LookupListObject.LookupSources
                        'parse through the 'SOURCE' node traversing the datasource path and populating DatasourceObject.Tag
                        Dim referencedObject As Object = RegularExpression.Parse(DataSourceObject.Source, Nothing)

                        ' An unresolved source is only logged. The lookup stays in the collection
                        ' with no Tag on this source.
                        If referencedObject Is Nothing Then
                            AllDataservLog.AddLogItem(String.Format("IDLOOKUP Source Does Not Exist. Source: '{0}'.", DataSourceObject.Source), LogItem.DataservEvents.TagValueAssignmentFailed, LogLevel.Info)
                        Else
                            ' This matches the exact runtime type only, so a subclass of Tag or
                            ' DataservEnvironmentItem falls through both cases.
                            Select Case referencedObject.GetType
                                Case GetType(AlveZa.Components.Tags.Tag)
                                    DataSourceObject.Tag = referencedObject
                                Case GetType(DataservEnvironmentItem)
                                    ' Continue For here moves to the next LookupSource.
                                    ' Environment items need no Tag, so they skip the check below.
                                    Continue For
                            End Select

                            ' This is reached when the source resolved to some other type, which
                            ' leaves Tag unset.
                            If DataSourceObject.Tag Is Nothing Then
                                AllDataservLog.AddLogItem("An Error in IdLookup Configuration has been detected, " & DataSourceObject.Source & " is not recognized as a valid tag.", LogItem.DataservEvents.LoadConfigFailed, LogLevel.Info)
                            End If
                        End If
                    Next
                Next
            End SyncLock
        Catch ex As Exception
            AllDataservLog.AddLogItem("Error Loading Lookups", LogItem.DataservEvents.LoadConfigFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Sub

End Module
