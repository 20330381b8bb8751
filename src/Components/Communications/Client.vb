Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Components.Communications

    ''' <summary>
    ''' One connection to the engine. Start reads the connection on a background thread, cuts the
    ''' incoming bytes into requests and raises RequestRecieved for each one. Two forms arrive:
    ''' HTTP requests ("GET /LaunchHMI?A=1 HTTP/1.1", headers, and a body for a POST), which mark
    ''' the client as a Browser, and bare request lines ("GET /LaunchHMI?A=1", the form the engine
    ''' itself sends to its HMIs), which mark it as an HMI. Responses are written back with Send.
    ''' A client made with New() has no connection (the engine's own DummyClient).
    ''' </summary>
    Public Class Client

        Public Enum ClientType
            Unknown
            Browser
            HMI
        End Enum

        Public Event RequestRecieved(sender As Object, myRequest As Request)
        ''' <summary>
        ''' Raised once when the connection has ended (closed by either side).
        ''' </summary>
        Public Event CleanupRequested(cleanmeup As Client)

        Private Const BareRequestWaitMicroseconds As Integer = 50000

        Private ReadOnly _writeLock As New Object
        Private _readThread As Thread
        Private _checking As Boolean = False
        Private _cleanupRaised As Integer = 0

        Public ReadOnly Property Socket As Socket
        Public ReadOnly Property ConnectionStream As Stream
        Public Property Type As ClientType = ClientType.Unknown
        ''' <summary>
        ''' Version of the connected program, taken from the product version in its User-Agent
        ''' header ("Name/1.2.3.4"); "0.0.0.0" until one is seen.
        ''' </summary>
        Public Property AssemblyVersion As String = "0.0.0.0"
        ''' <summary>
        ''' Time of the last request read from this client; MinValue until the first.
        ''' </summary>
        Public Property LastRequestTime As Date = Date.MinValue
        ''' <summary>
        ''' This client's requests that are in the request collection (not yet removed).
        ''' </summary>
        Public ReadOnly Property Requests As New List(Of Request)

        Public Sub New()
        End Sub

        Public Sub New(connection As Socket)
            Socket = connection
            ConnectionStream = New NetworkStream(connection, False)
        End Sub

        ''' <summary>
        ''' Begins reading requests. A client without a connection has nothing to read.
        ''' </summary>
        Public Sub Start()
            If Socket Is Nothing OrElse _checking Then Exit Sub
            _checking = True
            _readThread = New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "Client " & SafeEndPoint()}
            _readThread.Start()
        End Sub

        ''' <summary>
        ''' Stops reading requests; the connection itself is left as it is.
        ''' </summary>
        Public Sub StopChecking()
            _checking = False
        End Sub

        Public Sub Send(data As Byte())
            If ConnectionStream Is Nothing OrElse data Is Nothing Then Exit Sub
            SyncLock _writeLock
                ConnectionStream.Write(data, 0, data.Length)
                ConnectionStream.Flush()
            End SyncLock
        End Sub

        Public Sub Send(text As String)
            Send(Encoding.UTF8.GetBytes(If(text, "")))
        End Sub

        ''' <summary>
        ''' Ends the connection and raises CleanupRequested.
        ''' </summary>
        Public Sub Close()
            _checking = False
            If Socket IsNot Nothing Then
                Try
                    Socket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                End Try
                Socket.Close()
            End If
            RaiseCleanup()
        End Sub

        Private Sub RaiseCleanup()
            If Interlocked.Exchange(_cleanupRaised, 1) = 0 Then RaiseEvent CleanupRequested(Me)
        End Sub

        Private Function SafeEndPoint() As String
            Try
                Return Socket.RemoteEndPoint.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Sub ReadLoop()
            Dim pending As New List(Of Byte)
            Dim chunk(8191) As Byte
            Try
                While _checking
                    ' Poll wakes every 50 ms so StopChecking is noticed while the line is quiet.
                    If Not Socket.Poll(BareRequestWaitMicroseconds, SelectMode.SelectRead) Then
                        ' Nothing more arrived: a bare request line sent without a line end is
                        ' complete.
                        If pending.Count > 0 AndAlso Not LooksLikeHttp(pending) Then
                            Dispatch(pending.ToArray, Nothing)
                            pending.Clear()
                        End If
                        Continue While
                    End If
                    Dim count As Integer = ConnectionStream.Read(chunk, 0, chunk.Length)
                    If count <= 0 Then Exit While
                    pending.AddRange(chunk.Take(count))
                    TakeCompleteRequests(pending)
                End While
                ' A bare request cut off by the end of the connection still counts.
                If _checking AndAlso pending.Count > 0 AndAlso Not LooksLikeHttp(pending) Then Dispatch(pending.ToArray, Nothing)
            Catch ex As Exception
                ' The connection failed or was closed locally; either way it is over.
            End Try
            If _checking Then
                _checking = False
                Try
                    Socket.Close()
                Catch ex As Exception
                End Try
                RaiseCleanup()
            End If
        End Sub

        ''' <summary>
        ''' Takes every complete request off the front of pending and dispatches it.
        ''' </summary>
        Private Sub TakeCompleteRequests(pending As List(Of Byte))
            While pending.Count > 0
                Dim lineEnd As Integer = pending.IndexOf(CByte(10))
                If lineEnd < 0 Then Exit Sub
                Dim firstLine As String = Encoding.UTF8.GetString(pending.ToArray, 0, lineEnd).TrimEnd(ChrW(13))
                If firstLine.Trim = "" Then
                    pending.RemoveRange(0, lineEnd + 1)
                    Continue While
                End If

                If Not Request.IsHttpRequestLine(firstLine) Then
                    Dispatch(pending.GetRange(0, lineEnd + 1).ToArray, Nothing)
                    pending.RemoveRange(0, lineEnd + 1)
                    Continue While
                End If

                Dim bytes As Byte() = pending.ToArray
                Dim headerEnd As Integer = Request.FindHeaderEnd(bytes)
                If headerEnd < 0 Then Exit Sub
                Dim headers = Request.ParseHeaders(Encoding.UTF8.GetString(bytes, 0, headerEnd))
                Dim bodyLength As Integer = 0
                If headers.ContainsKey("Content-Length") Then Integer.TryParse(headers("Content-Length").Trim, bodyLength)
                Dim bodyStart As Integer = Request.BodyStart(bytes, headerEnd)
                If bytes.Length < bodyStart + bodyLength Then Exit Sub
                Dispatch(pending.GetRange(0, bodyStart + bodyLength).ToArray, headers)
                pending.RemoveRange(0, bodyStart + bodyLength)
            End While
        End Sub

        Private Shared Function LooksLikeHttp(pending As List(Of Byte)) As Boolean
            Dim text As String = Encoding.UTF8.GetString(pending.ToArray)
            Dim lineEnd As Integer = text.IndexOf(ChrW(10))
            Dim firstLine As String = If(lineEnd < 0, text, text.Substring(0, lineEnd)).TrimEnd(ChrW(13))
            Return Request.IsHttpRequestLine(firstLine)
        End Function

        Private Sub Dispatch(message As Byte(), headers As Dictionary(Of String, String))
            Dim contentType As Request.PostContentTypes = Request.PostContentTypes.IsGetNotPost
            If headers Is Nothing Then
                If Type = ClientType.Unknown Then Type = ClientType.HMI
            Else
                If Type = ClientType.Unknown Then Type = ClientType.Browser
                If headers.ContainsKey("User-Agent") Then
                    Dim product As String = headers("User-Agent").Trim.Split(" "c)(0)
                    Dim slash As Integer = product.IndexOf("/"c)
                    Dim version As Version = Nothing
                    If slash > 0 AndAlso Version.TryParse(product.Substring(slash + 1), version) Then AssemblyVersion = version.ToString
                End If
                If Encoding.UTF8.GetString(message).StartsWith("POST ", StringComparison.OrdinalIgnoreCase) Then
                    Dim postType As String = If(headers.ContainsKey("Content-Type"), headers("Content-Type"), "")
                    contentType = If(postType.StartsWith("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase),
                                     Request.PostContentTypes.UrlEncoded, Request.PostContentTypes.Raw)
                End If
            End If

            LastRequestTime = Now
            Dim myRequest As New Request(Me, message, contentType)
            RaiseEvent RequestRecieved(Me, myRequest)
        End Sub

    End Class

End Namespace
