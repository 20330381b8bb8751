' Site-specific engine customizations: a license check, a model lookup by serial over ODBC, and
' routines that fill scan items with serials and models. Serials come either from an OAuth
' client-credentials token followed by a JSON web service call, or from an Oracle stored procedure
' that takes a space-separated work order. A shared timer re-runs an external import program; the
' start routine creates it, and each import run arms it only at its end, so the start routine must
' run before any import. Many failures are logged and returned as Nothing, an empty string or an
' "ERROR" serial rather than thrown.
Imports DataservSecurity.SecurityManager
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.ServiceProcess
Imports System.Drawing.Printing
Imports DataservGraphics.GraphicsManager
Imports System.Data.Odbc
Imports DataservNotification.Notifier
Imports DataservTag.TagManager
Imports IPAddressUtility
Imports DataservTranslation.DataservTranslator
Imports DataservParseEngine.Expression
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DataservMessaging.Messager
Imports Oracle.ManagedDataAccess.Client
Imports DataservData.DataservDataSQLConnection
Imports System.Runtime.Remoting
Imports Newtonsoft.Json
Imports System.Net
Imports System.Runtime.Remoting.Messaging
Imports System.Net.Http
Imports System.Timers
Imports System.Net.Http.Headers

Partial Friend Module modEngineCustomizations

#Region "Customization Functions"

    ''' <summary>
    ''' Returns True only when the decrypted license of the customization equals the serial
    ''' generated for this machine. Response is written only on a mismatch, an empty license or an
    ''' exception, so a caller should read it only after a False result.
    ''' </summary>
    Friend Function RequireLicense(ByVal custItem As DataservCustomizations.CustomizationItem, ByRef Response As String) As Boolean
        RequireLicense = False

        Try
            If Not String.IsNullOrEmpty(custItem.License) Then
                Dim challenge As String = ""
                ' The challenge string is passed in empty, and the generated serial is the value
                ' the decrypted license must match exactly.
                Dim checkSerial As String = GenerateLocalSerial(challenge)
                Dim checkLicense As String = Decrypt(custItem.License)

                ' The comparison is ordinal and case-sensitive, so a license that differs only in
                ' letter case still fails.
                If checkSerial.Equals(checkLicense) Then
                    RequireLicense = True
                Else
                    Response = $"Customization License Key is Not Set for the License Required Customization '{custItem.Name}'."
                    Log.GetInstance.AddLogItem($"Customization License Key is Not Set for the License Required Customization '{custItem.Name}'.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
                End If
            Else
                Response = $"Customization License Key is Not Set for the License Required Customization '{custItem.Name}'."
                Log.GetInstance.AddLogItem($"Customization License Key is Not Set for the License Required Customization '{custItem.Name}'.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            End If
        Catch ex As Exception
            ' A failure to decrypt or to generate the serial lands here and also yields False.
            Response = $"Customization License Key Validation Threw an Exception for '{custItem.Name}'."
            Log.GetInstance.AddLogItem($"Customization License Key Validation Threw an Exception for '{custItem.Name}'.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Function

#Region "RalmeTec Customizations"

    ''' <summary>
    ''' Looks up the model for a serial number and writes the same value into both the "Model
    ''' Number" and "Model" scan items. If no row is found, the scan items keep their values and
    ''' only a log entry is written.
    ''' </summary>
    Public Sub ImportRalmeTecModel(ByVal csi As String, ByVal sic As ScanItemCollection)
        Select Case csi
            ' VB string comparison treats Nothing as equal to "", so a Nothing serial also takes
            ' this branch and throws.
            Case ""
                Throw New NoNullAllowedException("Serial Number was blank")

            Case Else
                'setup ODBC connection
                Dim myConString As String = AllDataservEnvironmentItems("ModelDatabaseString")?.Value.ToString
                ' If the environment item is missing, the null-conditional yields Nothing and a
                ' built-in connection string is used instead.
                If myConString Is Nothing Then
                    myConString = "Driver={SQL SERVER};Server=10.129.0.192;Database=AAD_US00;Uid=QUALITY;Pwd=<password>;"
                End If
                Dim _ODBC As New OdbcConnection(myConString)
                _ODBC.Open()

                'define SQL Query
                Dim query As New OdbcCommand("SELECT MTL_DESC_OVERRIDE FROM dbo.HC_PROD_ORD_HEADER WHERE SERIAL=?", _ODBC)
                query.Parameters.AddWithValue("SERIAL", csi)
                Dim queryResult As OdbcDataReader = query.ExecuteReader()
                ' Only the first row is read; if several orders share the serial, the database
                ' decides which one is returned.
                If queryResult.Read Then
                    Dim myValue As String = queryResult(0)
                    sic.Item("Model Number").Value = myValue
                    sic.Item("Model").Value = myValue
                    AllDataservLog.AddLogItem($"Serial located as model: {myValue}", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                Else
                    AllDataservLog.AddLogItem($"Serial did not have a corresponding model in the database!", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                End If
        End Select

    End Sub

#End Region

#Region "Galradex Customizations"

    ''' <summary>
    ''' Shared by the start routine and the import routine. It must be created by
    ''' StartGalradexImportTimer before PerformGalradexImport runs, because the import routine stops
    ''' and restarts it.
    ''' </summary>
    Public GalradexImportTimer As System.Timers.Timer


    ''' <summary>
    ''' Reads the pipe-separated CustomData of the import customization. Field 0 is the program to
    ''' run and field 2 is the timer interval in milliseconds. For example, "import.exe|x|60000"
    ''' repeats the import every 60 s.
    ''' </summary>
    Public Sub StartGalradexImportTimer()
        Dim myCI As DataservCustomizations.CustomizationItem = DataservCustomizations.CustomizationHandler.GetInstance.GetCustomization("GalradexWorkOrderImport")
        Dim myVals() As String = myCI.CustomData.Split("|".ToCharArray)

        GalradexImportTimer = New System.Timers.Timer
        GalradexImportTimer.Interval = Integer.Parse(myVals(2))
        ' The timer is not started here. The first run is queued on the thread pool after a 10 s
        ' delay, and the Start at the end of that run arms the timer for later runs.
        AddHandler GalradexImportTimer.Elapsed, AddressOf PerformGalradexImport

        ThreadPool.QueueUserWorkItem(Sub()
                                         Thread.Sleep(10000)
                                         ' Passing Nothing for sender and args is acceptable
                                         ' because the handler uses neither.
                                         PerformGalradexImport(Nothing, Nothing)
                                     End Sub)
    End Sub


    ''' <summary>
    ''' Stops the timer while it launches the import program so that elapsed events do not pile up,
    ''' then restarts it. Process.Start does not wait for the program to exit, so the next interval
    ''' begins as soon as the launch returns.
    ''' </summary>
    Public Sub PerformGalradexImport(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        GalradexImportTimer.Stop()

        Dim myCI As DataservCustomizations.CustomizationItem = DataservCustomizations.CustomizationHandler.GetInstance.GetCustomization("GalradexWorkOrderImport")
        ' CustomData is read again on every run, so a change to the executable path takes effect
        ' without a restart; the interval is read only once, at start.
        Dim myVals() As String = myCI.CustomData.Split("|".ToCharArray)

        Try
            Dim procInfo As New ProcessStartInfo

            procInfo.FileName = myVals(0)
            procInfo.WorkingDirectory = "c:\siq\workorderimport"
            procInfo.WindowStyle = ProcessWindowStyle.Hidden
            procInfo.CreateNoWindow = True

            Process.Start(procInfo)

        Catch ex As Exception
            AllDataservLog.AddLogItem($"Galradex Import Process Failed to Execute", LogItem.DataservEvents.RecipeWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        ' Runs even when the launch failed, so the import keeps retrying on schedule.
        GalradexImportTimer.Start()
    End Sub

    ''' <summary>
    ''' On one named machine, a tick-count serial is used so that no web service call is made, and
    ''' the query string is left unchanged. Everywhere else, the serial comes from the web service
    ''' for the scanned model.
    ''' </summary>
    Public Sub GenerateGalradexSerialNumber(ByVal csi As ScanItemCollection, ByVal myRequest As Components.Communications.Request)

        If Environment.MachineName = "YIAYIA" Then
            Dim tempSn As String = Now.Ticks.ToString
            csi.Item("Serial Number").Value = tempSn
            csi.Item("Serial").Value = tempSn
        Else

            Dim ModelNumber As String = csi.Item("Model Number").Value
            Dim mySerialNumer As String = GetGalradexSerialNumberGenerated(Nothing, "20ca", ModelNumber, "CA01")
            AllDataservLog.AddLogItem($"Serial Returned from D365 = '{mySerialNumer}'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            ' The service wrapper returns Nothing on any failure. Nothing is first turned into ""
            ' so that both cases end in the same exception.
            If mySerialNumer Is Nothing Then
                AllDataservLog.AddLogItem("Serial Returned from D365 was Nothing", LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
                mySerialNumer = ""
            End If

            If mySerialNumer = "" Then
                Throw New NoNullAllowedException("Serial Number not Returned")
            End If

            ' The serial is added to the request's query string as well as to both scan items. Add
            ' will fail if the key already exists.
            myRequest.QueryString.Add("Serial Number", mySerialNumer)
            csi.Item("Serial Number").Value = mySerialNumer

            csi.Item("Serial").Value = mySerialNumer
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the scanned value is a work order or a serial of a unit already run. If the
    ''' value contains "20CA-" or "V" anywhere (case-sensitive), it is treated as a work order and
    ''' only the model is copied. Otherwise the most recent local run with that serial supplies the
    ''' work order and the model.
    ''' </summary>
    Public Sub RunGalradexSerialLogic(ByVal myScanItems As ScanItemCollection, ByVal myRequest As Components.Communications.Request)
        Dim hasThreeSegments As String() = {"20CA-", "V"}
        If hasThreeSegments.Any(Function(segment) myRequest.QueryString.Item("Scan Work Order").ToString.Contains(segment)) Then
            AllDataservLog.AddLogItem($"Work Order Scan located by '20CA-' prefix", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            Dim ModelNumber As String = myScanItems.Item("Model Number").Value
            ' Replaces or adds the "Model" key, so a repeated scan does not fail on a duplicate
            ' key.
            If Not myRequest.QueryString.ContainsKey("Model") Then
                myRequest.QueryString.Add("Model", ModelNumber)
            Else
                myRequest.QueryString.Item("Model") = ModelNumber
            End If
            myScanItems.Item("Model").Value = ModelNumber
        Else
            Dim myMN As String = ""
            Dim myWO As String = ""

            Dim sn As String = myRequest.QueryString.Item("Scan Work Order").ToString

            Try
                AllDataservLog.AddLogItem("Checking for previous run of unit '" & myRequest.QueryString.Item("Scan Work Order") & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ' Each QUERY expression returns one column of the newest KeyComponentMain row for
                ' the serial, ordered by RUNDATE. Single quotes in the scan are doubled so that
                ' the value stays inside the SQL string literal.
                myMN = RegularExpression.Parse("QUERY(KeyComponentMain,DSEModel,0,SELECT TOP 1 DSEModel from KeyComponentMain where DSESerial = '" & myRequest.QueryString.Item("Scan Work Order").ToString.Replace("'", "''") & "' ORDER BY RUNDATE DESC)", Nothing)
                myWO = RegularExpression.Parse("QUERY(KeyComponentMain,WorkOrder,0,SELECT TOP 1 WorkOrder from KeyComponentMain where DSESerial = '" & myRequest.QueryString.Item("Scan Work Order").ToString.Replace("'", "''") & "' ORDER BY RUNDATE DESC)", Nothing)

                AllDataservLog.AddLogItem("Unit pulled from Local History: Model='" & myMN & ", Work Order ='" & myWO & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

                ' The scanned value becomes the serial before the lookup result is checked, and an
                ' empty model then overwrites the serial with "ERROR".
                myScanItems.Item("Serial Number").Value = sn
                myScanItems.Item("Serial").Value = sn
                myScanItems.Item("Scan Work Order").Value = myWO
                myScanItems.Item("Model Number").Value = myMN
                If DataservCustomizations.CustomizationHandler.GetInstance.IsEnabled("GalradexSerialCreate_CondoPack") Then
                    myScanItems.Item("Model").Value = myScanItems.Item("Model Number").Value
                Else
                    myScanItems.Item("Model").Value = myMN
                End If

                ' An empty model means no earlier run was found. The "ERROR" serial marks the scan
                ' as failed, and every client is notified so that the operator can fix the scan
                ' order.
                If String.IsNullOrEmpty(myMN) Then
                    myScanItems.Item("Serial Number").Value = "ERROR"
                    Dim ErrorMessage As String = $"Could not find previous run with Serial: '{sn}' - Confirm First Run and Correct Scanning Order"
                    AllDataservLog.AddLogItem(ErrorMessage, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    NotifyAllClients(ErrorMessage)
                End If
            Catch ex As Exception
                AllDataservLog.AddLogItem("Failed to scan in via Galradex Work Order and Model", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                ' A lookup exception marks the scan the same way as a missing history, but it
                ' sends no client notification.
                myScanItems.Item("Serial Number").Value = "ERROR"
                Exit Sub
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Gets an OAuth access token with the client-credentials grant. Client id, secret, resource
    ''' and token endpoint come from environment items, with built-in defaults when an item is
    ''' absent. Returns Nothing on any failure, including a response that has no access_token.
    ''' </summary>
    Private Function GetGalradexJwtBearer() As String
        ' This setting applies to the whole process, so every later ServicePointManager-based
        ' connection also uses TLS 1.2.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim clientLibID As Object = If(AllDataservEnvironmentItems("CLIENT_ID") Is Nothing, "<client-id>", AllDataservEnvironmentItems("CLIENT_ID").Value)
        Dim clientLibSecret As Object = If(AllDataservEnvironmentItems("CLIENT_SECRET") Is Nothing, "<client-secret>", AllDataservEnvironmentItems("CLIENT_SECRET").Value)
        Dim clientLibResource As Object = If(AllDataservEnvironmentItems("RESOURCE") Is Nothing, "https://erp-uat.sandbox.example", AllDataservEnvironmentItems("RESOURCE").Value)
        Dim clientLibEndPoint As Object = If(AllDataservEnvironmentItems("END_POINT") Is Nothing, "https://login.microsoftonline.com/<tenant-id>/oauth2/token", AllDataservEnvironmentItems("END_POINT").Value)

        ' The form body is built by plain formatting, so each value is sent exactly as stored in
        ' the environment items.
        Dim bodyString As String =
                    String.Format("grant_type={0}&client_id={1}&client_secret={2}&resource={3}",
                    "client_credentials",
                    clientLibID,
                    clientLibSecret,
                    clientLibResource)

        Try

            Dim request As HttpWebRequest = WebRequest.Create(clientLibEndPoint)

            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bodyStringBytes = Encoding.UTF8.GetBytes(bodyString)
            request.ContentLength = bodyStringBytes.Length
            Dim requestWriter = request.GetRequestStream()
            requestWriter.Write(bodyStringBytes, 0, bodyStringBytes.Length)

            Using response As WebResponse = request.GetResponse()
                Using responseReader As StreamReader = New StreamReader(response.GetResponseStream())
                    Dim responseBody = responseReader.ReadToEnd()
                    Dim tokenValues As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseBody)
                    Return tokenValues("access_token").ToString()
                End Using
            End Using

        Catch ex As Exception

            AllDataservLog.AddLogItem($"Failed obtaining JWT token", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Fatal)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Posts a JSON serial-number request for one item and site, and returns the SerialNumber field
    ''' of the reply. If no token is passed, one is fetched first. Any transport error, timeout,
    ''' parse error or unsuccessful reply is logged and returns Nothing.
    ''' </summary>
    Public Function GetGalradexSerialNumberGenerated(
        Optional bearerToken As Object = Nothing,
        Optional dateAreaId As Object = "20ca",
        Optional itemId As Object = "B36NTR-1",
        Optional inventSiteId As Object = "CA01") As String

        If bearerToken Is Nothing Then
            bearerToken = GetGalradexJwtBearer()
        End If

        Dim clientLibResource As Object = If(AllDataservEnvironmentItems("RESOURCE") Is Nothing, "https://erp-uat.sandbox.example", AllDataservEnvironmentItems("RESOURCE").Value)

        Try

            ' The doubled braces are literal braces in String.Format. With "20ca", "B36NTR-1" and
            ' "CA01" the body is { "_serialNumberRequest" : { "DataAreaId": "20ca", "ItemId":
            ' "B36NTR-1", "InventSiteId": "CA01" }}.
            Dim requestContent As String =
                String.Format("{{ ""_serialNumberRequest"" : {{ ""DataAreaId"": ""{0}"", ""ItemId"": ""{1}"", ""InventSiteId"": ""{2}"" }}}}",
                              dateAreaId, itemId, inventSiteId)

            Dim client = New HttpClient()
            client.BaseAddress = New Uri(clientLibResource)
            client.Timeout = TimeSpan.FromSeconds(10)
            Dim req = New HttpRequestMessage(New HttpMethod("Post"), "/api/services/SerialNumberServiceGroup_NAP/SerialNumberService_NAP/getSerialNumber")
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
            req.Content = New StringContent(requestContent, Encoding.UTF8, "application/json")
            ' .Result blocks the calling thread until the reply arrives or the 10 s timeout raises
            ' an exception, which the catch below handles.
            Dim res = client.SendAsync(req).Result
            Dim resJson = res.Content.ReadAsStringAsync().Result
            Dim responseValues = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(resJson)

            ' The comparison ignores case, so both "True" and "true" count as success. A missing
            ' Success key throws, and the catch returns Nothing.
            If responseValues("Success").ToString().ToLower <> "true" Then
                Throw New IO.InvalidDataException("'Success' JSON element was false")
            End If

            Return responseValues("SerialNumber").ToString()

        Catch ex As Exception

            AllDataservLog.AddLogItem($"Failed obtaining serial number", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Fatal)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Calls an Oracle stored function whose return value is the new serial. It passes the part id
    ''' and the four space-separated parts of the scanned work order. For example, "W123 1 0 0"
    ''' gives base W123, lot 1, split 0 and sub 0. Returns "" if anything fails, including a work
    ''' order with fewer than four parts.
    ''' </summary>
    Public Function GetGalradexSerialNumber_Station1(ByVal csi As ScanItemCollection) As String
        AllDataservLog.AddLogItem($"Calling Galradex Serial Generation with Work Order '{csi.Item("Scan Work Order").Value} and Part_ID: '{csi.Item("Model Number").Value}'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        Dim oraConn As New OracleConnection
        Dim ReturnString As String = ""
        Dim ConnectionOpen As Boolean


        Try
            ' Field 0 of the customization's pipe-separated CustomData is the Oracle connection
            ' string.
            Dim myCI As DataservCustomizations.CustomizationItem = DataservCustomizations.CustomizationHandler.GetInstance.GetCustomization("GalradexSerialCreate")
            Dim myVals() As String = myCI.CustomData.Split("|".ToCharArray)

            oraConn.ConnectionString = myVals(0)
            oraConn.Open()
            ConnectionOpen = True

            Dim cmd As OracleCommand
            cmd = oraConn.CreateCommand
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SYSADM.NAP_GET_SERIAL"

            ' The return-value parameter is added first, and the others follow in the order the
            ' procedure declares its arguments.
            cmd.Parameters.Add(New OracleParameter("NewSerial", OracleDbType.Varchar2, 255))
            cmd.Parameters("NewSerial").Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Add(New OracleParameter("P_PART_ID", OracleDbType.Varchar2, 255))
            cmd.Parameters.Add(New OracleParameter("P_WO_BASE_ID", OracleDbType.Varchar2, 255))
            cmd.Parameters.Add(New OracleParameter("P_WO_LOT_ID", OracleDbType.Varchar2, 255))
            cmd.Parameters.Add(New OracleParameter("P_WO_SPLIT_ID", OracleDbType.Varchar2, 255))
            cmd.Parameters.Add(New OracleParameter("P_WO_SUB_ID", OracleDbType.Varchar2, 255))
            Dim myWorkOrder As String = csi.Item("Scan Work Order").Value
            Dim WorkOrderSegments() As String = Split(myWorkOrder, " ")

            cmd.Parameters("P_PART_ID").Value = csi.Item("Model Number").Value
            cmd.Parameters("P_WO_BASE_ID").Value = WorkOrderSegments(0)
            cmd.Parameters("P_WO_LOT_ID").Value = WorkOrderSegments(1)
            cmd.Parameters("P_WO_SPLIT_ID").Value = WorkOrderSegments(2)
            cmd.Parameters("P_WO_SUB_ID").Value = WorkOrderSegments(3)

            AllDataservLog.AddLogItem($"Galradex Customization - Get Serial, Executing Query '{cmd.CommandText}' Parameters '{cmd.Parameters.ToString}.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            cmd.ExecuteNonQuery()

            ReturnString = cmd.Parameters("NewSerial").Value.ToString
            AllDataservLog.AddLogItem($"Galradex Serial Number Returned: '{ReturnString}'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        Catch ex As Exception
            AllDataservLog.AddLogItem($"Error occured retrieving Galradex Serial Number.{vbCrLf}Work Order: '{csi.Item("Scan Work Order").Value} and Part_ID: '{csi.Item("Model Number").Value}'", LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        Finally
            ' The flag ensures that a connection that never opened is not closed; in that case the
            ' connection object is also not disposed.
            If ConnectionOpen Then
                oraConn.Close()
                oraConn.Dispose()
            End If
        End Try

        Return ReturnString
    End Function

    ''' <summary>
    ''' Asks the web service for a serial for the scanned model, with the same data area and site as
    ''' GenerateGalradexSerialNumber. Returns Nothing when the service call fails, and ErrorMessage
    ''' is left as the caller passed it.
    ''' </summary>
    Public Function GetGalradexSerialNumber_Station8(ByVal csi As ScanItemCollection, ByRef ErrorMessage As String) As String
        Dim ReturnString As String = ""

        Dim ModelNumber As String = csi.Item("Model Number").Value

        ReturnString = GetGalradexSerialNumberGenerated(Nothing, "20ca", ModelNumber, "CA01")

        Return ReturnString
    End Function

#End Region

#End Region

End Module
