Imports System.Text
Imports System.Text.RegularExpressions

Namespace Components.Communications

    ''' <summary>
    ''' One request to the engine, parsed from its text: "GET /LaunchHMI?A=1&amp;B=2" with or
    ''' without " HTTP/1.1", headers and, for a POST, a body. MainCommand is the path without its
    ''' leading "/" ("LaunchHMI") and QueryString holds the parameters (A -> "1", B -> "2"); both
    ''' are percent-decoded, except that "%%" (the start or end of an insert) is kept as written.
    ''' </summary>
    Public Class Request

        Public Enum PostContentTypes
            ''' <summary>A GET (or a request without a body): parameters come from the query.</summary>
            IsGetNotPost
            ''' <summary>A form POST: the body's name=value pairs join the query's.</summary>
            UrlEncoded
            ''' <summary>Any other POST: the body is kept whole in PostData.</summary>
            Raw
        End Enum

        Public Enum Beltador_Command
            Unknown
            Read
        End Enum

        ''' <summary>
        ''' Parameters that steer how a request is handled rather than naming data, left out of
        ''' GetCleanQueryString.
        ''' </summary>
        Private Shared ReadOnly ControlParameters As String() = {"WRITESTYLE", "AUTOPOLL", "SESSIONKEY"}

        Private ReadOnly _postContentType As PostContentTypes = PostContentTypes.IsGetNotPost
        Private _method As String = "GET"

        Public Property Client As Client
        Public Property DataservSystem As Global.DataservNeighborhood.DataservSystem
        Public Property GUID As Guid = Guid.NewGuid
        Public ReadOnly Property Inception As Date = Now
        ''' <summary>Request line without the HTTP version, e.g. "GET /LaunchHMI?A=1&amp;B=2".</summary>
        Public Property OriginalRequest As String = ""
        Public Property MainCommand As String = ""
        ''' <summary>Parameters by name (names compare case-insensitively); a missing name gives Nothing.</summary>
        Public Property QueryString As New Hashtable(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Parameter values as received, before inserts are parsed, by upper-cased name.</summary>
        Public Property OriginalQueryString As New Hashtable(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The body of a POST that is not a form (PostContentTypes.Raw).</summary>
        Public ReadOnly Property PostData As String = ""
        Public Property Handled As Boolean = False
        Public Property Satisfied As Boolean = False
        ''' <summary>Set on requests spawned by a sequence of operations.</summary>
        Public Property FromSequence As Boolean = False

        Public Sub New(client As Client, data As Byte(), contentType As PostContentTypes)
            Me.Client = client
            _postContentType = contentType
            Parse(Encoding.UTF8.GetString(If(data, New Byte() {})))
        End Sub

        ''' <summary>
        ''' A request addressed to a sister system, dispatched through that system.
        ''' </summary>
        Public Sub New(system As Global.DataservNeighborhood.DataservSystem, command As String)
            Me.DataservSystem = system
            Parse(If(command, ""))
        End Sub

        ''' <summary>
        ''' Ends the request whatever its state: it counts as handled and satisfied.
        ''' </summary>
        Public Sub ForceSatisfied(value As Boolean)
            Handled = value
            Satisfied = value
        End Sub

        ''' <summary>
        ''' Milliseconds between handlings of a polling request (its AUTOPOLL parameter); 0 for a
        ''' request handled once.
        ''' </summary>
        Public ReadOnly Property PollInterval As Integer
            Get
                Dim interval As Integer = 0
                If QueryString("AUTOPOLL") IsNot Nothing Then Integer.TryParse(QueryString("AUTOPOLL").ToString, interval)
                Return Math.Max(interval, 0)
            End Get
        End Property

        Public ReadOnly Property BeltadorCommand As Beltador_Command
            Get
                If String.Equals(MainCommand, "READ", StringComparison.OrdinalIgnoreCase) Then Return Beltador_Command.Read
                Return Beltador_Command.Unknown
            End Get
        End Property

        ''' <summary>Address of the sender without its port, "" when there is no connection.</summary>
        Public ReadOnly Property HostIP As String
            Get
                Try
                    If Client Is Nothing OrElse Client.Socket Is Nothing Then Return ""
                    Return CType(Client.Socket.RemoteEndPoint, Net.IPEndPoint).Address.ToString
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' A copy of the parameters without the ones that steer the handling (WRITESTYLE,
        ''' AUTOPOLL, SESSIONKEY), leaving those that name data, such as tags to write.
        ''' </summary>
        Public Function GetCleanQueryString() As Hashtable
            Dim clean As New Hashtable(StringComparer.OrdinalIgnoreCase)
            For Each entry As DictionaryEntry In QueryString
                If Not ControlParameters.Contains(entry.Key.ToString.ToUpperInvariant) Then clean(entry.Key) = entry.Value
            Next
            Return clean
        End Function

        Public Overrides Function ToString() As String
            Return OriginalRequest
        End Function

#Region " Parsing "

        Private Shared ReadOnly HttpVersion As New Regex("\sHTTP/\d+(\.\d+)?\s*$", RegexOptions.IgnoreCase)

        Private Sub Parse(text As String)
            Dim head As String = text
            Dim body As String = ""
            Dim headerEnd As Integer = FindHeaderEnd(Encoding.UTF8.GetBytes(text))
            If headerEnd >= 0 Then
                Dim bytes = Encoding.UTF8.GetBytes(text)
                head = Encoding.UTF8.GetString(bytes, 0, headerEnd)
                Dim start As Integer = BodyStart(bytes, headerEnd)
                body = Encoding.UTF8.GetString(bytes, start, bytes.Length - start)
            End If

            Dim requestLine As String = head.Replace(vbCr, "").Split(ChrW(10))(0).Trim

            Dim target As String = HttpVersion.Replace(requestLine, "").Trim
            Dim firstSpace As Integer = target.IndexOf(" "c)
            If firstSpace > 0 AndAlso Regex.IsMatch(target.Substring(0, firstSpace), "^[A-Za-z]+$") Then
                _method = target.Substring(0, firstSpace).ToUpperInvariant
                target = target.Substring(firstSpace + 1).Trim
            End If
            OriginalRequest = _method & " " & target

            Dim query As String = ""
            Dim questionMark As Integer = target.IndexOf("?"c)
            If questionMark >= 0 Then
                query = target.Substring(questionMark + 1)
                target = target.Substring(0, questionMark)
            End If
            MainCommand = Decode(target.TrimStart("/"c), False)
            AddParameters(query, False)

            Select Case _postContentType
                Case PostContentTypes.UrlEncoded
                    AddParameters(body.Trim, True)
                Case PostContentTypes.Raw
                    _PostData = body
            End Select
        End Sub

        Private Sub AddParameters(query As String, formEncoded As Boolean)
            For Each pair As String In query.Split("&"c)
                If pair = "" Then Continue For
                Dim equals As Integer = pair.IndexOf("="c)
                Dim name As String = Decode(If(equals < 0, pair, pair.Substring(0, equals)), formEncoded)
                Dim value As String = If(equals < 0, "", Decode(pair.Substring(equals + 1), formEncoded))
                QueryString(name) = value
            Next
        End Sub

        ''' <summary>
        ''' Percent-decodes text as UTF-8. "%%" stays as it is, so inserts such as
        ''' "%%TAGGROUP::A::TAG::B%%" survive; "+" becomes a space only in form bodies, since the
        ''' engine's own requests carry Base64 in their queries.
        ''' </summary>
        Friend Shared Function Decode(text As String, formEncoded As Boolean) As String
            Dim result As New StringBuilder
            Dim pendingBytes As New List(Of Byte)
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                If c = "%"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "%"c Then
                    FlushBytes(pendingBytes, result)
                    result.Append("%%")
                    i += 2
                    Continue While
                End If
                If c = "%"c AndAlso i + 2 < text.Length AndAlso Uri.IsHexDigit(text(i + 1)) AndAlso Uri.IsHexDigit(text(i + 2)) Then
                    pendingBytes.Add(Convert.ToByte(text.Substring(i + 1, 2), 16))
                    i += 3
                    Continue While
                End If
                FlushBytes(pendingBytes, result)
                result.Append(If(formEncoded AndAlso c = "+"c, " "c, c))
                i += 1
            End While
            FlushBytes(pendingBytes, result)
            Return result.ToString
        End Function

        Private Shared Sub FlushBytes(pendingBytes As List(Of Byte), result As StringBuilder)
            If pendingBytes.Count = 0 Then Exit Sub
            result.Append(Encoding.UTF8.GetString(pendingBytes.ToArray))
            pendingBytes.Clear()
        End Sub

        Friend Shared Function IsHttpRequestLine(line As String) As Boolean
            Return HttpVersion.IsMatch(line)
        End Function

        ''' <summary>
        ''' Index of the blank line that ends the headers (its first line-end byte), or -1.
        ''' </summary>
        Friend Shared Function FindHeaderEnd(bytes As Byte()) As Integer
            For i As Integer = 0 To bytes.Length - 2
                If bytes(i) = 10 AndAlso bytes(i + 1) = 10 Then Return i
                If bytes(i) = 13 AndAlso i + 3 < bytes.Length AndAlso bytes(i + 1) = 10 AndAlso bytes(i + 2) = 13 AndAlso bytes(i + 3) = 10 Then Return i
            Next
            Return -1
        End Function

        Friend Shared Function BodyStart(bytes As Byte(), headerEnd As Integer) As Integer
            Return headerEnd + If(bytes(headerEnd) = 13, 4, 2)
        End Function

        Friend Shared Function ParseHeaders(text As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In text.Replace(vbCr, "").Split(ChrW(10))
                If IsHttpRequestLine(line) Then Continue For
                Dim colon As Integer = line.IndexOf(":"c)
                If colon > 0 Then result(line.Substring(0, colon).Trim) = line.Substring(colon + 1).Trim
            Next
            Return result
        End Function

#End Region

    End Class

End Namespace
