' Stand-in for the maker's DataservNotification library (not available): mail servers, address groups and a send queue over System.Net.Mail.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Threading
Imports DataservLog

Namespace Global.DataservNotification

    ''' <summary>
    ''' Holds the mail configuration (tables Servers, AddressGroups, MailSettings of
    ''' MailConfiguration.xsd) and sends queued mail through the default server on a background thread.
    ''' </summary>
    Public NotInheritable Class DataservMailManager

        Public Const SchemaResourceName As String = "DataservNotification.Configuration.Templates.MailConfiguration.xsd"

        Private Shared ReadOnly _instanceLock As New Object
        Private Shared _instance As DataservMailManager

        Private ReadOnly _lock As New Object
        Private _configuration As DataSet
        Private ReadOnly _queue As New BlockingCollection(Of Tuple(Of String, MailMessage))
        Private _sender As Thread

        Private Sub New()
            _configuration = NewConfiguration()
        End Sub

        Public Shared Function getInstance() As DataservMailManager
            SyncLock _instanceLock
                If _instance Is Nothing Then _instance = New DataservMailManager
                Return _instance
            End SyncLock
        End Function

        Private Shared Function NewConfiguration() As DataSet
            Dim ds As New DataSet("MailConfiguration")
            Using s = GetType(DataservMailManager).Assembly.GetManifestResourceStream(SchemaResourceName)
                If s IsNot Nothing Then
                    ds.ReadXmlSchema(s)
                Else
                    With ds.Tables.Add("Servers").Columns
                        For Each c In {"Name", "Host", "Port", "Credentials", "username", "password", "FromAddress"} : .Add(c) : Next
                    End With
                    With ds.Tables.Add("AddressGroups").Columns
                        .Add("GroupName") : .Add("Addresses")
                    End With
                    With ds.Tables.Add("MailSettings").Columns
                        For Each c In {"DefaultServer", "DefaultSendToAddress", "Company", "Machine", "DefaultSubjectBase", "DefaultFooterBase"} : .Add(c) : Next
                    End With
                End If
            End Using
            If ds.Tables("MailSettings").Rows.Count = 0 Then
                Dim r = ds.Tables("MailSettings").NewRow
                r("Machine") = Environment.MachineName
                r("DefaultServer") = ""
                ds.Tables("MailSettings").Rows.Add(r)
            End If
            Return ds
        End Function

        ''' <summary>The current configuration as a data set (a copy), ready to be saved.</summary>
        Public Function Save() As DataSet
            SyncLock _lock
                Return _configuration.Copy
            End SyncLock
        End Function

        ''' <summary>Takes the configuration from ds; with merge, its rows are added to the current ones.</summary>
        Public Sub Load(ByVal ds As DataSet, ByVal merge As Boolean)
            SyncLock _lock
                Dim fresh = If(merge, _configuration.Copy, NewConfiguration())
                If Not merge Then fresh.Tables("MailSettings").Clear()
                For Each t As DataTable In ds.Tables
                    If fresh.Tables.Contains(t.TableName) Then
                        For Each r As DataRow In t.Rows
                            Dim target = fresh.Tables(t.TableName).NewRow
                            For Each c As DataColumn In t.Columns
                                If target.Table.Columns.Contains(c.ColumnName) Then target(c.ColumnName) = r(c)
                            Next
                            fresh.Tables(t.TableName).Rows.Add(target)
                        Next
                    End If
                Next
                _configuration = fresh
            End SyncLock
        End Sub

        ''' <summary>Applies a configuration a client saved; mail already queued is still sent.</summary>
        Public Sub ReconcileUpdate(ByVal ds As DataSet)
            Load(ds, False)
        End Sub

        ''' <summary>
        ''' Queues a mail through the default server. Returns 1 when queued, 0 when no default server
        ''' with a host is configured or the address is unusable.
        ''' </summary>
        Public Function SendMailThroughDefault(ByVal toAddress As String, ByVal subject As String, ByVal body As String) As Integer
            Dim message As MailMessage
            SyncLock _lock
                Dim settings = _configuration.Tables("MailSettings").Rows.Cast(Of DataRow).FirstOrDefault
                Dim serverName = If(settings Is Nothing OrElse settings.IsNull("DefaultServer"), "", CStr(settings("DefaultServer")))
                Dim server = FindServer(serverName)
                If server Is Nothing OrElse server.IsNull("Host") OrElse CStr(server("Host")).Trim = "" Then
                    Log.GetInstance.AddLogItem("Mail not queued: no default mail server is configured.", LogItem.DataservEvents.MailFailure, LogLevel.Info)
                    Return 0
                End If
                Try
                    Dim from = If(server.IsNull("FromAddress") OrElse CStr(server("FromAddress")) = "", "dataserv@" & Environment.MachineName, CStr(server("FromAddress")))
                    message = New MailMessage(from, toAddress)
                    message.Subject = (Text(settings, "DefaultSubjectBase") & " " & If(subject, "")).Trim
                    message.Body = If(body, "") & If(Text(settings, "DefaultFooterBase") = "", "", Environment.NewLine & Environment.NewLine & Text(settings, "DefaultFooterBase"))
                Catch ex As Exception
                    Log.GetInstance.AddLogItem("Mail not queued: " & ex.Message, LogItem.DataservEvents.MailFailure, LogLevel.Info)
                    Return 0
                End Try
                If _sender Is Nothing Then
                    _sender = New Thread(AddressOf SendLoop) With {.IsBackground = True, .Name = "Mail sender"}
                    _sender.Start()
                End If
                _queue.Add(Tuple.Create(Text(server, "Name"), message))
            End SyncLock
            Return 1
        End Function

        Private Shared Function Text(ByVal row As DataRow, ByVal column As String) As String
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ""
            Return CStr(row(column))
        End Function

        Private Function FindServer(ByVal name As String) As DataRow
            Return _configuration.Tables("Servers").Rows.Cast(Of DataRow).FirstOrDefault(Function(r) String.Equals(Text(r, "Name"), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Sub SendLoop()
            For Each queued In _queue.GetConsumingEnumerable
                Dim message As MailMessage = queued.Item2
                Try
                    Dim server As DataRow
                    SyncLock _lock
                        server = FindServer(queued.Item1)
                    End SyncLock
                    If server Is Nothing Then Throw New InvalidOperationException("The mail server is no longer configured.")
                    Dim port As Integer = 25
                    Integer.TryParse(Text(server, "Port"), port)
                    Using client As New SmtpClient(Text(server, "Host"), port)
                        If Text(server, "Credentials").Equals("True", StringComparison.OrdinalIgnoreCase) Then
                            client.Credentials = New NetworkCredential(Text(server, "username"), Text(server, "password"))
                        End If
                        client.Send(message)
                    End Using
                Catch ex As Exception
                    Log.GetInstance.AddLogItem("Mail to '" & message.To.ToString & "' could not be sent.", LogItem.DataservEvents.MailFailure, ex.Message, ex.StackTrace, LogLevel.Info)
                Finally
                    message.Dispose()
                End Try
            Next
        End Sub
    End Class

    ''' <summary>Saving of the notification configuration files.</summary>
    Public NotInheritable Class frmDataservNotification
        Private Sub New()
        End Sub

        ''' <summary>Writes ds, encrypted, as name.encrypted in the configuration data folder.</summary>
        Public Shared Sub SaveConfiguration(ByVal name As String, ByVal ds As DataSet)
            DataservSecurity.SecurityManager.WriteEncryptedXML(ds, name & ".encrypted", AlveZa.[Global].Configuration.ConfigurationDataPath)
        End Sub
    End Class

End Namespace
