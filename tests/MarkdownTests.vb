Imports AlveZa.WorkOrder

''' <summary>
''' Checks WorkOrderMarkdown.ExpandedTextToHtml: headings, bulleted and numbered lists, paragraphs
''' with line breaks, HTML escaping, and markers that stay plain text.
''' </summary>
Public Class MarkdownTests

    <Fact>
    Public Sub ExpandedTextBecomesHeadingsListsAndParagraphs()
        Dim text = "## Pump <A>" & vbCrLf & "- one" & vbCrLf & "* two" & vbCrLf & vbCrLf &
                   "5. first" & vbLf & "9. second" & vbCr & "line one" & vbLf & "  line two  " & vbLf & "####### seven"
        ' CRLF, LF and a lone CR each end a line; list numbers are dropped, lines are trimmed, and
        ' seven hashes stay paragraph text.
        Assert.Equal("<h2>Pump &lt;A&gt;</h2><ul><li>one</li><li>two</li></ul><ol><li>first</li><li>second</li></ol>" &
                     "<p>line one<br />line two<br />####### seven</p>",
                     WorkOrderMarkdown.ExpandedTextToHtml(text))
    End Sub

    <Fact>
    Public Sub MarkersWithoutTheirSpaceStayParagraphText()
        Assert.Equal("<p>#Title<br />-</p><p>1.x</p>", WorkOrderMarkdown.ExpandedTextToHtml("#Title" & vbLf & "- " & vbLf & vbLf & "1.x"))
        Assert.Equal("", WorkOrderMarkdown.ExpandedTextToHtml(Nothing))
    End Sub

End Class
