' Stand-in for the maker's DataservNotification library (not available): notification rules from Rules.encrypted, evaluated on a timer and mailed when they come true.
Imports System.IO
Imports System.Threading
Imports DataservLog

Namespace Global.DataservNotification

    ''' <summary>One DataservNotificationRule row: Rule is an engine expression, Message goes to Addresses when it becomes true.</summary>
    Public Class NotificationRule
        Public Property Name As String = ""
        Public Property Rule As String = ""
        Public Property OneShot As Boolean
        Public Property Message As String = ""
        Public Property Addresses As String = ""
        Public Property Enabled As Boolean
        Public Property Description As String = ""
        Friend Property WasTrue As Boolean
    End Class

    ''' <summary>Holds the loaded notification rules.</summary>
    Public NotInheritable Class DataSourceManager
        Private Shared _instance As DataSourceManager
        Private Shared ReadOnly _instanceLock As New Object
        Private ReadOnly _rules As New List(Of NotificationRule)

        Private Sub New()
        End Sub

        Public Shared Function getInstance() As DataSourceManager
            SyncLock _instanceLock
                If _instance Is Nothing Then _instance = New DataSourceManager
                Return _instance
            End SyncLock
        End Function

        Public Shared ReadOnly Property Exists As Boolean
            Get
                Return _instance IsNot Nothing
            End Get
        End Property

        ''' <summary>Replaces the rules with the DataservNotificationRule rows of ds.</summary>
        Public Sub LoadRules(ByVal ds As DataSet)
            Dim fresh As New List(Of NotificationRule)
            If ds.Tables.Contains("DataservNotificationRule") Then
                For Each r As DataRow In ds.Tables("DataservNotificationRule").Rows
                    fresh.Add(New NotificationRule With {
                        .Name = Text(r, "Name"), .Rule = Text(r, "Rule"), .Message = Text(r, "Message"),
                        .Addresses = Text(r, "Addresses"), .Description = Text(r, "Description"),
                        .OneShot = IsTrue(Text(r, "OneShot")), .Enabled = IsTrue(Text(r, "Enabled"))})
                Next
            End If
            SyncLock _rules
                _rules.Clear()
                _rules.AddRange(fresh)
            End SyncLock
        End Sub

        Private Shared Function Text(ByVal r As DataRow, ByVal column As String) As String
            If Not r.Table.Columns.Contains(column) OrElse r.IsNull(column) Then Return ""
            Return r(column).ToString
        End Function

        Private Shared Function IsTrue(ByVal value As String) As Boolean
            Return value.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse value = "1" OrElse value = "-1"
        End Function

        ''' <summary>Evaluates every enabled rule; one that turns true mails its message to its addresses.</summary>
        Friend Sub EvaluateRules()
            Dim rules As List(Of NotificationRule)
            SyncLock _rules
                rules = _rules.Where(Function(x) x.Enabled AndAlso x.Rule <> "").ToList
            End SyncLock
            For Each rule In rules
                Dim nowTrue As Boolean
                Try
                    Dim result As Object = AlveZa.RegularExpression.Parse(rule.Rule, Nothing)
                    If TypeOf result Is AlveZa.Components.Tags.Tag Then result = CType(result, AlveZa.Components.Tags.Tag).Value
                    nowTrue = result IsNot Nothing AndAlso IsTrue(result.ToString)
                Catch ex As Exception
                    nowTrue = False
                End Try
                If nowTrue AndAlso Not rule.WasTrue Then
                    For Each address In rule.Addresses.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        If DataservMailManager.getInstance.SendMailThroughDefault(address.Trim, If(rule.Description = "", rule.Name, rule.Description), rule.Message) <> 1 Then
                            Log.GetInstance.AddLogItem("Notification '" & rule.Name & "' could not be mailed to '" & address.Trim & "'.", LogItem.DataservEvents.NotificationProcessingFailed, LogLevel.Info)
                        End If
                    Next
                    If rule.OneShot Then rule.Enabled = False
                End If
                rule.WasTrue = nowTrue
            Next
        End Sub
    End Class

    ''' <summary>Loads the notification rules of a configuration folder and checks them every few seconds.</summary>
    Public NotInheritable Class DataservNotificationNestedHandler
        Public Const RulesFileName As String = "Rules.encrypted"
        Private Const CheckIntervalMs As Integer = 2000

        Private Shared _instance As DataservNotificationNestedHandler
        Private Shared ReadOnly _instanceLock As New Object
        Private _timer As Timer
        Private _evaluating As Integer

        Public Property DataPath As String

        Private Sub New()
        End Sub

        Public Shared Function getInstance() As DataservNotificationNestedHandler
            SyncLock _instanceLock
                If _instance Is Nothing Then _instance = New DataservNotificationNestedHandler
                Return _instance
            End SyncLock
        End Function

        Public Shared ReadOnly Property Exists As Boolean
            Get
                Return _instance IsNot Nothing
            End Get
        End Property

        ''' <summary>Reads dataPath\Rules.encrypted (when present) into the rules and starts checking them.</summary>
        Public Sub SetConfigAndLoad(ByVal dataPath As String)
            Me.DataPath = dataPath
            Dim ds As New DataSet("Rules")
            If File.Exists(Path.Combine(dataPath, RulesFileName)) Then
                Try
                    DataservSecurity.SecurityManager.ReadEncryptedXML(ds, RulesFileName, dataPath)
                Catch ex As Exception
                    Log.GetInstance.AddLogItem("Notification rules could not be read.", LogItem.DataservEvents.NotificationProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try
            End If
            DataSourceManager.getInstance.LoadRules(ds)
            If _timer Is Nothing Then _timer = New Timer(AddressOf Check, Nothing, CheckIntervalMs, CheckIntervalMs)
        End Sub

        Private Sub Check(ByVal state As Object)
            If Interlocked.Exchange(_evaluating, 1) = 1 Then Return
            Try
                DataSourceManager.getInstance.EvaluateRules()
            Finally
                Interlocked.Exchange(_evaluating, 0)
            End Try
        End Sub
    End Class

End Namespace
