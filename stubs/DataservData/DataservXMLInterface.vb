' Stand-in for the maker's DataservData library (not available): the XML store.
' The connection string is the path of a DataSet XML file; each table is the DataTable named by its
' DatabaseName. With SchemaStyle Inline the schema is read from the file (or inferred from its data)
' and written into it; with External it is read from SchemaLocation and the file holds the data
' only. Reads, criteria, sorting and paging work on the rows in memory; every write reads the
' file, changes it and writes it back. There is no SQL engine behind an XML store: QuickQuery
' and QuickNonQuery report that and fail.
Imports System.ComponentModel
Imports System.Data.Common

Namespace Global.DataservData

    Public Class DataservXMLInterface
        Inherits DataservDatabase

        Private Shared ReadOnly FileLocks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property SchemaLocation As String = ""
        Public Property SchemaStyle As Table.SchemaStyle = Table.SchemaStyle.Inline

        Public Sub New(sConnectionString As String, sSchemaLocation As String, eSchemaStyle As Table.SchemaStyle)
            MyBase.New(sConnectionString)
            SchemaLocation = If(sSchemaLocation, "")
            SchemaStyle = eSchemaStyle
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return ConnectionString
            End Get
        End Property

        Private ReadOnly Property FileLock As Object
            Get
                SyncLock FileLocks
                    Dim key As String = IO.Path.GetFullPath(ConnectionString)
                    If Not FileLocks.ContainsKey(key) Then FileLocks(key) = New Object
                    Return FileLocks(key)
                End SyncLock
            End Get
        End Property

        Private Function Load() As DataSet
            Dim ds As New DataSet
            If SchemaStyle = Table.SchemaStyle.External AndAlso SchemaLocation <> "" AndAlso IO.File.Exists(SchemaLocation) Then ds.ReadXmlSchema(SchemaLocation)
            If IO.File.Exists(ConnectionString) Then
                ds.ReadXml(ConnectionString, If(SchemaStyle = Table.SchemaStyle.External, XmlReadMode.IgnoreSchema, XmlReadMode.Auto))
            End If
            Return ds
        End Function

        Private Sub Save(ds As DataSet)
            Dim dir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(ConnectionString))
            IO.Directory.CreateDirectory(dir)
            ds.WriteXml(ConnectionString, If(SchemaStyle = Table.SchemaStyle.External, XmlWriteMode.IgnoreSchema, XmlWriteMode.WriteSchema))
        End Sub

        ''' <summary>The table's rows in the file; the table is added to the DataSet (from its
        ''' fields) when the file does not have it yet.</summary>
        Private Function TableIn(ds As DataSet, t As Table, bCreate As Boolean) As DataTable
            Dim name As String = BareName(t.DatabaseName)
            If ds.Tables.Contains(name) Then Return ds.Tables(name)
            If Not bCreate Then Throw New InvalidOperationException($"Table '{name}' is not in '{ConnectionString}'.")
            Dim dt As DataTable = t.ToDataTable()
            dt.TableName = name
            ds.Tables.Add(dt)
            Return dt
        End Function

        Protected Overrides Function OpenConnection() As DbConnection
            Throw New NotSupportedException("An XML store has no SQL connection.")
        End Function

        Public Overrides Function CanConnect(ByRef sMessage As String) As Boolean
            Try
                SyncLock FileLock
                    Load()
                End SyncLock
                If Not IO.File.Exists(ConnectionString) AndAlso Not IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(ConnectionString))) Then
                    Throw New IO.DirectoryNotFoundException($"The folder of '{ConnectionString}' does not exist.")
                End If
                sMessage = ""
                Return True
            Catch ex As Exception
                sMessage = ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function TableExists(sTableName As String) As Boolean
            Try
                SyncLock FileLock
                    Return Load().Tables.Contains(BareName(sTableName))
                End SyncLock
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        Public Overrides Function CreateTable(t As Table) As Boolean
            Try
                SyncLock FileLock
                    Dim ds As DataSet = Load()
                    TableIn(ds, t, True)
                    Save(ds)
                End SyncLock
                Return True
            Catch ex As Exception
                ReportError(ex)
                Return False
            End Try
        End Function

        Protected Overrides Function Fetch(t As Table, colCriteria As CriterionCollection, iRowsPerPage As Integer, iPageNumber As Integer, sSortField As String, eDirection As ListSortDirection) As DataTable
            Try
                Dim source As DataTable
                SyncLock FileLock
                    Dim ds As DataSet = Load()
                    If Not ds.Tables.Contains(BareName(t.DatabaseName)) AndAlso t.AppendMethod = Table.AppendMethods.InsertCreateNew Then
                        TableIn(ds, t, True)
                        Save(ds)
                    End If
                    source = TableIn(ds, t, False)
                End SyncLock
                Dim result As DataTable = source.Clone()
                For Each r As DataRow In Matching(source, colCriteria)
                    result.ImportRow(r)
                Next
                If Not String.IsNullOrEmpty(sSortField) AndAlso result.Columns.Contains(sSortField) Then
                    result.DefaultView.Sort = "[" & sSortField.Replace("]", "\]") & "]" & If(eDirection = ListSortDirection.Descending, " DESC", " ASC")
                    result = result.DefaultView.ToTable()
                End If
                If iRowsPerPage > 0 Then
                    Dim page As DataTable = result.Clone()
                    For Each r As DataRow In result.Rows.Cast(Of DataRow).Skip((Math.Max(iPageNumber, 1) - 1) * iRowsPerPage).Take(iRowsPerPage)
                        page.ImportRow(r)
                    Next
                    result = page
                End If
                result.AcceptChanges()
                Return result
            Catch ex As Exception
                ReportError(ex)
                Return Nothing
            End Try
        End Function

        Private Shared Function Matching(dt As DataTable, colCriteria As CriterionCollection) As IEnumerable(Of DataRow)
            Return dt.Rows.Cast(Of DataRow).Where(Function(r) colCriteria Is Nothing OrElse colCriteria.All(Function(c) dt.Columns.Contains(c.Field.Name) AndAlso c.Matches(r(c.Field.Name)))).ToList
        End Function

        Public Overrides Function QuickQuery(sSql As String) As DataSet
            ReportError(New NotSupportedException($"The XML store '{ConnectionString}' cannot run SQL."))
            Return Nothing
        End Function

        Public Overrides Function QuickNonQuery(sSql As String) As Integer
            Dim ex As New NotSupportedException($"The XML store '{ConnectionString}' cannot run SQL.")
            ReportError(ex)
            Throw ex
        End Function

        Protected Overrides Function InsertRows(t As Table, rows As List(Of List(Of KeyValuePair(Of String, Object)))) As Integer
            SyncLock FileLock
                Dim ds As DataSet = Load()
                Dim dt As DataTable = TableIn(ds, t, t.AppendMethod = Table.AppendMethods.InsertCreateNew OrElse Not IO.File.Exists(ConnectionString))
                For Each values As List(Of KeyValuePair(Of String, Object)) In rows
                    Dim dr As DataRow = dt.NewRow()
                    For Each kv As KeyValuePair(Of String, Object) In values
                        If dt.Columns.Contains(kv.Key) Then dr(kv.Key) = If(kv.Value, DBNull.Value)
                    Next
                    dt.Rows.Add(dr)
                Next
                Save(ds)
                Return rows.Count
            End SyncLock
        End Function

        Protected Overrides Function UpdateRows(t As Table, values As List(Of KeyValuePair(Of String, Object)), colCriteria As CriterionCollection) As Integer
            SyncLock FileLock
                Dim ds As DataSet = Load()
                Dim dt As DataTable = TableIn(ds, t, False)
                Dim rows As IEnumerable(Of DataRow) = Matching(dt, colCriteria)
                For Each dr As DataRow In rows
                    For Each kv As KeyValuePair(Of String, Object) In values
                        If dt.Columns.Contains(kv.Key) Then dr(kv.Key) = If(kv.Value, DBNull.Value)
                    Next
                Next
                Save(ds)
                Return rows.Count
            End SyncLock
        End Function

        Protected Overrides Function DeleteRows(t As Table, colCriteria As CriterionCollection) As Integer
            SyncLock FileLock
                Dim ds As DataSet = Load()
                Dim dt As DataTable = TableIn(ds, t, False)
                Dim rows As List(Of DataRow) = Matching(dt, colCriteria).ToList
                For Each dr As DataRow In rows
                    dt.Rows.Remove(dr)
                Next
                Save(ds)
                Return rows.Count
            End SyncLock
        End Function

        Protected Overrides Sub ReplaceRows(t As Table, rows As List(Of List(Of KeyValuePair(Of String, Object))))
            SyncLock FileLock
                Dim ds As DataSet = Load()
                Dim dt As DataTable = TableIn(ds, t, True)
                dt.Rows.Clear()
                For Each values As List(Of KeyValuePair(Of String, Object)) In rows
                    Dim dr As DataRow = dt.NewRow()
                    For Each kv As KeyValuePair(Of String, Object) In values
                        If dt.Columns.Contains(kv.Key) Then dr(kv.Key) = If(kv.Value, DBNull.Value)
                    Next
                    dt.Rows.Add(dr)
                Next
                Save(ds)
            End SyncLock
        End Sub

    End Class

End Namespace
