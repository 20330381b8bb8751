' Stand-in for the maker's DataservWatchdog library (not available): watchdog rules of a cycle and their definitions in Watchdog.xml (locations, query parameters, criteria). The engine evaluates them (modResponse PerformWatchdogCheck).
Imports System.IO

Namespace Global.DataservWatchdog

    ''' <summary>
    ''' A watchdog rule a cycle applies before it starts: the cycle's WATCHDOGRULE row gives Name,
    ''' Action and Prompt; the rule's definition (Active and its Locations) is read from Watchdog.xml
    ''' in the configuration folder:
    ''' WATCHDOG/RULE(Name, Active)/LOCATION(Name, Table, SortField, SortDirection) with
    ''' PARAMETER(Name, ScanItem, UsedInQuery) and CRITERION(Criterion) rows.
    ''' A rule Watchdog.xml does not define is inactive and has no locations.
    ''' </summary>
    <Serializable()>
    Public Class Rule

        Public Enum RuleCheckStatus
            Unevaluated = 0
            Pass = 1
            Fail = 2
            Bypassed = 3
        End Enum

        ''' <summary>The WATCHDOGRULE Action column: what a rule that does not pass does to the start.</summary>
        Public Enum RuleActions
            Ignore = 0
            Fail = 1
            Prompt = 2
            PasswordPrompt = 3
            Fail_Notice = 4
        End Enum

        Public Const DefinitionFileName As String = "Watchdog.xml"

        Private Const DefinitionSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "<xs:element name=""WATCHDOG""><xs:complexType><xs:sequence>" &
            "<xs:element name=""RULE"" minOccurs=""0"" maxOccurs=""unbounded""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""Active"" type=""xs:boolean"" minOccurs=""0"" default=""true"" />" &
            "<xs:element name=""LOCATION"" minOccurs=""0"" maxOccurs=""unbounded""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""Table"" type=""xs:string"" />" &
            "<xs:element name=""SortField"" type=""xs:string"" minOccurs=""0"" />" &
            "<xs:element name=""SortDirection"" type=""xs:string"" minOccurs=""0"" />" &
            "<xs:element name=""PARAMETER"" minOccurs=""0"" maxOccurs=""unbounded""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""ScanItem"" type=""xs:string"" minOccurs=""0"" />" &
            "<xs:element name=""UsedInQuery"" type=""xs:boolean"" minOccurs=""0"" default=""true"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "<xs:element name=""CRITERION"" minOccurs=""0"" maxOccurs=""unbounded""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Criterion"" type=""xs:string"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element></xs:schema>"

        Public Property RuleName As String
        Public Property Action As RuleActions
        Public Property Prompt As String
        Public Property Active As Boolean
        Public Property Locations As New List(Of Location)

        ''' <summary>Builds the rule from a cycle's WATCHDOGRULE row and its definition in Watchdog.xml.</summary>
        Public Sub New(cycleRuleRow As DataRow)
            Me.New(CStr(cycleRuleRow("Name")),
                   CType(If(cycleRuleRow.IsNull("Action"), 0, CInt(cycleRuleRow("Action"))), RuleActions),
                   If(cycleRuleRow.IsNull("Prompt"), "", CStr(cycleRuleRow("Prompt"))),
                   ReadDefinitions(Path.Combine(Global.AlveZa.[Global].Configuration.ConfigurationDataPath, DefinitionFileName)))
        End Sub

        Private Sub New(ruleName As String, action As RuleActions, prompt As String, definitions As DataSet)
            Me.RuleName = ruleName
            Me.Action = action
            Me.Prompt = prompt
            Dim ruleRow As DataRow = definitions.Tables("RULE").Select("Name='" & ruleName.Replace("'", "''") & "'").FirstOrDefault()
            If ruleRow Is Nothing Then Return
            Active = ruleRow.IsNull("Active") OrElse CBool(ruleRow("Active"))
            For Each locationRow As DataRow In ChildRows(ruleRow, "LOCATION")
                Locations.Add(New Location(locationRow))
            Next
        End Sub

        Private Shared Function ReadDefinitions(file As String) As DataSet
            Dim ds As New DataSet
            ds.ReadXmlSchema(New StringReader(DefinitionSchema))
            If System.IO.File.Exists(file) Then ds.ReadXml(file)
            Return ds
        End Function

        Friend Shared Function ChildRows(parent As DataRow, childTable As String) As DataRow()
            For Each relation As DataRelation In parent.Table.ChildRelations
                If relation.ChildTable.TableName = childTable Then Return parent.GetChildRows(relation)
            Next
            Return New DataRow() {}
        End Function

        Public Overrides Function ToString() As String
            Return RuleName
        End Function
    End Class

    ''' <summary>
    ''' One place a rule looks for records: the configured table (DataservTable), queried with the
    ''' Parameters marked UsedInQuery (field = the outgoing scan item of the same ScanItem name) and
    ''' sorted by SortField (SortDirection "ASC" or descending); the rows are then checked against the
    ''' WatchdogCriteria.
    ''' </summary>
    <Serializable()>
    Public Class Location
        Public Property Name As String
        Public Property DataservTable As String
        Public Property SortField As String
        Public Property SortDirection As String
        Public Property Parameters As New ParameterCollection
        Public Property WatchdogCriteria As New List(Of WatchdogCriterion)

        Friend Sub New(row As DataRow)
            Name = CStr(row("Name"))
            DataservTable = CStr(row("Table"))
            SortField = If(row.IsNull("SortField"), "", CStr(row("SortField")))
            SortDirection = If(row.IsNull("SortDirection"), "", CStr(row("SortDirection")))
            For Each p As DataRow In Rule.ChildRows(row, "PARAMETER")
                Dim parameter As New Parameter(CStr(p("Name")), "Parameter " & CStr(p("Name")), Nothing, "=", ParameterDirection.Input, GetType(String))
                parameter.ScanItem = If(p.IsNull("ScanItem"), CStr(p("Name")), CStr(p("ScanItem")))
                parameter.UsedInQuery = p.IsNull("UsedInQuery") OrElse CBool(p("UsedInQuery"))
                Parameters.Add(parameter)
            Next
            For Each c As DataRow In Rule.ChildRows(row, "CRITERION")
                WatchdogCriteria.Add(New WatchdogCriterion(CStr(c("Criterion"))))
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' A criterion checked against a location's rows, e.g. "EXISTS", "EXISTS FIRST WHERE Result=PASS",
    ''' "NOTEXISTS ANY WHERE VAL(Leak)&gt;5".
    ''' </summary>
    <Serializable()>
    Public Class WatchdogCriterion
        Public Property Criterion As String

        Public Sub New(criterion As String)
            Me.Criterion = If(criterion, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Criterion
        End Function
    End Class

    ''' <summary>A named value compared with a record field by EvalOperator ("=", "!", "&lt;", "&gt;").</summary>
    <Serializable()>
    Public Class Parameter
        Public Property Name As String
        Public Property Description As String
        Public Property Value As Object
        Public Property EvalOperator As String
        Public Property Direction As ParameterDirection
        Public Property DataType As Type
        ''' <summary>The scan item whose value the query uses for this field.</summary>
        Public Property ScanItem As String
        Public Property UsedInQuery As Boolean

        Public Sub New(name As String, description As String, value As Object, evalOperator As String, direction As ParameterDirection, dataType As Type)
            Me.Name = name
            Me.Description = description
            Me.Value = value
            Me.EvalOperator = evalOperator
            Me.Direction = direction
            Me.DataType = dataType
            ScanItem = name
        End Sub

        Public Overrides Function ToString() As String
            Return Name & " " & EvalOperator & " " & If(Value, "").ToString()
        End Function
    End Class

    <Serializable()>
    Public Class ParameterCollection
        Implements IEnumerable(Of Parameter)

        Private ReadOnly _items As New List(Of Parameter)

        Public Function Add(parameter As Parameter) As Integer
            _items.Add(parameter)
            Return _items.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Parameter
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Parameter) Implements IEnumerable(Of Parameter).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
