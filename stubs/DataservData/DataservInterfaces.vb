' Stand-in for the maker's DataservData library (not available): the database interfaces.
' What each one connects to here:
' - DataservSQLiteInterface: the SQLite file its connection string names (Data Source; a relative
'   path is taken in the configuration data path's Databases folder), through Mono.Data.Sqlite. The
'   program's SQL, written in T-SQL's forms, is translated by TSqlTranslator.
' - DataservSQLInterface (SQL Server): no SQL Server runs here. The connection maps to the SQLite
'   file Databases/<database>.sqlite, <database> being the connection string's Database or
'   Initial Catalog (a string that names none is refused). The program's T-SQL is translated to
'   SQLite's forms by TSqlTranslator (only the forms the program's statements use).
' - DataservDatabase_MySQL: a real MySQL client (MySqlConnector); with no server configured the
'   connection fails and the callers' error paths run. Statements separated by %%% run one by one.
' - DataservOracleInterface, DataservDatabase_OracleManaged, DataservODBCInterface: refused (no Oracle
'   client or ODBC driver manager here): CanConnect is False with the reason, reads give Nothing,
'   writes give False, and DataservDatabaseError reports each attempt.
' - DataservXMLInterface: see DataservXMLInterface.vb.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.DataservData

    Public Class DataservSQLiteInterface
        Inherits DataservDatabase

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return IO.Path.GetFileNameWithoutExtension(Setting(ConnectionString, "Data Source", "DataSource"))
            End Get
        End Property

        ''' <summary>The SQLite connection string actually opened.</summary>
        Protected Overridable Function SqliteConnectionString() As String
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = ConnectionString
            Dim key As String = If(b.ContainsKey("DataSource"), "DataSource", "Data Source")
            Dim file As String = If(b.ContainsKey(key), CStr(b(key)), "")
            If file = "" Then Throw New InvalidOperationException("The SQLite connection string names no Data Source.")
            If file <> ":memory:" AndAlso Not IO.Path.IsPathRooted(file) Then
                b.Remove(key)
                b("Data Source") = IO.Path.Combine(DataDirectory(), file)
            End If
            Return b.ConnectionString
        End Function

        Protected Overrides Function TranslateSql(sSql As String) As String
            Return TSqlTranslator.ToSqlite(sSql)
        End Function

        Protected Overrides Function OpenConnection() As DbConnection
            Dim conn As New SqliteConnection(SqliteConnectionString())
            Try
                conn.Open()
            Catch
                conn.Dispose()
                Throw
            End Try
            Return conn
        End Function
    End Class

    Public Class DataservSQLInterface
        Inherits DataservSQLiteInterface

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return Setting(ConnectionString, "Database", "Initial Catalog")
            End Get
        End Property

        Protected Overrides Function SqliteConnectionString() As String
            Dim name As String = Database
            If name = "" Then Throw New InvalidOperationException("The SQL Server connection string names no database (Database or Initial Catalog).")
            For Each c As Char In IO.Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            Return "Data Source=" & IO.Path.Combine(DataDirectory(), name & ".sqlite")
        End Function

        Protected Overrides Function QuoteName(sName As String) As String
            Return MyBase.QuoteName(BareName(sName))
        End Function

        ''' <summary>Besides plain statements: "IF NOT EXISTS (... sys.columns ...) BEGIN ... END" and
        ''' "IF COL_LENGTH(...) IS NULL BEGIN ... END" run their statement when the column is missing,
        ''' and "BACKUP DATABASE ... TO DISK = 'file'" writes a copy of the database file there.</summary>
        Public Overrides Function QuickNonQuery(sSql As String) As Integer
            Try
                Dim condition As Match = TSqlTranslator.MissingColumnCondition(sSql)
                If condition.Success Then
                    If ColumnExists(condition.Groups("table").Value, condition.Groups("column").Value) Then Return 0
                    Return Execute(TranslateSql(condition.Groups("body").Value), Nothing)
                End If
                Dim backup As Match = TSqlTranslator.BackupTarget(sSql)
                If backup.Success Then
                    ' The copy is moved with the framework's file calls, so it lands where the program's own
                    ' calls find the same path string (a Windows path, mapped by Mono's MONO_IOMAP).
                    Dim target As String = backup.Groups("file").Value.Replace("''", "'")
                    Dim copy As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".bak")
                    Execute("VACUUM INTO @file", New Dictionary(Of String, Object) From {{"@file", copy}})
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(target)))
                    IO.File.Copy(copy, target, True)
                    IO.File.Delete(copy)
                    Return 0
                End If
                Return Execute(TranslateSql(sSql), Nothing)
            Catch ex As Exception
                ReportError(ex)
                Throw
            End Try
        End Function

        Private Function ColumnExists(sTable As String, sColumn As String) As Boolean
            Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM pragma_table_info(@table) WHERE name = @column COLLATE NOCASE"
                AddParameter(cmd, "@table", BareName(sTable))
                AddParameter(cmd, "@column", sColumn)
                Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
            End Using
        End Function
    End Class

    Public Class DataservDatabase_MySQL
        Inherits DataservDatabase

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        Protected Overrides Function OpenConnection() As DbConnection
            Dim conn As New MySqlConnector.MySqlConnection(ConnectionString)
            Try
                conn.Open()
            Catch
                conn.Dispose()
                Throw
            End Try
            Return conn
        End Function

        Protected Overrides Function QuoteName(sName As String) As String
            Return "`" & sName.Replace("`", "``") & "`"
        End Function

        Protected Overrides Function TableName(t As Table) As String
            Return QuoteName(BareName(t.DatabaseName))
        End Function

        Protected Overrides Function TableExistsSql() As String
            Return "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name = @name"
        End Function

        Protected Overrides Function ColumnDefinition(f As Field, bIdentity As Boolean) As String
            If bIdentity Then Return QuoteName(f.Name) & " BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY"
            Select Case Type.GetTypeCode(f.DataType)
                Case TypeCode.Boolean : Return QuoteName(f.Name) & " TINYINT(1)"
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32
                    Return QuoteName(f.Name) & " INT"
                Case TypeCode.Int64, TypeCode.UInt64 : Return QuoteName(f.Name) & " BIGINT"
                Case TypeCode.Single, TypeCode.Double : Return QuoteName(f.Name) & " DOUBLE"
                Case TypeCode.Decimal : Return QuoteName(f.Name) & " DECIMAL(19,9)"
                Case TypeCode.DateTime : Return QuoteName(f.Name) & " DATETIME"
                Case Else : Return QuoteName(f.Name) & " TEXT"
            End Select
        End Function

        Public Overrides Function QuickNonQuery(sSql As String) As Integer
            Dim count As Integer = 0
            Try
                For Each part As String In sSql.Split({"%%%"}, StringSplitOptions.RemoveEmptyEntries)
                    If part.Trim <> "" Then count += Execute(part, Nothing)
                Next
                Return count
            Catch ex As Exception
                ReportError(ex)
                Throw
            End Try
        End Function
    End Class

    Public Class DataservOracleInterface
        Inherits DataservDatabase

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        Protected Overrides Function OpenConnection() As DbConnection
            Throw New InvalidOperationException("No Oracle client is available on this system; the connection '" & Database & "' was refused.")
        End Function
    End Class

    Public Class DataservDatabase_OracleManaged
        Inherits DataservDatabase

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        Protected Overrides Function OpenConnection() As DbConnection
            Throw New InvalidOperationException("No Oracle client is available on this system; the connection '" & Database & "' was refused.")
        End Function
    End Class

    Public Class DataservODBCInterface
        Inherits DataservDatabase

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return Setting(ConnectionString, "DSN", "Database")
            End Get
        End Property

        Protected Overrides Function OpenConnection() As DbConnection
            Throw New InvalidOperationException("No ODBC driver manager is available on this system; the data source '" & Database & "' was refused.")
        End Function
    End Class

End Namespace
