' Stand-in for the maker's DataservData library (not available): the database object of a table.
' DataservDatabase holds one connection string and does every read and write of the tables stored
' there: existence checks, CREATE TABLE from a table's fields, reads with criteria, sorting and
' paging, inserts of output rows, updates and deletes of single rows, bulk updates, and the
' program's own SQL (QuickQuery, QuickNonQuery). The SQL work is written once here over ADO.NET;
' each interface supplies the connection, the quoting and the column types of its engine (see
' DataservInterfaces.vb), and the XML interface keeps rows in a DataSet file instead.
' Failures raise DataservDatabaseError (the loader logs it) and return Nothing or False;
' QuickNonQuery also throws, as a command does, so that its callers' Catch blocks run.
Imports System.Data.Common
Imports System.ComponentModel

Namespace Global.DataservData

    Public MustInherit Class DataservDatabase

        Public Event DataservDatabaseError(sender As Object, sMessage As String, sStackTrace As String)

        Public Property ConnectionString As String = ""
        Public Property StorageType As Table.DataStoreType

        Protected Sub New(sConnectionString As String)
            ConnectionString = If(sConnectionString, "")
        End Sub

        ''' <summary>The name of the database (catalog or file) the connection string names.</summary>
        Public Overridable ReadOnly Property Database As String
            Get
                Return Setting(ConnectionString, "Database", "Initial Catalog", "Data Source")
            End Get
        End Property

        Protected Sub ReportError(ex As Exception)
            RaiseEvent DataservDatabaseError(Me, ex.Message, ex.StackTrace)
        End Sub

#Region "Engine hooks"

        ''' <summary>An open connection to the engine, or an exception saying why there is none.</summary>
        Protected MustOverride Function OpenConnection() As DbConnection

        Protected Overridable Function QuoteName(sName As String) As String
            Return """" & sName.Replace("""", """""") & """"
        End Function

        ''' <summary>The engine's form of the program's SQL (the same text unless the engine differs).</summary>
        Protected Overridable Function TranslateSql(sSql As String) As String
            Return sSql
        End Function

        ''' <summary>A query that returns one count for the table named by parameter @name.</summary>
        Protected Overridable Function TableExistsSql() As String
            Return "SELECT COUNT(*) FROM sqlite_master WHERE type IN ('table','view') AND name = @name COLLATE NOCASE"
        End Function

        Protected Overridable Function ColumnDefinition(f As Field, bIdentity As Boolean) As String
            If bIdentity Then Return QuoteName(f.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT"
            Select Case Type.GetTypeCode(f.DataType)
                Case TypeCode.Boolean : Return QuoteName(f.Name) & " BOOLEAN"
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    Return QuoteName(f.Name) & " INTEGER"
                Case TypeCode.Single, TypeCode.Double : Return QuoteName(f.Name) & " REAL"
                Case TypeCode.Decimal : Return QuoteName(f.Name) & " NUMERIC"
                Case TypeCode.DateTime : Return QuoteName(f.Name) & " DATETIME"
                Case Else : Return QuoteName(f.Name) & " TEXT"
            End Select
        End Function

        ''' <summary>The table's name as the engine knows it.</summary>
        Protected Overridable Function TableName(t As Table) As String
            Return QuoteName(t.DatabaseName)
        End Function

#End Region

#Region "Connection and structure"

        Public Overridable Function CanConnect(ByRef sMessage As String) As Boolean
            Try
                Using conn As DbConnection = OpenConnection()
                End Using
                sMessage = ""
                Return True
            Catch ex As Exception
                sMessage = ex.Message
                Return False
            End Try
        End Function

        Public Function TableExists(t As Table) As Boolean
            Return TableExists(t.DatabaseName)
        End Function

        Public Overridable Function TableExists(sTableName As String) As Boolean
            Try
                Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = TableExistsSql()
                    AddParameter(cmd, "@name", BareName(sTableName))
                    Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
                End Using
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Creates the table from its fields; the identity column, if any, numbers the rows.</summary>
        Public Overridable Function CreateTable(t As Table) As Boolean
            Try
                Dim columns As New List(Of String)
                For Each f As Field In t.Fields
                    columns.Add(ColumnDefinition(f, f.Name = t.IdentityColumn))
                Next
                If columns.Count = 0 Then Throw New InvalidOperationException($"Table '{t.Name}' has no fields to create.")
                Execute($"CREATE TABLE {TableName(t)} ({String.Join(", ", columns)})", Nothing)
                Return True
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Creates a missing table whose append method asks for it.</summary>
        Protected Sub EnsureTable(t As Table)
            If t.AppendMethod = Table.AppendMethods.InsertCreateNew AndAlso Not TableExists(t) Then CreateTable(t)
        End Sub

#End Region

#Region "Reading"

        Public Function GetData(t As Table) As DataTable
            Return Fetch(t, Nothing, -1, -1, "", ListSortDirection.Ascending)
        End Function

        Public Function GetData(t As Table, sSortField As String, eDirection As ListSortDirection) As DataTable
            Return Fetch(t, Nothing, -1, -1, sSortField, eDirection)
        End Function

        Public Function GetData(t As Table, colCriteria As CriterionCollection, sSortField As String, eDirection As ListSortDirection) As DataTable
            Return Fetch(t, colCriteria, -1, -1, sSortField, eDirection)
        End Function

        Public Function GetData(t As Table, iRowsPerPage As Integer, iPageNumber As Integer, sSortField As String, eDirection As ListSortDirection) As DataTable
            Return Fetch(t, Nothing, iRowsPerPage, iPageNumber, sSortField, eDirection)
        End Function

        Public Function GetData(t As Table, colCriteria As CriterionCollection, iRowsPerPage As Integer, iPageNumber As Integer, sSortField As String, eDirection As ListSortDirection) As DataTable
            Return Fetch(t, colCriteria, iRowsPerPage, iPageNumber, sSortField, eDirection)
        End Function

        ''' <summary>The first row that meets the criteria, or Nothing. A stored procedure table runs
        ''' the procedure named DatabaseName, which only an engine with procedures can do.</summary>
        Public Function GetSingleRow(t As Table, colCriteria As CriterionCollection, Optional eCommandType As CommandType = CommandType.Text) As DataRow
            If eCommandType = CommandType.StoredProcedure Then
                ReportError(New NotSupportedException($"Table '{t.Name}' reads stored procedure '{t.DatabaseName}', which this database cannot run."))
                Return Nothing
            End If
            Dim dt As DataTable = Fetch(t, colCriteria, 1, 1, "", ListSortDirection.Ascending)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        ''' <summary>Rows of the table that meet the criteria, sorted by one field (none when empty),
        ''' one page of iRowsPerPage rows when that is above zero (pages count from 1).
        ''' Nothing when the read fails.</summary>
        Protected Overridable Function Fetch(t As Table, colCriteria As CriterionCollection, iRowsPerPage As Integer, iPageNumber As Integer, sSortField As String, eDirection As ListSortDirection) As DataTable
            Try
                EnsureTable(t)
                Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                    Dim sql As New Text.StringBuilder("SELECT * FROM " & TableName(t))
                    sql.Append(WhereClause(cmd, colCriteria))
                    If Not String.IsNullOrEmpty(sSortField) Then sql.Append(" ORDER BY " & QuoteName(sSortField) & If(eDirection = ListSortDirection.Descending, " DESC", " ASC"))
                    If iRowsPerPage > 0 Then sql.Append($" LIMIT {iRowsPerPage} OFFSET {(Math.Max(iPageNumber, 1) - 1) * iRowsPerPage}")
                    cmd.CommandText = sql.ToString
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        Return ReadTable(reader, t)
                    End Using
                End Using
            Catch ex As Exception
                ReportError(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>Runs the program's SQL and returns every result set; Nothing when it fails.</summary>
        Public Overridable Function QuickQuery(sSql As String) As DataSet
            Try
                Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = TranslateSql(sSql)
                    Dim ds As New DataSet
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then
                                Dim dt As DataTable = ReadTable(reader, Nothing)
                                dt.TableName = If(ds.Tables.Count = 0, "Table", "Table" & ds.Tables.Count)
                                ds.Tables.Add(dt)
                            End If
                        Loop While reader.NextResult()
                    End Using
                    Return ds
                End Using
            Catch ex As Exception
                ReportError(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>Runs the program's SQL and returns the rows it changed; throws when it fails.</summary>
        Public Overridable Function QuickNonQuery(sSql As String) As Integer
            Try
                Return Execute(TranslateSql(sSql), Nothing)
            Catch ex As Exception
                ReportError(ex)
                Throw
            End Try
        End Function

#End Region

#Region "Writing"

        ''' <summary>Inserts every row of the first table of ds that is not the DESTINATION table
        ''' (an output cache file or an output table); sResult says what happened.</summary>
        Public Overridable Function InsertOutputRow(ds As DataSet, t As Table, ByRef sResult As String) As Boolean
            Try
                Dim dt As DataTable = ds.Tables.Cast(Of DataTable).FirstOrDefault(Function(x) Not String.Equals(x.TableName, "DESTINATION", StringComparison.OrdinalIgnoreCase))
                If dt Is Nothing Then Throw New ArgumentException("The dataset holds no output rows.")
                EnsureTable(t)
                Dim rows As New List(Of List(Of KeyValuePair(Of String, Object)))
                For Each dr As DataRow In dt.Rows
                    If dr.RowState <> DataRowState.Deleted Then rows.Add(RowValues(t, dr))
                Next
                Dim count As Integer = InsertRows(t, rows)
                sResult = $"{count} row(s) inserted into '{t.Name}'."
                Return True
            Catch ex As Exception
                sResult = ex.Message
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Inserts drNew when drOld is Nothing; otherwise sets every field of the row that
        ''' drOld identifies (by the identity column, else the key fields, else its values; the
        ''' fields listed as missing from drOld are not compared) to drNew's values.</summary>
        Public Overridable Function SetData(t As Table, drOld As DataRow, drNew As DataRow, Optional lstMissingFields As List(Of String) = Nothing) As Boolean
            Try
                EnsureTable(t)
                If drOld Is Nothing Then
                    InsertRows(t, New List(Of List(Of KeyValuePair(Of String, Object))) From {RowValues(t, drNew)})
                    Return True
                End If
                Dim values As List(Of KeyValuePair(Of String, Object)) = RowValues(t, drNew)
                If values.Count = 0 Then Return True
                Return UpdateRows(t, values, RowCriteria(t, drOld, lstMissingFields)) > 0
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Deletes the row that dr identifies; the fields listed as missing are not compared.</summary>
        Public Overridable Function DeleteData(t As Table, dr As DataRow, Optional lstMissingFields As List(Of String) = Nothing) As Boolean
            Try
                Return DeleteRows(t, RowCriteria(t, dr, lstMissingFields)) > 0
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Sets one field of every row ("[NULL]" stores no value).</summary>
        Public Overridable Function UpdateAllRows(t As Table, sFieldName As String, sNewValue As String) As Boolean
            Try
                UpdateRows(t, New List(Of KeyValuePair(Of String, Object)) From {New KeyValuePair(Of String, Object)(sFieldName, FieldValue(t, sFieldName, sNewValue))}, Nothing)
                Return True
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Sets the given fields of every row that meets the criteria.</summary>
        Public Overridable Function UpdateManyRows(t As Table, colCriteria As CriterionCollection, kvParameters() As KeyValuePair(Of String, String)) As Boolean
            Try
                If kvParameters Is Nothing OrElse kvParameters.Length = 0 Then Return True
                Dim values As List(Of KeyValuePair(Of String, Object)) = kvParameters.Select(Function(kv) New KeyValuePair(Of String, Object)(kv.Key, FieldValue(t, kv.Key, kv.Value))).ToList
                UpdateRows(t, values, colCriteria)
                Return True
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        ''' <summary>Replaces the table's rows with the rows of the dataset's table of the same name
        ''' (or its first table).</summary>
        Public Overridable Function SyncData(t As Table, ds As DataSet) As Boolean
            Try
                If ds Is Nothing OrElse ds.Tables.Count = 0 Then Throw New ArgumentException("The dataset holds no table.")
                Dim dt As DataTable = If(ds.Tables.Contains(t.DatabaseName), ds.Tables(t.DatabaseName), ds.Tables(0))
                EnsureTable(t)
                Dim rows As New List(Of List(Of KeyValuePair(Of String, Object)))
                For Each dr As DataRow In dt.Rows
                    If dr.RowState <> DataRowState.Deleted Then rows.Add(RowValues(t, dr, True))
                Next
                ReplaceRows(t, rows)
                Return True
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

#End Region

#Region "Row primitives (SQL engines; the XML interface replaces them)"

        Protected Overridable Function InsertRows(t As Table, rows As List(Of List(Of KeyValuePair(Of String, Object)))) As Integer
            Using conn As DbConnection = OpenConnection(), tx As DbTransaction = conn.BeginTransaction()
                Dim count As Integer = InsertRows(conn, tx, t, rows)
                tx.Commit()
                Return count
            End Using
        End Function

        Private Function InsertRows(conn As DbConnection, tx As DbTransaction, t As Table, rows As List(Of List(Of KeyValuePair(Of String, Object)))) As Integer
            Dim count As Integer = 0
            For Each values As List(Of KeyValuePair(Of String, Object)) In rows
                If values.Count = 0 Then Continue For
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.Transaction = tx
                    Dim names As New List(Of String), params As New List(Of String)
                    For Each kv As KeyValuePair(Of String, Object) In values
                        names.Add(QuoteName(kv.Key))
                        params.Add(AddParameter(cmd, "@p" & cmd.Parameters.Count, kv.Value))
                    Next
                    cmd.CommandText = $"INSERT INTO {TableName(t)} ({String.Join(", ", names)}) VALUES ({String.Join(", ", params)})"
                    count += cmd.ExecuteNonQuery()
                End Using
            Next
            Return count
        End Function

        Protected Overridable Function UpdateRows(t As Table, values As List(Of KeyValuePair(Of String, Object)), colCriteria As CriterionCollection) As Integer
            Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                Dim sets As New List(Of String)
                For Each kv As KeyValuePair(Of String, Object) In values
                    sets.Add(QuoteName(kv.Key) & " = " & AddParameter(cmd, "@p" & cmd.Parameters.Count, kv.Value))
                Next
                cmd.CommandText = $"UPDATE {TableName(t)} SET {String.Join(", ", sets)}{WhereClause(cmd, colCriteria)}"
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Protected Overridable Function DeleteRows(t As Table, colCriteria As CriterionCollection) As Integer
            Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = $"DELETE FROM {TableName(t)}{WhereClause(cmd, colCriteria)}"
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Protected Overridable Sub ReplaceRows(t As Table, rows As List(Of List(Of KeyValuePair(Of String, Object))))
            Using conn As DbConnection = OpenConnection(), tx As DbTransaction = conn.BeginTransaction()
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.Transaction = tx
                    cmd.CommandText = "DELETE FROM " & TableName(t)
                    cmd.ExecuteNonQuery()
                End Using
                InsertRows(conn, tx, t, rows)
                tx.Commit()
            End Using
        End Sub

#End Region

#Region "Helpers"

        Protected Function Execute(sSql As String, parameters As Dictionary(Of String, Object)) As Integer
            Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = sSql
                If parameters IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, Object) In parameters
                        AddParameter(cmd, kv.Key, kv.Value)
                    Next
                End If
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Protected Shared Function AddParameter(cmd As DbCommand, sName As String, oValue As Object) As String
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = sName
            p.Value = If(oValue, DBNull.Value)
            cmd.Parameters.Add(p)
            Return sName
        End Function

        ''' <summary>" WHERE ..." for the criteria, their operands added as parameters ("" for none).</summary>
        Protected Function WhereClause(cmd As DbCommand, colCriteria As CriterionCollection) As String
            If colCriteria Is Nothing OrElse colCriteria.Count = 0 Then Return ""
            Dim parts As New List(Of String)
            For Each c As Criterion In colCriteria
                Dim col As String = QuoteName(c.Field.Name)
                Dim o1 As Object = c.Typed(c.Operand1)
                Select Case c.Comparison
                    Case Criterion.CompareType.In
                        Dim names As List(Of String) = c.InValues.Select(Function(v) AddParameter(cmd, "@p" & cmd.Parameters.Count, c.Typed(v))).ToList
                        parts.Add(If(names.Count = 0, "1 = 0", $"{col} IN ({String.Join(", ", names)})"))
                    Case Criterion.CompareType.Between
                        parts.Add($"{col} BETWEEN {AddParameter(cmd, "@p" & cmd.Parameters.Count, o1)} AND {AddParameter(cmd, "@p" & cmd.Parameters.Count, c.Typed(c.Operand2))}")
                    Case Criterion.CompareType.Equal
                        parts.Add(If(IsDBNull(o1), $"{col} IS NULL", $"{col} = {AddParameter(cmd, "@p" & cmd.Parameters.Count, o1)}"))
                    Case Criterion.CompareType.NotEqual
                        parts.Add(If(IsDBNull(o1), $"{col} IS NOT NULL", $"{col} <> {AddParameter(cmd, "@p" & cmd.Parameters.Count, o1)}"))
                    Case Else
                        Dim op As String = ">"
                        Select Case c.Comparison
                            Case Criterion.CompareType.GreaterThanOrEqual : op = ">="
                            Case Criterion.CompareType.LessThan : op = "<"
                            Case Criterion.CompareType.LessThanOrEqual : op = "<="
                            Case Criterion.CompareType.Like : op = "LIKE"
                        End Select
                        parts.Add($"{col} {op} {AddParameter(cmd, "@p" & cmd.Parameters.Count, o1)}")
                End Select
            Next
            Return " WHERE " & String.Join(" AND ", parts)
        End Function

        ''' <summary>The values of a row for the table's columns: the row's columns that are fields
        ''' of the table (all its columns when the table lists none), without the identity column
        ''' unless asked.</summary>
        Protected Shared Function RowValues(t As Table, dr As DataRow, Optional bWithIdentity As Boolean = False) As List(Of KeyValuePair(Of String, Object))
            Dim values As New List(Of KeyValuePair(Of String, Object))
            For Each col As DataColumn In dr.Table.Columns
                If t.Fields.Count > 0 AndAlso t.Fields(col.ColumnName) Is Nothing Then Continue For
                If Not bWithIdentity AndAlso String.Equals(col.ColumnName, t.IdentityColumn, StringComparison.OrdinalIgnoreCase) Then Continue For
                values.Add(New KeyValuePair(Of String, Object)(col.ColumnName, dr(col)))
            Next
            Return values
        End Function

        ''' <summary>Criteria that pick out the row dr describes: its identity value, else its key
        ''' fields, else each of its columns (not the missing ones).</summary>
        Protected Shared Function RowCriteria(t As Table, dr As DataRow, lstMissing As List(Of String)) As CriterionCollection
            Dim criteria As New CriterionCollection
            Dim cols As IEnumerable(Of String)
            Dim given As Func(Of String, Boolean) = Function(n) dr.Table.Columns.Contains(n) AndAlso (lstMissing Is Nothing OrElse Not lstMissing.Contains(n, StringComparer.OrdinalIgnoreCase))
            If t.IdentityColumn <> "" AndAlso given(t.IdentityColumn) AndAlso Not IsDBNull(dr(t.IdentityColumn)) Then
                cols = {t.IdentityColumn}
            ElseIf t.KeyFields.Count > 0 AndAlso t.KeyFields.All(given) Then
                cols = t.KeyFields
            Else
                cols = dr.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).Where(given).ToList
            End If
            For Each name As String In cols
                Dim f As Field = If(t.Fields(name), New Field(name, name, dr.Table.Columns(name).DataType))
                criteria.Add(New Criterion(f, Criterion.CompareType.Equal, dr(name)))
            Next
            If criteria.Count = 0 Then Throw New ArgumentException("The row identifies no record.")
            Return criteria
        End Function

        ''' <summary>A value given as text, in the field's type; "[NULL]" is no value.</summary>
        Protected Shared Function FieldValue(t As Table, sField As String, sValue As String) As Object
            If sValue Is Nothing OrElse sValue = "[NULL]" Then Return DBNull.Value
            Dim f As Field = t.Fields(sField)
            If f Is Nothing OrElse f.DataType Is GetType(String) Then Return sValue
            Try
                If f.DataType Is GetType(Boolean) AndAlso (sValue = "1" OrElse sValue = "-1" OrElse sValue = "0") Then Return sValue <> "0"
                Return Convert.ChangeType(sValue, f.DataType, Globalization.CultureInfo.CurrentCulture)
            Catch ex As Exception
                Return sValue
            End Try
        End Function

        ''' <summary>Reads a result set into a DataTable; columns that are fields of t take the
        ''' field's type. A stored value the engine cannot give in the column's type (a date
        ''' written as text, for example) is read as text and converted.</summary>
        Protected Shared Function ReadTable(reader As DbDataReader, t As Table) As DataTable
            Dim dt As New DataTable(If(t Is Nothing, "Table", t.DatabaseName))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim name As String = reader.GetName(i)
                If name = "" Then name = "Column" & (i + 1)
                Dim unique As String = name, n As Integer = 1
                While dt.Columns.Contains(unique)
                    n += 1 : unique = name & n
                End While
                Dim f As Field = If(t Is Nothing, Nothing, t.Fields(name))
                Dim colType As Type = Nothing
                If f IsNot Nothing Then
                    colType = f.DataType
                Else
                    Try
                        colType = reader.GetFieldType(i)
                        ' Mono.Data.Sqlite gives a column declared REAL as Single; SQLite stores a double.
                        If colType Is GetType(Single) Then colType = GetType(Double)
                    Catch ex As Exception
                    End Try
                End If
                dt.Columns.Add(unique, If(colType, GetType(Object)))
            Next
            Dim values(reader.FieldCount - 1) As Object
            While reader.Read()
                For i As Integer = 0 To reader.FieldCount - 1
                    values(i) = ReadValue(reader, i, dt.Columns(i).DataType)
                Next
                dt.Rows.Add(values)
            End While
            dt.AcceptChanges()
            Return dt
        End Function

        Private Shared Function ReadValue(reader As DbDataReader, i As Integer, colType As Type) As Object
            If reader.IsDBNull(i) Then Return DBNull.Value
            Dim v As Object
            Try
                v = If(reader.GetFieldType(i) Is GetType(Single), reader.GetDouble(i), reader.GetValue(i))
            Catch ex As Exception
                v = reader.GetString(i)
            End Try
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If colType Is GetType(Object) OrElse colType.IsInstanceOfType(v) Then Return v
            Try
                If colType Is GetType(Guid) Then Return New Guid(v.ToString)
                If colType Is GetType(Boolean) AndAlso TypeOf v Is String Then Return CBool(v)
                Return Convert.ChangeType(v, colType, Globalization.CultureInfo.CurrentCulture)
            Catch ex As Exception
                Try
                    Return Convert.ChangeType(v, colType, Globalization.CultureInfo.InvariantCulture)
                Catch ex2 As Exception
                    Return DBNull.Value
                End Try
            End Try
        End Function

        ''' <summary>A table name without brackets, quotes or schema prefix (dbo.Cycle gives Cycle).</summary>
        Friend Shared Function BareName(sName As String) As String
            Dim s As String = If(sName, "").Trim
            If s.Contains(".") Then s = s.Substring(s.LastIndexOf("."c) + 1)
            Return s.Trim("["c, "]"c, """"c, "`"c)
        End Function

        ''' <summary>The first of the named settings present in a connection string ("" if none).</summary>
        Friend Shared Function Setting(sConnectionString As String, ParamArray keys() As String) As String
            Try
                Dim b As New DbConnectionStringBuilder()
                b.ConnectionString = sConnectionString
                For Each k As String In keys
                    If b.ContainsKey(k) Then Return CStr(b(k))
                Next
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>Where the stand-in keeps the database files it opens for connections to
        ''' servers that are not here: the Databases folder of the configuration data path.</summary>
        Friend Shared Function DataDirectory() As String
            Dim root As String = Global.AlveZa.[Global].Configuration.ConfigurationDataPath
            If String.IsNullOrEmpty(root) Then root = Environment.CurrentDirectory
            Dim dir As String = IO.Path.Combine(root, "Databases")
            IO.Directory.CreateDirectory(dir)
            Return dir
        End Function

#End Region

    End Class

    ''' <summary>The database objects the tables use, one per distinct connection string.</summary>
    Public Class DataservDatabaseCollection
        Inherits List(Of DataservDatabase)
    End Class

End Namespace
