' Stand-in for the maker's DataservNeighborhood library (not available): sister systems on the network and collections that report their changes.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Global.DataservNeighborhood

    ''' <summary>An object known by an Identity that reports property changes.</summary>
    Public MustInherit Class PropertyNotifier
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public MustOverride ReadOnly Property Identity As String

        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>An observable collection whose items can also be read and replaced by Identity (Nothing when missing).</summary>
    Public Class NotifiableCollection(Of T As PropertyNotifier)
        Inherits ObservableCollection(Of T)

        Default Public Overloads Property Item(ByVal identity As String) As T
            Get
                Return Me.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Identity = identity)
            End Get
            Set(value As T)
                Dim existing = Item(identity)
                If existing Is Nothing Then
                    Add(value)
                Else
                    Me(IndexOf(existing)) = value
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A sister system (a SYSTEM row of SisterSystem.xml); isLocal marks this engine's own entry,
    ''' which is not checked. A sister is checked every few seconds by
    ''' connecting to its listener; OnlineStateChanged reports each change. Requests are passed to
    ''' it over HTTP.
    ''' </summary>
    Public Class DataservSystem
        Inherits PropertyNotifier

        Public Const CheckIntervalMs As Integer = 10000
        Public Const TimeoutMs As Integer = 3000

        Public Event OnlineStateChanged(ByVal sender As DataservSystem, ByVal online As Boolean)

        Public Property Display As String = ""
        Public Property GUID As String = ""
        Public Property SIQSerial As String = ""
        Public Property HostName As String = ""
        Public Property IP As String = ""
        Public Property ListenPort As Integer = 19336
        Public Property SystemType As String = ""
        Public Property Line As String = ""
        Public Property Generation As Integer = 1

        Private _online As Boolean
        Private ReadOnly _timer As Timer
        Private _checking As Integer

        Public Sub New(ByVal row As DataRow, ByVal isLocal As Boolean)
            Display = Text(row, "Display")
            GUID = Text(row, "GUID")
            SIQSerial = Text(row, "SIQSerial")
            HostName = Text(row, "HostName")
            IP = Text(row, "IP")
            Integer.TryParse(Text(row, "ListenPort"), ListenPort)
            SystemType = Text(row, "SystemType")
            Line = Text(row, "Line")
            If Text(row, "Generation") <> "" Then Generation = CInt(row("Generation"))
            If Not isLocal Then _timer = New Timer(AddressOf Check, Nothing, 0, CheckIntervalMs)
        End Sub

        Private Shared Function Text(ByVal row As DataRow, ByVal column As String) As String
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ""
            Return row(column).ToString
        End Function

        Public Overrides ReadOnly Property Identity As String
            Get
                Return If(String.IsNullOrEmpty(GUID), Display, GUID)
            End Get
        End Property

        Private ReadOnly Property Address As String
            Get
                Return If(String.IsNullOrEmpty(IP), HostName, IP)
            End Get
        End Property

        Public Property Online As Boolean
            Get
                Return _online
            End Get
            Private Set(value As Boolean)
                If value = _online Then Return
                _online = value
                OnPropertyChanged("Online")
                RaiseEvent OnlineStateChanged(Me, value)
            End Set
        End Property

        Private Sub Check(ByVal state As Object)
            If Interlocked.Exchange(_checking, 1) = 1 Then Return
            Try
                Using c As New TcpClient
                    Dim attempt = c.ConnectAsync(Address, ListenPort)
                    Online = attempt.Wait(TimeoutMs) AndAlso c.Connected
                End Using
            Catch
                Online = False
            Finally
                Interlocked.Exchange(_checking, 0)
            End Try
        End Sub

        ''' <summary>Sends a command (a request path such as "PutFile?Path=..." or "GET /x?y") to the sister and returns its reply.</summary>
        Public Function IssueCommand(ByVal command As String) As String
            Dim path As String = If(command, "").Trim
            If path.StartsWith("GET ", StringComparison.OrdinalIgnoreCase) Then path = path.Substring(4).Trim
            Dim space = path.IndexOf(" "c)
            If space > 0 AndAlso path.Substring(space).Trim.StartsWith("HTTP/", StringComparison.OrdinalIgnoreCase) Then path = path.Substring(0, space)
            path = path.TrimStart("/"c)
            Dim req = DirectCast(WebRequest.Create(String.Format("http://{0}:{1}/{2}", Address, ListenPort, path)), HttpWebRequest)
            req.Timeout = 30000
            Try
                Using resp = req.GetResponse, reader As New IO.StreamReader(resp.GetResponseStream)
                    Online = True
                    Return reader.ReadToEnd
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Online = True
                Using reader As New IO.StreamReader(ex.Response.GetResponseStream)
                    Return reader.ReadToEnd
                End Using
            Catch
                Online = False
                Throw
            End Try
        End Function

        ''' <summary>Passes a request addressed to this system on to it; the reply is returned.</summary>
        Public Function DispatchRequest(ByVal request As AlveZa.Components.Communications.Request) As String
            Return IssueCommand(request.OriginalRequest)
        End Function

        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

End Namespace
