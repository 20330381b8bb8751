' Stand-in for the Oracle managed data provider (not served here, and no Oracle server): a connection that refuses to open, so each caller's own failure path runs.
Namespace Global.Oracle.ManagedDataAccess.Client

    Public Enum OracleDbType
        Int32
        RefCursor
        Varchar2
    End Enum

    ''' <summary>
    ''' Raised by Open: there is no Oracle server or client here.
    ''' </summary>
    Public Class OracleException
        Inherits System.Data.Common.DbException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OracleConnection
        Implements IDisposable

        Public Property ConnectionString As String = ""
        ''' <summary>
        ''' This stub fixes the state at Closed because Open never succeeds, whereas the real
        ''' connection reports Open after a successful Open.
        ''' </summary>
        Public ReadOnly Property State As ConnectionState = ConnectionState.Closed

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Always fails: no Oracle database can be reached from this host.
        ''' </summary>
        Public Sub Open()
            Throw New OracleException($"Cannot connect to Oracle data source '{DataSource}': no Oracle server or client is available on this host.")
        End Sub

        Public Sub Close()
        End Sub

        Public Function CreateCommand() As OracleCommand
            Return New OracleCommand With {.Connection = Me}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' The Data Source part of the connection string, for the failure message.
        ''' </summary>
        Private ReadOnly Property DataSource As String
            Get
                For Each part In If(ConnectionString, "").Split(";"c)
                    Dim kv = part.Split({"="c}, 2)
                    If kv.Length = 2 AndAlso kv(0).Trim.Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then Return kv(1).Trim
                Next
                Return ""
            End Get
        End Property
    End Class

    Public Class OracleParameter
        Public Property ParameterName As String
        Public Property OracleDbType As OracleDbType = OracleDbType.Varchar2
        Public Property Size As Integer
        Public Property Direction As ParameterDirection = ParameterDirection.Input
        Public Property Value As Object

        Public Sub New(parameterName As String, type As OracleDbType)
            Me.ParameterName = parameterName
            OracleDbType = type
        End Sub

        Public Sub New(parameterName As String, type As OracleDbType, size As Integer)
            Me.New(parameterName, type)
            Me.Size = size
        End Sub

        ''' <summary>
        ''' This stub leaves OracleDbType at the Varchar2 default whatever the value is, whereas the
        ''' real provider infers the type from the value's .NET type.
        ''' </summary>
        Public Sub New(parameterName As String, value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub
    End Class

    Public Class OracleParameterCollection
        Private ReadOnly _items As New List(Of OracleParameter)

        Public Function Add(parameter As OracleParameter) As OracleParameter
            _items.Add(parameter)
            Return parameter
        End Function

        Public Function Add(name As String, type As OracleDbType) As OracleParameter
            Return Add(New OracleParameter(name, type))
        End Function

        Public Function Add(name As String, type As OracleDbType, size As Integer) As OracleParameter
            Return Add(New OracleParameter(name, type, size))
        End Function

        Public Function Add(name As String, value As Object) As OracleParameter
            Return Add(New OracleParameter(name, value))
        End Function

        Default Public ReadOnly Property Item(name As String) As OracleParameter
            Get
                Dim found = _items.FirstOrDefault(Function(p) String.Equals(p.ParameterName, name, StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New IndexOutOfRangeException($"Parameter '{name}' is not in the collection.")
                Return found
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Join(", ", _items.Select(Function(p) $"{p.ParameterName}={p.Value}"))
        End Function
    End Class

    Public Class OracleCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OracleConnection
        Public ReadOnly Property Parameters As New OracleParameterCollection

        Public Function ExecuteNonQuery() As Integer
            EnsureOpen()
            Return 0
        End Function

        Public Function ExecuteReader() As OracleDataReader
            EnsureOpen()
            Return Nothing
        End Function

        ''' <summary>
        ''' A command runs only on an open connection, and no connection ever opens here.
        ''' </summary>
        Friend Sub EnsureOpen()
            If Connection Is Nothing Then Throw New InvalidOperationException("The command has no connection.")
            If Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OracleDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OracleCommand

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OracleCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(dataSet As DataSet) As Integer
            If SelectCommand Is Nothing Then Throw New InvalidOperationException("SelectCommand is not set.")
            ' The real adapter's Fill opens a closed connection itself and closes it again
            ' afterwards. This stub instead demands a connection that is already open, and since
            ' State never leaves Closed, Fill always throws here.
            SelectCommand.EnsureOpen()
            Return 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Rows of a query; no query runs here, so none is ever returned.
    ''' </summary>
    Public Class OracleDataReader
        Implements IDisposable

        Private ReadOnly _rows As DataTableReader

        Friend Sub New(table As DataTable)
            _rows = table.CreateDataReader()
        End Sub

        Public Function Read() As Boolean
            Return _rows.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return _rows(name)
            End Get
        End Property

        Public Sub Close()
            _rows.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
