' Stand-in for the maker's DataservData library (not available): tables, their fields and the table list.
' A Table is one entry of Table.xml (see modMainProgram.LoadTables for the columns): where its data
' lives (StorageType, ConnectionString, DatabaseName), its fields and key fields, and the database
' object that reads and writes it (set by the loader, never serialized).
Namespace Global.DataservData

    <Serializable>
    Public Class Table

        ''' <summary>The values stored in Table.xml's StorageType column.</summary>
        Public Enum DataStoreType
            SQL = 0
            XML = 1
            Oracle = 2
            SQLite = 3
            ODBC = 4
            OracleManaged = 5
            MySQL = 6
        End Enum

        ''' <summary>The values stored in Table.xml's AppendMethod column. InsertCreateNew creates
        ''' a missing table before it is written or read.</summary>
        Public Enum AppendMethods
            Insert = 0
            InsertCreateNew = 1
        End Enum

        ''' <summary>The values stored in Table.xml's SchemaStyle column (XML stores): the schema
        ''' is written inside the data file, or read from SchemaLocation.</summary>
        Public Enum SchemaStyle
            Inline = 0
            External = 1
        End Enum

        Public Property Name As String = ""
        Public Property DatabaseName As String = ""
        Public Property Display As String = ""
        Public Property StorageType As DataStoreType = DataStoreType.SQL
        Public Property CommandType As System.Data.CommandType = System.Data.CommandType.Text
        Public Property IdentityColumn As String = ""
        Public Property AppendMethod As AppendMethods = AppendMethods.Insert
        Public Property ConnectionString As String = ""
        Public Property DisableProcessing As Boolean
        Public Property IsSnifferTable As Boolean
        Public Property CodeField As String = ""
        Public Property SerialField As String = ""
        Public Property ModelField As String = ""
        Public Property DateField As String = ""
        Public Property LocalCacheTableName As String = ""
        Public Property CacheTable As Table
        Public Property Fields As New FieldCollection
        Public Property KeyFields As New List(Of String)

        <NonSerialized> Private _Database As DataservDatabase

        ''' <summary>The database object that holds this table's data.</summary>
        Public Property Database As DataservDatabase
            Get
                Return _Database
            End Get
            Set(value As DataservDatabase)
                _Database = value
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>Builds the table from its Table.xml row, its Field rows and its KeyField rows.</summary>
        Public Sub New(drTable As DataRow, drFields() As DataRow, drKeyFields() As DataRow)
            Name = Text(drTable, "Name")
            DatabaseName = Text(drTable, "DatabaseName")
            If DatabaseName = "" Then DatabaseName = Name
            Display = Text(drTable, "Display")
            StorageType = CType(Number(drTable, "StorageType"), DataStoreType)
            Dim command As Integer = Number(drTable, "CommandType")
            If command <> 0 Then CommandType = CType(command, System.Data.CommandType)
            IdentityColumn = Text(drTable, "IdentityColumn")
            AppendMethod = CType(Number(drTable, "AppendMethod"), AppendMethods)
            ConnectionString = Text(drTable, "ConnectionString")
            DisableProcessing = Flag(drTable, "DisableProcessing")
            IsSnifferTable = Flag(drTable, "IsSnifferTable")
            CodeField = Text(drTable, "CodeField")
            SerialField = Text(drTable, "SerialField")
            ModelField = Text(drTable, "ModelField")
            DateField = Text(drTable, "DateField")
            LocalCacheTableName = Text(drTable, "LocalCacheTable")
            If drFields IsNot Nothing Then
                For Each dr As DataRow In drFields
                    Fields.Add(New Field(dr))
                Next
            End If
            If drKeyFields IsNot Nothing Then
                For Each dr As DataRow In drKeyFields
                    If Text(dr, "Name") <> "" Then KeyFields.Add(Text(dr, "Name"))
                Next
            End If
        End Sub

        ''' <summary>An empty DataTable named after the database table, one typed column per field
        ''' (with the field's default value; the identity column stays empty until given).</summary>
        Public Function ToDataTable() As DataTable
            Dim dt As New DataTable(DatabaseName)
            For Each f As Field In Fields
                Dim col As DataColumn = dt.Columns.Add(f.Name, f.DataType)
                If f.Name <> IdentityColumn AndAlso f.DefaultValue <> "" Then
                    Try
                        col.DefaultValue = Convert.ChangeType(f.DefaultValue, f.DataType, Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        ' A default that does not fit the field's type is left out.
                    End Try
                End If
            Next
            Return dt
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>Two tables are equal when they name the same database table with the same
        ''' fields (names and types, in order).</summary>
        Public Shared Operator =(a As Table, b As Table) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            If Not String.Equals(a.Name, b.Name, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not String.Equals(a.DatabaseName, b.DatabaseName, StringComparison.OrdinalIgnoreCase) Then Return False
            If a.Fields.Count <> b.Fields.Count Then Return False
            For i As Integer = 0 To a.Fields.Count - 1
                If Not String.Equals(a.Fields(i).Name, b.Fields(i).Name, StringComparison.OrdinalIgnoreCase) Then Return False
                If a.Fields(i).DataType IsNot b.Fields(i).DataType Then Return False
            Next
            Return True
        End Operator

        Public Shared Operator <>(a As Table, b As Table) As Boolean
            Return Not a = b
        End Operator

        Friend Shared Function Text(dr As DataRow, column As String) As String
            If dr Is Nothing OrElse Not dr.Table.Columns.Contains(column) OrElse IsDBNull(dr(column)) Then Return ""
            Return CStr(dr(column))
        End Function

        Friend Shared Function Number(dr As DataRow, column As String) As Integer
            Dim s As String = Text(dr, column)
            Dim i As Integer
            If Integer.TryParse(s, i) Then Return i
            Return 0
        End Function

        Friend Shared Function Flag(dr As DataRow, column As String) As Boolean
            Dim s As String = Text(dr, column)
            Dim b As Boolean
            If Boolean.TryParse(s, b) Then Return b
            Return s = "1" OrElse s = "-1"
        End Function

    End Class

    ''' <summary>One column of a table: its name, caption, .NET type and default value.</summary>
    <Serializable>
    Public Class Field
        Public Property Name As String = ""
        Public Property Display As String = ""
        Public Property DataType As Type = GetType(String)
        Public Property DefaultValue As String = ""

        Public Sub New(sName As String, sDisplay As String, tDataType As Type, Optional sDefaultValue As String = "")
            Name = sName
            Display = sDisplay
            DataType = If(tDataType, GetType(String))
            DefaultValue = If(sDefaultValue, "")
        End Sub

        ''' <summary>Builds the field from a Table.xml Field row; DataType holds a type name such as
        ''' System.Int32 (a missing "System." is added, an unknown name gives String).</summary>
        Public Sub New(dr As DataRow)
            Name = Table.Text(dr, "Name")
            Display = Table.Text(dr, "Display")
            DataType = TypeFromName(Table.Text(dr, "DataType"))
            DefaultValue = Table.Text(dr, "DefaultValue")
        End Sub

        Friend Shared Function TypeFromName(sName As String) As Type
            If String.IsNullOrWhiteSpace(sName) Then Return GetType(String)
            Dim t As Type = Type.GetType(sName.Trim, False, True)
            If t Is Nothing Then t = Type.GetType("System." & sName.Trim, False, True)
            If t Is Nothing Then
                Select Case sName.Trim.ToLowerInvariant
                    Case "integer", "int" : t = GetType(Integer)
                    Case "long" : t = GetType(Long)
                    Case "short" : t = GetType(Short)
                    Case "date", "datetime" : t = GetType(Date)
                    Case "bool" : t = GetType(Boolean)
                    Case "float" : t = GetType(Double)
                    Case Else : t = GetType(String)
                End Select
            End If
            Return t
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The fields of a table in their configured order, found by position or by name
    ''' (a name that is not there gives Nothing).</summary>
    <Serializable>
    Public Class FieldCollection
        Inherits List(Of Field)

        Default Public Overloads ReadOnly Property Item(sName As String) As Field
            Get
                Return Me.FirstOrDefault(Function(f) String.Equals(f.Name, sName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>All configured tables, found by position or by name (a name that is not there
    ''' gives Nothing).</summary>
    <Serializable>
    Public Class TableCollection
        Inherits System.Collections.CollectionBase

        Public Function Add(t As Table) As Integer
            Return List.Add(t)
        End Function

        Default Public Property Item(index As Integer) As Table
            Get
                Return CType(List(index), Table)
            End Get
            Set(value As Table)
                List(index) = value
            End Set
        End Property

        Default Public ReadOnly Property Item(sName As String) As Table
            Get
                If sName Is Nothing Then Return Nothing
                For Each t As Table In List
                    If String.Equals(t.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return t
                Next
                Return Nothing
            End Get
        End Property
    End Class

End Namespace
