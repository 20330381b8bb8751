Imports System
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Uri
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports AlveZa.Components.Communications
Imports Newtonsoft

Partial Module modResponse

    Private Sub RespondSecurityStartSession(ByVal myRequest As Request)


        If IsVerboseLogging Then AllBeltadorLog.AddLogItem("Processing Security Command (" & myRequest.BeltadorCommand.ToString & ") (" & myRequest.GUID.ToString & ") ." & vbCrLf & Regex.Replace(If(myRequest.OriginalRequest, ""), "(PASSWORD=)[^&\s]*", "$1***", RegexOptions.IgnoreCase) & vbCrLf & " from: " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

        'Is this a non-persistent (meaning no authentication is required)
        If myRequest.QueryString("NONPERSISTENT") IsNot Nothing Then
            Try
                Dim mySession As New BeltadorSecurity.SecuritySession("NONPERSISTENT", myRequest.Client.Socket.RemoteEndPoint.ToString)
                AllSecuritySessions.Add(mySession)

                RespondPlainXML(myRequest, "VALID:" & mySession.SessionKey)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Failed to start security session.", LogItem.DataservEvents.SecuirtySesstionStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                If ex.InnerException IsNot Nothing Then AllBeltadorLog.AddLogItem("Failed to start security session. Inner Exception.", LogItem.DataservEvents.SecuirtySesstionStartFailed, ex.InnerException.Message, ex.InnerException.StackTrace, LogLevel.Info)
                RespondPlainXML(myRequest, "INVALID: Session can not be started, " & ex.Message)
                Exit Sub
            End Try
            Exit Sub
        End If


        'Retrieve the username and password norimally
        Dim sUserName As String = myRequest.QueryString("USERNAME")
        Dim sPassword As String = ""

        If myRequest.Client.ConnectionStream.GetType Is GetType(SslStream) Then
            sPassword = myRequest.QueryString("PASSWORD")
        Else

            'Unencrypt it if it needs it
            If myRequest.QueryString("URI") = "TRUE" Then
                sPassword = DataservSecurity.SecurityManager.Decrypt(Uri.UnescapeDataString(myRequest.QueryString("PASSWORD")))
            Else
                sPassword = DataservSecurity.SecurityManager.Decrypt(myRequest.QueryString("PASSWORD"))
            End If

        End If


        'Check for validity
        Try
            Dim myUser As DataservSecurity.DataservUser = BeltadorSecurity.SecurityManager.GetInstance.GetUser(sUserName, "")

            If myUser.IsValidLogin(sUserName, sPassword) Then

                'Check to see if they have permission to start remote sessions
                If myUser.ChallengePermissions("CanStartRemoteSecuritySession") Then

                    Dim mySession As New BeltadorSecurity.SecuritySession(sUserName, myRequest.Client.Socket.RemoteEndPoint.ToString)
                    AllSecuritySessions.Add(mySession)

                    RespondPlainXML(myRequest, "VALID:" & mySession.SessionKey)

                Else
                    'Unauthorized
                    RespondPlainXML(myRequest, "INVALID: Session can not be started, user does not have permission to start remote session.")
                End If

            Else
                'No soup for you
                RespondPlainXML(myRequest, "INVALID: Session can not be started, username or password are incorrect.")
            End If

        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed to start security session.", LogItem.DataservEvents.SecuirtySesstionStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            If ex.InnerException IsNot Nothing Then AllBeltadorLog.AddLogItem("Failed to start security session. Inner Exception.", LogItem.DataservEvents.SecuirtySesstionStartFailed, ex.InnerException.Message, ex.InnerException.StackTrace, LogLevel.Info)
            RespondPlainXML(myRequest, "INVALID: Session can not be started, " & ex.Message)
            Exit Sub
        End Try


    End Sub

    Private Function CheckSession(ByVal myRequest As Request) As Boolean

        Dim bFlag As Boolean = False
        Dim sSessionKey As String = myRequest.QueryString("SESSIONKEY")
        If sSessionKey IsNot Nothing Then
            If AllSecuritySessions.Item(sSessionKey) IsNot Nothing Then
                AllSecuritySessions.Item(sSessionKey).InUse()
                bFlag = True
            End If
        End If

        If Not bFlag Then RespondPlainXML(myRequest, "The supplied session key is not valid.")

        Return bFlag
    End Function


    Private Sub RespondSerializedObject(ByVal myRequest As Request, ByVal sObjectData As String, ByVal sObjectClass As String, ByVal sObjectVersion As String, ByVal bObjectCompressed As Boolean)

        Using ds As DataSet = CreateResponseDataSet()

            'Build the response 
            Dim drResponse As DataRow
            drResponse = ds.Tables("Response").NewRow
            drResponse("OriginalRequest") = myRequest.OriginalRequest
            drResponse("RequestGUID") = myRequest.GUID.ToString
            drResponse("ResponseStatus") = 1

            drResponse("ObjectClass") = sObjectClass
            drResponse("ObjectVersion") = sObjectVersion

            drResponse("ObjectData") = sObjectData
            drResponse("ObjectCompressed") = bObjectCompressed

            'Add this response to the DataSet and write it to xml
            ds.Tables("Response").Rows.Add(drResponse)

            Dim ms As MemoryStream = New MemoryStream
            ds.WriteXml(ms, XmlWriteMode.WriteSchema)
            Respond(myRequest, System.Text.Encoding.UTF8.GetString(ms.ToArray))

        End Using

    End Sub
    Public Sub RespondUncompressedValueType(ByVal myRequest As Request, ByVal myValue As Object)
        Dim ds As DataSet = CreateResponseDataSet()
        'Build the response 
        Dim drResponse As DataRow
        drResponse = ds.Tables("Response").NewRow
        drResponse("OriginalRequest") = myRequest.OriginalRequest
        drResponse("RequestGUID") = myRequest.GUID.ToString
        drResponse("ResponseStatus") = 1

        drResponse("ObjectClass") = myValue.GetType.ToString

        drResponse("ObjectData") = myValue.ToString
        drResponse("ObjectCompressed") = False

        'Add this response to the DataSet and write it to xml
        ds.Tables("Response").Rows.Add(drResponse)

        Respond(myRequest, ds.GetXml)

    End Sub


    Public Sub RespondPlainXML(ByVal myRequest As Request, ByVal sSpecificMessage As String)

        Dim ds As DataSet = CreateResponseDataSet()
        'Build the response 
        Dim drResponse As DataRow
        drResponse = ds.Tables("Response").NewRow
        drResponse("OriginalRequest") = myRequest.OriginalRequest
        drResponse("RequestGUID") = myRequest.GUID.ToString
        drResponse("ResponseStatus") = 1

        drResponse("ObjectClass") = "System.String"

        drResponse("ObjectData") = sSpecificMessage
        drResponse("ObjectCompressed") = False

        'Add this response to the DataSet and write it to xml
        ds.Tables("Response").Rows.Add(drResponse)

        Respond(myRequest, ds.GetXml)

    End Sub

    Public Sub RespondBadCommand(ByVal myRequest As Request, ByVal sSpecificMessage As String)

        Dim ds As DataSet = CreateResponseDataSet()
        'Build the response 
        Dim drResponse As DataRow
        drResponse = ds.Tables("Response").NewRow
        drResponse("OriginalRequest") = myRequest.OriginalRequest
        drResponse("RequestGUID") = myRequest.GUID.ToString
        drResponse("ObjectClass") = "System.String"
        drResponse("ResponseStatus") = 0

        drResponse("ObjectData") = sSpecificMessage
        drResponse("ObjectCompressed") = False

        'Add this response to the DataSet and write it to xml
        ds.Tables("Response").Rows.Add(drResponse)

        Respond(myRequest, ds.GetXml)

    End Sub

    Private Function AddHTTPHeader(ByVal sResponse As String) As String
        Dim sContent As String = ""
        sContent = "HTTP/1.1 200 OK" & vbCrLf
        sContent &= "Server: BeltaDor Engine 3.0" & vbCrLf
        sContent &= "Date: " & Now & vbCrLf
        sContent &= "Content-Type: text/xml" & vbCrLf
        sContent &= "Accept-Ranges: none" & vbCrLf
        sContent &= "Connection: close" & vbCrLf
        sContent &= "Content-Length: " & System.Text.Encoding.UTF8.GetByteCount(sResponse) & vbCrLf
        sContent &= "Access-Control-Allow-Origin: *" & vbCrLf
        sContent &= "Access-Control-Allow-Headers: *" & vbCrLf
        sContent &= vbCrLf
        sContent &= sResponse
        Return sContent
    End Function


    Public Sub RespondDirectSend(ByVal myRequest As Request)

        If myRequest.QueryString.ContainsKey("Message") Then
            Dim ds As DataSet = DirectCast(AlveZa.Global.Functions.DeserializeFromBase64(myRequest.QueryString("Message")), DataSet)
            Dim sDirectResponse = ds.GetXml
            Respond(myRequest, sDirectResponse)
        End If
    End Sub

    Private Sub SpawnOperations(ByVal myOperation As Operation, ByVal myRequest As Request)

        Dim sRequestString As String = ""
        Dim mySequence As Sequence = AllBeltadorManualOperations(myOperation.Sequence)

        'we first want to loop through all the spawns
        For i As Integer = 0 To myOperation.SpawnOperations.Count - 1
            sRequestString = ""
            'now the parameters
            'http://localhost/spawnName?field=value&field2=value&...


            For Each oField As OperationField In myOperation.OperationFields
                If oField.Direction = OperationField.OperationFieldDirection.Output Then
                    'this may be a regex, the source field could be a tag or something else, figure it out
                    Dim sSource As String = GetActualTag(oField.Source, myOperation)

                    If sSource.Contains("::") Then

                        'we found a regex, so lets find the tag value so we can put it in the field
                        Dim myElement As Object = RegularExpression.Parse(sSource, Nothing)
                        Select Case myElement.GetType
                            Case GetType(AlveZa.Components.Tags.Tag)
                                Dim myValue As AlveZa.Components.Tags.Tag = CType(myElement, Components.Tags.Tag)
                                sRequestString &= oField.Destination & "=" & myValue.Value.ToString & "&"
                            Case Else
                                'handling all other values here, epos is the only thing that I think we would be handling here, as it is the only other
                                'regex function
                                sRequestString &= oField.Destination & "=" & myElement.ToString & "&"
                        End Select

                    Else
                        'First check to see if the source is an input field
                        Dim sValue As String = GetInputValue(myOperation, oField.Source)

                        If sValue = "" Then
                            'Second check the querystring
                            If myRequest.QueryString(oField.Source) <> "" Then sValue = myRequest.QueryString(oField.Source)
                        End If
                        'Third, just leave blank

                        'no regex, we're done
                        sRequestString &= oField.Destination & "=" & sValue & "&"
                    End If

                End If

            Next

            If sRequestString <> "" Then sRequestString = Mid(sRequestString, 1, sRequestString.Length - 1)

            sRequestString = "GET /" & AlveZa.Global.Functions.DataservEscapeUriString(myOperation.SpawnOperations(i).Name & "?" & sRequestString)

            Dim mySpawn As Request = New Request(myRequest.Client, System.Text.Encoding.UTF8.GetBytes(sRequestString), Request.PostContentTypes.IsGetNotPost)
            mySpawn.FromSequence = True
            'CAUTION, for now this will work, because we're waiting for everythign to finish before reporting sequence completion, once we change that,
            'we'll need to change this
            mySpawn.GUID = myRequest.GUID
            myRequest.GUID = Guid.NewGuid()
            AllBeltadorRequests.Add(mySpawn, True)
            'now we just add it to the request collection, we have already set the from sequence flag to true, so it will run after the 
            'current request has completed

        Next

    End Sub

    Private Function GetInputValue(ByVal myOperation As Operation, ByVal sSource As String) As String

        Dim sReturn As String = ""

        For Each oField As OperationField In myOperation.OperationFields
            If oField.Direction = OperationField.OperationFieldDirection.Input Then
                If oField.Name = sSource Then
                    sReturn = oField.Value
                    Exit For
                End If
            End If
        Next

        Return sReturn

    End Function

    Private Function FindManualOperation(ByVal sOperationName As String) As Operation

        Dim myOperation As Operation = Nothing

        'loop through each sequence and operaiton to find the inpmut fields
        For Each mySequence As Sequence In AllBeltadorManualOperations

            For Each op As Operation In mySequence.Operations
                If op.Name = sOperationName Then
                    myOperation = op
                    Exit For
                End If
            Next

            If myOperation IsNot Nothing Then Exit For

        Next

        Return myOperation

    End Function

    Public Sub FillManualOperationParameters(ByVal myRequest As Request, ByVal myOperation As Operation)

        For Each field As OperationField In myOperation.OperationFields
            Select Case field.Direction
                Case OperationField.OperationFieldDirection.Input
                    'Finds and applies the field value to the operation parameter

                    'If THIS throws and error make sure the datatype is in the Operation (Operation Name on DS_T_Operation)
                    If Not field.Source.Contains("::") Then
                        'Source is just a querystring param, set it directly
                        field.Value = Convert.ChangeType(myRequest.QueryString(field.Source), field.DataType)
                    ElseIf field.Source.StartsWith("INIT::") Then
                        field.Value = Convert.ChangeType(myRequest.QueryString(field.Name), field.DataType)
                    Else
                        'We have a pseudo configuration
                        Dim SourceString As String = field.Source

                        'FIRST, take care of any trains that are parameters of the command
                        If field.Source.Contains("%%") Then
                            Dim matchCollection As MatchCollection = Regex.Matches(SourceString, "%%This\.(.*?)%%")

                            'Loop through each of the %% matches
                            For Each match As Match In matchCollection
                                Dim sThis As String = match.Groups(1).Value

                                'First, fill in the THIS values with query string parameters
                                Dim sThat As String = String.Format("LITERAL::{0}", myRequest.QueryString.Item(sThis))

                                'Replace the This parameters with their equivalent value
                                SourceString = SourceString.Replace(match.Captures.Item(0).Value, sThat)
                            Next
                        End If

                        'NOW, fill in all the other values by using the RegularExpression Parser
                        Dim myElement As Object = RegularExpression.Parse(SourceString, Nothing)

                        If TypeOf (myElement) Is AlveZa.Components.Tags.Tag Then
                            Dim myTag As AlveZa.Components.Tags.Tag = CType(myElement, AlveZa.Components.Tags.Tag)
                            field.Value = Convert.ChangeType(myTag.Value, field.DataType)
                        ElseIf myElement IsNot Nothing Then
                            field.Value = Convert.ChangeType(myElement, field.DataType)
                        End If
                    End If
            End Select
        Next

    End Sub
    Public Function RunManualOperation_DatabaseRead(ByRef sMessage As String, ByVal myOperation As Operation) As Boolean
        sMessage = "Database Reads not yet Implemented"
        Return False
    End Function


    Public Function RunManualOperation_DatabaseWrite(ByRef sMessage As String, ByVal myOperation As Operation) As Boolean
        Dim bValid As Boolean = True

        Dim ods() As DataSet = Nothing
        Dim lastField As String = ""
        Dim myWriteNow As DataRow = Nothing

        For i As Integer = 0 To myOperation.Tables.Length - 1
            Try
                ReDim Preserve ods(i) 'add one to the output DataSet Array

                'build a new dataset
                Dim od As DataSet = CreateOutputDataset(myOperation.Tables(i), myWriteNow)

                'you have to fill out the parameters for writes based on their given names and values
                '    (the afformentioned are generated by RunManualOperation_PLCRead (or the caller, I forget))
                '    the 'value' for each parameter is actually a string representation of the value you want

                For Each field As OperationField In myOperation.OperationFields
                    lastField = field.Name
                    If field.Direction = OperationField.OperationFieldDirection.Input Then
                        myWriteNow(field.Destination) = field.Value
                    End If
                Next

                myWriteNow.Table.Rows.Add(myWriteNow)
                'write the output
                ods(i) = od

            Catch ex As Exception
                'probably an empty table or something
                AllBeltadorLog.AddLogItem("Manual Operation Output Build Failure, Field=" & lastField, LogItem.DataservEvents.ManualOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)

                sMessage = "Failed to build output results for table '" & myOperation.Tables(i) & "', command will be aborted, no output will be written."
                bValid = False
                Exit For
            End Try
        Next

        If bValid AndAlso ods IsNot Nothing Then
            'now write it
            For i As Integer = 0 To ods.Length - 1
                Dim sNewName As String = "Output" & "_" & myOperation.Name & "_" & Now.Year & "_" & Now.Month & "_" & Now.Day & "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond & "_" & System.Guid.NewGuid().ToString & ".xml"
                Dim sWritePath As String = AlveZa.Global.Configuration.ConfigurationDataPath & "OutputCache\ManualOperations\" & myOperation.Name & "\"

                Try
                    If Not IO.Directory.Exists(sWritePath) Then IO.Directory.CreateDirectory(sWritePath)
                    ods(i).WriteXml(sWritePath & sNewName, XmlWriteMode.WriteSchema)
                Catch ex As Exception
                    'cant unlock the file for access elsewhere for some reason, clean it up
                    Try
                        ods(i).WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath & "FailedManualOperationWrite_" & sNewName, XmlWriteMode.WriteSchema)
                    Catch
                    End Try
                    sMessage &= "Failed to write output cache file '" & sWritePath & "'"
                    bValid = False
                End Try

            Next
        End If

        Return bValid
    End Function
    Private Function CreateOutputDataset(ByVal sTable As String, ByRef drOut As DataRow) As DataSet

        Dim ds As New DataSet
        Dim dt As DataTable
        Dim dr As DataRow

        'WHich database? Determined by the table name
        If AllBeltadorTables.Item(sTable) Is Nothing Then
            Throw New Exception("Table name `" & sTable & "` does not exist, please update mapping.")
        End If

        Dim sDatabase As String = AllBeltadorTables(sTable).DatabaseName

        'Indexing DESTINATION
        ds.Tables.Add("DESTINATION")

        With (ds.Tables("DESTINATION"))
            .Columns.Add("Name").DataType = GetType(String)
            .Columns.Add("DatabaseName").DataType = GetType(String)
            .Columns.Add("Display").DataType = GetType(String)
            .Columns.Add("ConnectionString").DataType = GetType(String)
        End With

        dr = ds.Tables("DESTINATION").NewRow
        dr("Name") = AllBeltadorTables(sTable).Name
        dr("DatabaseName") = AllBeltadorTables(sTable).DatabaseName
        dr("Display") = AllBeltadorTables(sTable).Display
        dr("ConnectionString") = AllBeltadorTables(sTable).ConnectionString
        ds.Tables("DESTINATION").Rows.Add(dr)

        dt = CreateOutputTable(sTable)

        drOut = dt.NewRow
        ds.Tables.Add(dt)

        Return ds

    End Function

    Private Function CreateOutputTable(ByVal sTable As String) As DataTable

        Dim dt As New DataTable

        'Get the OutputFields() Array from BeltadorTables object


        'Then add the columns
        For Each oField As DataservData.Field In AllBeltadorTables(sTable).Fields
            dt.Columns.Add(oField.Name).DataType = oField.DataType
        Next

        Return dt


    End Function

    Public Function RunManualOperation_PLCRead(ByRef sMessage As String, ByVal myOperation As Operation) As Boolean


        'a quick sleep to make sure that we've handled the last request that may have been called from a ui and also
        'to make sure that the ui has already been updated with the change

        Thread.Sleep(250)

        Dim bValid As Boolean = True


        Dim myTagGroups As New Components.Tags.TagGroupCollection
        Dim myPLC As BeltadorPLC.PLC = Nothing

        'README, we should be expecting the ReadTagGroups array to be populated with tag groups, this array is deserialized from the information
        'supplied to the request
        If myOperation.ReadTagGroups IsNot Nothing Then
            'Here we will just read the taggroup that was issued by the command

            For i As Integer = 0 To myOperation.ReadTagGroups.Length - 1
                Try
                    myPLC = RegularExpression.Parse(CType(RegularExpression.Parse(myOperation.ReadTagGroups(i), Nothing), Components.Tags.TagGroup).GroupSource, Nothing)
                    myTagGroups.Add(myPLC.ReadTagGroup(myOperation.ReadTagGroups(i), True))
                Catch ex As Exception
                    sMessage = "Failed to read taggroup '" & myOperation.ReadTagGroups(i) & "'"
                    bValid = False
                    Exit For
                End Try
            Next

        End If

        If myOperation.ReadTags IsNot Nothing AndAlso bValid Then
            'We enumerate over the tags and find tag groups, subsequent tags are added and checked against the tag groups collection
            Dim sReadTagGroups() As String = {CType(RegularExpression.Parse(GetActualTag(myOperation.ReadTags(0), myOperation), Nothing), Components.Tags.Tag).GroupName}
            myTagGroups.Add(CType(RegularExpression.Parse(AllBeltadorTaglist.TagGroups(sReadTagGroups(0)).GroupSource, Nothing), BeltadorPLC.PLC).ReadTagGroup(sReadTagGroups(0), False))

            For i As Integer = 1 To myOperation.ReadTags.Length - 1
                'is this tag in any of the tag groups we've read this request?
                Try
                    If sReadTagGroups.Contains(CType(RegularExpression.Parse(GetActualTag(myOperation.ReadTags(i), myOperation), Nothing), Components.Tags.Tag).GroupName) Then
                        'we already added it
                    Else
                        ReDim Preserve sReadTagGroups(sReadTagGroups.Length)
                        sReadTagGroups(sReadTagGroups.Length - 1) = CType(RegularExpression.Parse(GetActualTag(myOperation.ReadTags(i), myOperation), Nothing), Components.Tags.Tag).GroupName
                        myTagGroups.Add(CType(RegularExpression.Parse(AllBeltadorTaglist.TagGroups(sReadTagGroups(sReadTagGroups.Length - 1)).GroupSource, Nothing), BeltadorPLC.PLC).ReadTagGroup(sReadTagGroups(sReadTagGroups.Length - 1), True))
                    End If
                Catch ex As Exception
                    sMessage = "Failed to read taggroup containing '" & myOperation.ReadTags(i) & "'"
                    bValid = False
                    Exit For
                End Try
            Next

        End If

        Return bValid

    End Function


    Private Function GetActualTag(ByVal sPath As String, ByVal myOperation As Operation) As String
        Dim sActualTag As String = sPath
        If sActualTag.Contains("%%") Then
            sActualTag = ParseManualOperationMetaInserts(sActualTag, myOperation)
        End If
        Return sActualTag
    End Function

End Module
