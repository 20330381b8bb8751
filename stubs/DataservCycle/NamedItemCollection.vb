' Stand-in for the maker's DataservCycle library (not available): the list behind its named collections.
Namespace Global.DataservCycle

    ''' <summary>
    ''' A thread-safe list of configuration items looked up by index or by name (an exact match
    ''' first, then one ignoring case; Nothing when none matches). Enumeration runs over a copy, so
    ''' timers may add or remove items while another thread walks the list. Remove of an item that
    ''' is not in the list does nothing.
    ''' </summary>
    <Serializable>
    Public MustInherit Class NamedItemCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As New List(Of T)

        ''' <summary>The name an item is found by.</summary>
        Protected MustOverride Function KeyOf(item As T) As String

        Public Function Add(item As T) As Integer
            SyncLock _items
                _items.Add(item)
                Return _items.Count - 1
            End SyncLock
        End Function

        Public Sub Remove(item As T)
            SyncLock _items
                _items.Remove(item)
            End SyncLock
        End Sub

        Public Sub RemoveAt(index As Integer)
            SyncLock _items
                _items.RemoveAt(index)
            End SyncLock
        End Sub

        Public Sub Clear()
            SyncLock _items
                _items.Clear()
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _items
                    Return _items.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                SyncLock _items
                    Return _items(index)
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As T
            Get
                If name Is Nothing Then Return Nothing
                SyncLock _items
                    For Each candidate As T In _items
                        If candidate IsNot Nothing AndAlso String.Equals(KeyOf(candidate), name, StringComparison.Ordinal) Then Return candidate
                    Next
                    For Each candidate As T In _items
                        If candidate IsNot Nothing AndAlso String.Equals(KeyOf(candidate), name, StringComparison.OrdinalIgnoreCase) Then Return candidate
                    Next
                End SyncLock
                Return Nothing
            End Get
        End Property

        Public Function Contains(item As T) As Boolean
            SyncLock _items
                Return _items.Contains(item)
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            SyncLock _items
                Return New List(Of T)(_items).GetEnumerator()
            End SyncLock
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Reads the configuration DataSets the library is built from.</summary>
    Friend NotInheritable Class ConfigRow
        Private Sub New()
        End Sub

        ''' <summary>A column's text, or "" when the column is missing or null.</summary>
        Public Shared Function Text(row As DataRow, column As String) As String
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ""
            Return CStr(row(column))
        End Function

        Public Shared Function Bool(row As DataRow, column As String, Optional fallback As Boolean = False) As Boolean
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return fallback
            Return CBool(row(column))
        End Function

        Public Shared Function Int(row As DataRow, column As String, Optional fallback As Integer = 0) As Integer
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return fallback
            Dim value As Integer
            If Integer.TryParse(CStr(row(column)), value) Then Return value
            Return fallback
        End Function

        ''' <summary>The rows nested under a row in the element (table) of the given name.</summary>
        Public Shared Function Children(row As DataRow, childTable As String) As DataRow()
            For Each relation As DataRelation In row.Table.ChildRelations
                If String.Equals(relation.ChildTable.TableName, childTable, StringComparison.OrdinalIgnoreCase) Then Return row.GetChildRows(relation)
            Next
            Return New DataRow() {}
        End Function

        ''' <summary>A configuration file of the configuration folder read with its schema, or only the
        ''' (empty) tables of the schema when the file does not exist.</summary>
        Public Shared Function ReadConfiguration(fileName As String, schema As String) As DataSet
            Dim ds As New DataSet
            ds.ReadXmlSchema(New IO.StringReader(schema))
            Dim file As String = IO.Path.Combine(Global.AlveZa.[Global].Configuration.ConfigurationDataPath, fileName)
            If IO.File.Exists(file) Then ds.ReadXml(file)
            Return ds
        End Function
    End Class

End Namespace
