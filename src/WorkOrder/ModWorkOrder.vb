Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports AlveZa.BeltadorData.WorkOrder.Models
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags
Imports AlveZa.WorkOrder
Imports AlveZa.WorkOrder.Validation
Imports DataservData

''' <summary>
''' Work orders at run time. Their definitions are the files WorkOrders\{Id}.xml under the
''' configuration data path (written by the Work Order Designer or by a PutFile request). A work
''' order whose trigger tag takes its trigger value is opened, and its pages are served as HTML at
''' /WorkOrder?Action=Page&amp;WorkOrder={Id}[&amp;Page={Number}].
''' </summary>
Module ModWorkOrder

    Private Const WorkOrdersFolderName As String = "WorkOrders"

    Private ReadOnly WorkOrderTriggerLock As New Object
    ''' <summary>Definitions by the full name of their trigger tag ("TAGGROUP::g::TAG::t").</summary>
    Private _workOrderTriggers As New Dictionary(Of String, List(Of WorkOrderDefinition))(StringComparer.OrdinalIgnoreCase)
    Private _workOrderTriggerHandlerAttached As Boolean = False

#Region "Definitions"

    Friend Function GetWorkOrderDefinitionsDirectory() As String
        Return Path.Combine([Global].Configuration.ConfigurationDataPath, WorkOrdersFolderName)
    End Function

    ''' <summary>
    ''' Reads, schema-checks and rule-checks WorkOrders\{Id}.xml. An id that is not a plain file
    ''' name (such as "..\Tag") is refused.
    ''' </summary>
    Friend Function LoadWorkOrderDefinition(workOrderId As String) As WorkOrderDefinition
        If String.IsNullOrWhiteSpace(workOrderId) Then Throw New ArgumentException("A work order id is required.")
        Dim id As String = workOrderId.Trim()
        If id.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse id.Contains("/") OrElse id.Contains("\") OrElse id = "." OrElse id = ".." Then
            Throw New ArgumentException("'" & workOrderId & "' is not a valid work order id.")
        End If
        Return WorkOrderDefinitionLoader.LoadFromFile(Path.Combine(GetWorkOrderDefinitionsDirectory(), id & ".xml"))
    End Function

    ''' <summary>
    ''' True when a file sent by PutFile is a work order definition: an .xml file in a WorkOrders
    ''' folder, e.g. "WorkOrders\WO-100.xml".
    ''' </summary>
    Public Function IsWorkOrderDefinitionPutFileName(fileName As String) As Boolean
        If String.IsNullOrWhiteSpace(fileName) Then Return False
        Dim parts = fileName.Trim().Replace("\"c, "/"c).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length < 2 Then Return False
        Return parts(parts.Length - 1).EndsWith(".xml", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(parts(parts.Length - 2), WorkOrdersFolderName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Called after a definition was written or deleted: reloads the triggers and sets
    ''' WorkOrder::IsUpdated so clients know the definitions changed.
    ''' </summary>
    Public Sub NotifyWorkOrderDefinitionsSaved()
        RefreshWorkOrderEngineTriggers()
        Try
            Dim isUpdated As Tag = AllDataservTaglist.Tag("WorkOrder", "IsUpdated")
            If isUpdated IsNot Nothing Then isUpdated.Value = True
        Catch ex As Exception
            LogWorkOrder("Could not set WorkOrder::IsUpdated.", LogItem.DataservEvents.TagValueAssignmentFailed, ex)
        End Try
    End Sub

#End Region

#Region "Triggers"

    ''' <summary>
    ''' Reloads every definition of the WorkOrders folder and keeps those with a trigger tag. A
    ''' file that fails to load is logged and skipped.
    ''' </summary>
    Public Sub RefreshWorkOrderEngineTriggers()
        Dim triggers As New Dictionary(Of String, List(Of WorkOrderDefinition))(StringComparer.OrdinalIgnoreCase)
        Dim folder As String = GetWorkOrderDefinitionsDirectory()
        If Directory.Exists(folder) Then
            For Each file As String In Directory.GetFiles(folder, "*.xml")
                Try
                    Dim def As WorkOrderDefinition = WorkOrderDefinitionLoader.LoadFromFile(file)
                    Dim tagName As String = NormalizeTriggerTagName(def.TriggerTag)
                    If tagName = "" Then Continue For
                    If AllDataservTaglist.Tag(tagName) Is Nothing Then
                        LogWorkOrder("Work order '" & def.Id & "' is triggered by '" & tagName & "', which is not a tag of the tag list.", LogItem.DataservEvents.LoadConfigFailed)
                    End If
                    If Not triggers.ContainsKey(tagName) Then triggers(tagName) = New List(Of WorkOrderDefinition)
                    triggers(tagName).Add(def)
                Catch ex As Exception
                    LogWorkOrder("Failed to load work order definition '" & file & "'.", LogItem.DataservEvents.LoadConfigFailed, ex)
                End Try
            Next
        End If

        SyncLock WorkOrderTriggerLock
            _workOrderTriggers = triggers
            If Not _workOrderTriggerHandlerAttached Then
                ' Tag.ValueChanged is shared, so the handler also sees the tags of a reloaded tag list.
                AddHandler Tag.ValueChanged, AddressOf WorkOrderTriggerTag_ValueChanged
                _workOrderTriggerHandlerAttached = True
            End If
        End SyncLock
    End Sub

    ''' <summary>"%%TAGGROUP::Line::TAG::Start%%" and "TAGGROUP::Line::TAG::Start" name the same tag.</summary>
    Private Function NormalizeTriggerTagName(triggerTag As String) As String
        Dim s As String = If(triggerTag, "").Trim()
        If s.StartsWith("%%") AndAlso s.EndsWith("%%") AndAlso s.Length >= 4 Then s = s.Substring(2, s.Length - 4).Trim()
        Return s
    End Function

    ''' <summary>
    ''' A blank trigger value opens the work order on every change of the tag; otherwise the new
    ''' value must equal the trigger value (converted to the tag's type, so "1" matches True).
    ''' </summary>
    Friend Function WorkOrderTriggerValueMatches(triggerValue As String, myTag As Tag) As Boolean
        Dim wanted As String = If(triggerValue, "").Trim()
        If wanted = "" Then Return True
        Dim current As Object = myTag.Value
        If current Is Nothing Then Return False
        If String.Equals(Convert.ToString(current, Globalization.CultureInfo.InvariantCulture), wanted, StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            Return Object.Equals(Tag.ConvertToType(wanted, myTag.Type), current)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub WorkOrderTriggerTag_ValueChanged(sender As Object, e As EventArgs)
        Dim myTag As Tag = TryCast(sender, Tag)
        If myTag Is Nothing Then Exit Sub
        Dim defs As List(Of WorkOrderDefinition) = Nothing
        SyncLock WorkOrderTriggerLock
            If _workOrderTriggers.Count = 0 OrElse Not _workOrderTriggers.TryGetValue(myTag.FullName, defs) Then Exit Sub
        End SyncLock
        ' The tag's setter raised this event, so nothing may be thrown back into it.
        For Each def In defs
            Try
                If WorkOrderTriggerValueMatches(def.TriggerValue, myTag) Then RequestWorkOrderOpen(def.Id)
            Catch ex As Exception
                LogWorkOrder("Work order trigger failed for '" & def.Id & "'.", LogItem.DataservEvents.TagValueAssignmentFailed, ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Opens the work order's first page from this engine's listener in the default browser, as
    ''' the designer's preview does. Also offered to plugins (EngineMethods.RequestWorkOrderOpen).
    ''' </summary>
    Public Sub RequestWorkOrderOpen(workOrderName As String)
        Try
            Dim def As WorkOrderDefinition = LoadWorkOrderDefinition(workOrderName)
            Dim url As String = $"http://127.0.0.1:{iListenPort}/WorkOrder?Action=Page&WorkOrder={Uri.EscapeDataString(def.Id)}"
            LogWorkOrder("Opening work order '" & def.Id & "': " & url, LogItem.DataservEvents.Checkpoint)
            Process.Start(New ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})
        Catch ex As Exception
            LogWorkOrder("Could not open work order '" & workOrderName & "'.", LogItem.DataservEvents.FileOperationFailed, ex)
        End Try
    End Sub

#End Region

#Region "Page route"

    ''' <summary>
    ''' Answers /WorkOrder?Action=Page&amp;WorkOrder={Id}[&amp;Page={Number}] with the page as an
    ''' HTML document (404 for an unknown work order or page). Other actions get RespondBadCommand.
    ''' </summary>
    Public Sub RespondWorkOrder(myRequest As Request)
        Dim action As String = If(myRequest.QueryString("Action"), "").ToString()
        If Not String.Equals(action, "Page", StringComparison.OrdinalIgnoreCase) Then
            RespondBadCommand(myRequest, "WorkOrder action '" & action & "' is not supported.")
            Exit Sub
        End If
        Dim workOrderId As String = If(myRequest.QueryString("WorkOrder"), "").ToString()
        Dim pageNumber As Integer = 0
        If myRequest.QueryString("Page") IsNot Nothing Then Integer.TryParse(myRequest.QueryString("Page").ToString(), pageNumber)

        Dim status As String = "200 OK"
        Dim html As String
        Try
            html = RenderWorkOrderPageHtml(workOrderId, pageNumber)
        Catch ex As Exception When TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is ArgumentException
            status = "404 Not Found"
            html = WorkOrderMessageHtml("Work order not found", ex.Message)
        Catch ex As Exception
            LogWorkOrder("Failed to render work order '" & workOrderId & "'.", LogItem.DataservEvents.RequestHandleFailed, ex)
            status = "500 Internal Server Error"
            html = WorkOrderMessageHtml("Work order could not be shown", ex.Message)
        End Try
        RespondWorkOrderHtml(myRequest, status, html)
    End Sub

    Private Sub RespondWorkOrderHtml(myRequest As Request, status As String, html As String)
        Dim body() As Byte = Encoding.UTF8.GetBytes(html)
        Dim head As String = "HTTP/1.1 " & status & vbCrLf
        head &= "Date: " & DateTime.UtcNow.ToString("r") & vbCrLf
        head &= "Content-Type: text/html; charset=utf-8" & vbCrLf
        head &= "Cache-Control: no-cache" & vbCrLf
        head &= "Connection: close" & vbCrLf
        head &= "Content-Length: " & body.Length & vbCrLf
        head &= vbCrLf
        If myRequest.Client IsNot Nothing Then
            myRequest.Client.Send(Encoding.UTF8.GetBytes(head).Concat(body).ToArray())
            Try
                If myRequest.Client.Socket IsNot Nothing Then myRequest.Client.Socket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
        End If
        myRequest.Satisfied = True
    End Sub

    ''' <summary>
    ''' The HTML document of one page of a work order. pageNumber is the page's Number; 0 or less
    ''' gives the first page. The page is a GET form whose Next button opens the following page
    ''' (the browser holds it back until required fields and acknowledgements are filled in).
    ''' </summary>
    Public Function RenderWorkOrderPageHtml(workOrderId As String, pageNumber As Integer) As String
        Dim def As WorkOrderDefinition = LoadWorkOrderDefinition(workOrderId)
        Dim pages = def.Pages.OrderBy(Function(p) p.Number).ToList()
        Dim index As Integer = If(pageNumber <= 0, 0, pages.FindIndex(Function(p) p.Number = pageNumber))
        If index < 0 Then Throw New ArgumentException("Work order '" & def.Id & "' has no page " & pageNumber & ".")
        Dim page As WorkOrderPage = pages(index)
        Dim title As String = If(String.IsNullOrWhiteSpace(def.Title), def.Id, def.Title)

        Dim sb As New StringBuilder()
        sb.Append("<!DOCTYPE html><html><head><meta charset=""utf-8"" />")
        sb.Append("<title>").Append(WorkOrderHtmlEncode(title)).Append(" - Page ").Append(page.Number).Append("</title>")
        sb.Append("<style>body{font-family:sans-serif;margin:2em;max-width:50em}.wo-element{margin:1em 0}")
        sb.Append("label{display:block;margin-bottom:.3em}img{max-width:100%}.wo-nav{margin-top:2em}</style>")
        sb.Append("</head><body>")
        sb.Append("<h1>").Append(WorkOrderHtmlEncode(title)).Append("</h1>")
        sb.Append("<h2>Page ").Append(index + 1).Append(" of ").Append(pages.Count)
        If Not String.IsNullOrWhiteSpace(page.Title) Then sb.Append(" - ").Append(WorkOrderHtmlEncode(ExpandWorkOrderInserts(page.Title)))
        sb.Append("</h2>")

        Dim nextPage As WorkOrderPage = If(index + 1 < pages.Count, pages(index + 1), Nothing)
        sb.Append("<form method=""get"" action=""/WorkOrder"">")
        sb.Append("<input type=""hidden"" name=""Action"" value=""Page"" />")
        sb.Append("<input type=""hidden"" name=""WorkOrder"" value=""").Append(WorkOrderHtmlEncode(def.Id)).Append(""" />")
        sb.Append("<input type=""hidden"" name=""Page"" value=""").Append(If(nextPage, page).Number).Append(""" />")
        If page.Elements IsNot Nothing Then
            For Each el In page.Elements
                sb.Append("<div class=""wo-element"">").Append(WorkOrderElementHtml(el)).Append("</div>")
            Next
        End If
        sb.Append("<div class=""wo-nav"">")
        If index > 0 Then
            sb.Append("<a href=""/WorkOrder?Action=Page&amp;WorkOrder=").Append(WorkOrderHtmlEncode(Uri.EscapeDataString(def.Id))).
               Append("&amp;Page=").Append(pages(index - 1).Number).Append(""">Previous</a> ")
        End If
        If nextPage IsNot Nothing Then sb.Append("<button type=""submit"">Next</button>")
        sb.Append("</div></form></body></html>")
        Return sb.ToString()
    End Function

    Private Function WorkOrderElementHtml(el As WorkOrderElementBase) As String
        If TypeOf el Is TextElement Then
            Dim t = DirectCast(el, TextElement)
            Return "<div" & WorkOrderIdAttribute(t.Id) & ">" & WorkOrderMarkdown.ExpandedTextToHtml(ExpandWorkOrderInserts(t.Content)) & "</div>"
        ElseIf TypeOf el Is ImageElement Then
            Return "<img src=""" & WorkOrderHtmlEncode(WorkOrderImageSource(DirectCast(el, ImageElement).Src)) & """ alt="""" />"
        ElseIf TypeOf el Is InputElement Then
            Dim i = DirectCast(el, InputElement)
            Dim inputType As String = If(String.Equals(If(i.InputType, "").Trim(), "number", StringComparison.OrdinalIgnoreCase), "number", "text")
            Dim sb As New StringBuilder()
            sb.Append(WorkOrderLabelHtml(i.Id, i.Label))
            sb.Append("<input type=""").Append(inputType).Append("""").Append(WorkOrderIdAttribute(i.Id)).Append(WorkOrderNameAttribute(i.Id))
            If Not String.IsNullOrWhiteSpace(i.Min) Then sb.Append(" min=""").Append(WorkOrderHtmlEncode(i.Min.Trim())).Append("""")
            If Not String.IsNullOrWhiteSpace(i.Max) Then sb.Append(" max=""").Append(WorkOrderHtmlEncode(i.Max.Trim())).Append("""")
            If IsWorkOrderFlagSet(i.Required) Then sb.Append(" required=""required""")
            sb.Append(" />")
            Return sb.ToString()
        ElseIf TypeOf el Is CheckboxElement Then
            Dim c = DirectCast(el, CheckboxElement)
            Return "<label><input type=""checkbox""" & WorkOrderIdAttribute(c.Id) & WorkOrderNameAttribute(c.Id) & " value=""true""" &
                   If(IsWorkOrderFlagSet(c.RequireAckToProceed), " required=""required""", "") & " /> " &
                   WorkOrderHtmlEncode(ExpandWorkOrderInserts(c.Label)) & "</label>"
        ElseIf TypeOf el Is SelectElement Then
            Dim s = DirectCast(el, SelectElement)
            Dim sb As New StringBuilder()
            sb.Append(WorkOrderLabelHtml(s.Id, s.Label))
            sb.Append("<select").Append(WorkOrderIdAttribute(s.Id)).Append(WorkOrderNameAttribute(s.Id))
            If IsWorkOrderFlagSet(s.Required) Then sb.Append(" required=""required""")
            sb.Append("><option value=""""></option>")
            For Each opt In WorkOrderSelectOptions(s)
                sb.Append("<option value=""").Append(WorkOrderHtmlEncode(opt.Key)).Append(""">").Append(WorkOrderHtmlEncode(opt.Value)).Append("</option>")
            Next
            sb.Append("</select>")
            Return sb.ToString()
        ElseIf TypeOf el Is ButtonElement Then
            Dim b = DirectCast(el, ButtonElement)
            Return "<button type=""submit""" & WorkOrderIdAttribute(b.Id) & WorkOrderNameAttribute(b.Id) & " value=""" & WorkOrderHtmlEncode(If(b.Action, "")) & """>" &
                   WorkOrderHtmlEncode(ExpandWorkOrderInserts(b.Label)) & "</button>"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Value and text of each choice: the items of the IdLookups list named by LookupList, or else
    ''' the inline options.
    ''' </summary>
    Private Function WorkOrderSelectOptions(s As SelectElement) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim listName As String = If(s.LookupList, "").Trim()
        If listName <> "" Then
            Dim list As LookupList = Nothing
            SyncLock objIDLookup_Lock
                list = AllDataservLookups.FirstOrDefault(Function(l) String.Equals(l.Description, listName, StringComparison.OrdinalIgnoreCase))
            End SyncLock
            If list Is Nothing Then Throw New InvalidOperationException("Select '" & s.Id & "' names the lookup list '" & listName & "', which is not loaded.")
            For Each state As LookupState In list.States
                result.Add(New KeyValuePair(Of String, String)(state.Value.ToString(Globalization.CultureInfo.InvariantCulture), state.BaseText))
            Next
        ElseIf s.Options IsNot Nothing Then
            For Each o In s.Options
                result.Add(New KeyValuePair(Of String, String)(If(o.Value, ""), If(o.Value, "")))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' data: and http(s) sources are used as they are. A file name is looked up in the WorkOrders
    ''' folder and sent inline, since the browser cannot read the engine's disk.
    ''' </summary>
    Private Function WorkOrderImageSource(src As String) As String
        Dim s As String = If(src, "").Trim()
        If s = "" OrElse s.StartsWith("data:", StringComparison.OrdinalIgnoreCase) OrElse
           s.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return s
        Dim file As String = Path.Combine(GetWorkOrderDefinitionsDirectory(), Path.GetFileName(s.Replace("\"c, "/"c).Split("/"c).Last()))
        If Not IO.File.Exists(file) Then Return s
        Return "data:" & [Global].Functions.GetMimeType(file) & ";base64," & Convert.ToBase64String(IO.File.ReadAllBytes(file))
    End Function

    ''' <summary>Expands %%inserts%% (tag values and the like); text whose inserts do not resolve is kept as written.</summary>
    Private Function ExpandWorkOrderInserts(text As String) As String
        If String.IsNullOrEmpty(text) OrElse Not text.Contains("%%") Then Return If(text, "")
        Try
            Return RegularExpression.ParseInserts(text)
        Catch ex As Exception
            Return text
        End Try
    End Function

    ''' <summary>"true", "1" and "yes" in any case, as the designer reads its flags.</summary>
    Private Function IsWorkOrderFlagSet(value As String) As Boolean
        Dim t As String = If(value, "").Trim().ToLowerInvariant()
        Return t = "true" OrElse t = "1" OrElse t = "yes"
    End Function

    Private Function WorkOrderLabelHtml(id As String, label As String) As String
        If String.IsNullOrWhiteSpace(label) Then Return ""
        Return "<label" & If(String.IsNullOrWhiteSpace(id), "", " for=""" & WorkOrderHtmlEncode(id.Trim()) & """") & ">" & WorkOrderHtmlEncode(ExpandWorkOrderInserts(label)) & "</label>"
    End Function

    Private Function WorkOrderIdAttribute(id As String) As String
        If String.IsNullOrWhiteSpace(id) Then Return ""
        Return " id=""" & WorkOrderHtmlEncode(id.Trim()) & """"
    End Function

    Private Function WorkOrderNameAttribute(id As String) As String
        If String.IsNullOrWhiteSpace(id) Then Return ""
        Return " name=""" & WorkOrderHtmlEncode(id.Trim()) & """"
    End Function

    Private Function WorkOrderMessageHtml(title As String, message As String) As String
        Return "<!DOCTYPE html><html><head><meta charset=""utf-8"" /><title>" & WorkOrderHtmlEncode(title) & "</title></head><body><h1>" &
               WorkOrderHtmlEncode(title) & "</h1><p>" & WorkOrderHtmlEncode(message) & "</p></body></html>"
    End Function

    Private Function WorkOrderHtmlEncode(text As String) As String
        Return WebUtility.HtmlEncode(If(text, ""))
    End Function

#End Region

    Private Sub LogWorkOrder(message As String, eventType As LogItem.DataservEvents, Optional ex As Exception = Nothing)
        If AllDataservLog Is Nothing Then Exit Sub
        If ex Is Nothing Then
            AllDataservLog.AddLogItem(message, eventType, LogLevel.Info)
        Else
            AllDataservLog.AddLogItem(message, eventType, ex.Message, ex.StackTrace, LogLevel.Info)
        End If
    End Sub

End Module
