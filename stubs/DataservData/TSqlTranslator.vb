' Stand-in for the maker's DataservData library (not available): T-SQL to SQLite.
' DataservSQLInterface and DataservSQLiteInterface run the program's SQL Server statements on
' SQLite. Only the forms those statements use are translated; text inside string literals is never
' touched:
'   [name] -> "name", dbo. / [db].dbo. prefixes dropped, N'text' -> 'text',
'   GETDATE() -> local time, GETUTCDATE() -> UTC time, @@IDENTITY / SCOPE_IDENTITY() -> last_insert_rowid()
'   (a missing ";" before it is added), SELECT TOP n ... -> SELECT ... LIMIT n,
'   OFFSET n ROWS FETCH NEXT m ROWS ONLY -> LIMIT m OFFSET n,
'   CREATE TABLE: bracketed types, (max) lengths, IDENTITY(1,1) -> INTEGER PRIMARY KEY AUTOINCREMENT,
'   uniqueidentifier -> TEXT, ON [PRIMARY] / TEXTIMAGE_ON [PRIMARY] dropped, a trailing comma
'   dropped, and a following "ALTER TABLE ... ADD CONSTRAINT ... DEFAULT (x) FOR [col]" folded
'   into the column.
Imports System.Text.RegularExpressions

Namespace Global.DataservData

    Friend Module TSqlTranslator

        Private Const Mark As Char = ChrW(1)
        Private ReadOnly LiteralPattern As New Regex("'(?:[^']|'')*'")
        Private Const Ident As String = "(?:\[[^\]]+\]|""[^""]+""|\w+)"

        Public Function ToSqlite(sSql As String) As String
            If String.IsNullOrEmpty(sSql) Then Return sSql
            Dim literals As New List(Of String)
            Dim s As String = LiteralPattern.Replace(sSql, Function(m)
                                                               literals.Add(m.Value)
                                                               Return Mark & (literals.Count - 1).ToString & Mark
                                                           End Function)
            s = Regex.Replace(s, "\bN(?=" & Mark & ")", "")
            ' Schema prefixes.
            s = Regex.Replace(s, "\[dbo\.([^\]]+)\]", "[$1]", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "(?:" & Ident & "\.)?\[?dbo\]?\.(?=[\[""\w])", "", RegexOptions.IgnoreCase)
            ' Functions.
            s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bGETUTCDATE\s*\(\s*\)", "datetime('now')", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "(\))?\s*;?\s*SELECT\s+(?:@@IDENTITY|SCOPE_IDENTITY\s*\(\s*\))", "$1; SELECT last_insert_rowid()", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "^\s*;\s*", "")
            ' Storage clauses and column defaults given by ALTER TABLE.
            s = Regex.Replace(s, "\bTEXTIMAGE_ON\s+\[?PRIMARY\]?", " ", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bON\s+\[PRIMARY\]", " ", RegexOptions.IgnoreCase)
            Dim defaults As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            s = Regex.Replace(s, "\bALTER\s+TABLE\s+" & Ident & "\s+ADD\s+CONSTRAINT\s+" & Ident & "\s+DEFAULT\s*(?<value>\((?:[^()]|\((?:[^()]|\([^()]*\))*\))*\))\s+FOR\s+(?<column>" & Ident & ")\s*;?",
                              Function(m)
                                  defaults(Unquote(m.Groups("column").Value)) = m.Groups("value").Value
                                  Return " "
                              End Function, RegexOptions.IgnoreCase)
            s = TranslateCreateTables(s, defaults)
            ' Paging.
            s = Regex.Replace(s, "\bOFFSET\s+(\d+)\s+ROWS?\s+FETCH\s+(?:NEXT|FIRST)\s+(\d+)\s+ROWS?\s+ONLY", "LIMIT $2 OFFSET $1", RegexOptions.IgnoreCase)
            s = String.Join(";", s.Split(";"c).Select(Function(x) MoveTop(x)))
            ' Remaining bracketed names.
            s = Regex.Replace(s, "\[([^\]]+)\]", """$1""")
            Return Regex.Replace(s, Mark & "(\d+)" & Mark, Function(m) literals(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n.</summary>
        Private Function MoveTop(sStatement As String) As String
            Dim m As Match = Regex.Match(sStatement, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
            If Not m.Success Then Return sStatement
            Return m.Groups(1).Value & sStatement.Substring(m.Length).TrimEnd & " LIMIT " & m.Groups(2).Value
        End Function

        Private Function TranslateCreateTables(s As String, defaults As Dictionary(Of String, String)) As String
            Dim head As New Regex("\bCREATE\s+TABLE\s+(?<name>" & Ident & ")\s*\(", RegexOptions.IgnoreCase)
            Dim result As New Text.StringBuilder
            Dim pos As Integer = 0
            Dim m As Match = head.Match(s, pos)
            While m.Success
                Dim close As Integer = MatchingParen(s, m.Index + m.Length - 1)
                If close < 0 Then Exit While
                Dim body As String = s.Substring(m.Index + m.Length, close - m.Index - m.Length)
                Dim columns As New List(Of String)
                For Each part As String In SplitTopLevel(body)
                    If part.Trim <> "" Then columns.Add(TranslateColumn(part, defaults))
                Next
                result.Append(s.Substring(pos, m.Index - pos))
                result.Append("CREATE TABLE """ & Unquote(m.Groups("name").Value) & """ (" & String.Join(", ", columns) & ")")
                pos = close + 1
                m = head.Match(s, pos)
            End While
            result.Append(s.Substring(pos))
            Return result.ToString
        End Function

        Private Function TranslateColumn(sDefinition As String, defaults As Dictionary(Of String, String)) As String
            Dim m As Match = Regex.Match(sDefinition, "^\s*(?<name>" & Ident & ")\s*(?<rest>.*)$", RegexOptions.Singleline)
            If Not m.Success Then Return sDefinition.Trim
            Dim name As String = Unquote(m.Groups("name").Value)
            Dim rest As String = m.Groups("rest").Value
            If Regex.IsMatch(rest, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", RegexOptions.IgnoreCase) Then
                Return """" & name & """ INTEGER PRIMARY KEY AUTOINCREMENT"
            End If
            rest = Regex.Replace(rest, "\[(\w+)\]", "$1")
            rest = Regex.Replace(rest, "\(\s*max\s*\)", "", RegexOptions.IgnoreCase)
            rest = Regex.Replace(rest, "\buniqueidentifier\b", "TEXT", RegexOptions.IgnoreCase)
            Dim col As String = """" & name & """ " & rest.Trim
            If defaults.ContainsKey(name) Then col &= " DEFAULT " & defaults(name)
            Return col
        End Function

        Private Function MatchingParen(s As String, open As Integer) As Integer
            Dim depth As Integer = 0
            For i As Integer = open To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Return -1
        End Function

        Private Function SplitTopLevel(s As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth As Integer = 0, start As Integer = 0
            For i As Integer = 0 To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = ","c AndAlso depth = 0 Then
                    parts.Add(s.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            parts.Add(s.Substring(start))
            Return parts
        End Function

        Private Function Unquote(sName As String) As String
            Return sName.Trim.Trim("["c, "]"c, """"c)
        End Function

        ''' <summary>"IF NOT EXISTS(SELECT * FROM sys.columns WHERE Name = 'c' AND Object_ID = Object_ID('t'))
        ''' BEGIN stmt END" or "IF COL_LENGTH('t','c') IS NULL BEGIN stmt END": groups table, column, body.</summary>
        Public Function MissingColumnCondition(sSql As String) As Match
            Dim m As Match = Regex.Match(sSql, "^\s*IF\s+NOT\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+sys\.columns\s+WHERE\s+Name\s*=\s*'(?<column>[^']+)'\s+AND\s+Object_ID\s*=\s*Object_ID\s*\(\s*'(?<table>[^']+)'\s*\)\s*\)\s*BEGIN\s+(?<body>.*)\bEND\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then Return m
            Return Regex.Match(sSql, "^\s*IF\s+COL_LENGTH\s*\(\s*'(?<table>[^']+)'\s*,\s*'(?<column>[^']+)'\s*\)\s+IS\s+NULL\s+BEGIN\s+(?<body>.*)\bEND\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        ''' <summary>"BACKUP DATABASE ... TO DISK = 'file' ...": group file.</summary>
        Public Function BackupTarget(sSql As String) As Match
            Return Regex.Match(sSql, "^\s*BACKUP\s+DATABASE\s+.*?\s+TO\s+DISK\s*=\s*'(?<file>(?:[^']|'')*)'", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

    End Module

End Namespace
