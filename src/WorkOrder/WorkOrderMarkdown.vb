' Renders already expanded plain text as HTML using a small Markdown subset: headings of one to
' six hash marks, "-" or "*" bullet lists, numbered lists and paragraphs. ExpandedTextToHtml walks
' the lines with one shared index. The Try helpers classify each trimmed line and return Nothing
' or 0 when it does not match. Every piece of text is HTML-encoded, so markup in the input appears
' literally.
Imports System.Text
Imports System.Net

Namespace WorkOrder
    Public Module WorkOrderMarkdown

        Public Function ExpandedTextToHtml(expandedPlain As String) As String
            If String.IsNullOrEmpty(expandedPlain) Then
                Return ""
            End If

            ' CRLF is replaced before a lone CR, so a Windows line break becomes one LF, not two.
            Dim normalized = expandedPlain.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim lines = normalized.Split({vbLf}, StringSplitOptions.None)
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < lines.Length

                Dim line = lines(i).Trim()
                If line.Length = 0 Then
                    i += 1
                    Continue While
                End If

                Dim headingLevel = TryParseHeading(line)
                If headingLevel > 0 Then
                    Dim headingText = ExtractHeadingText(line, headingLevel)
                    sb.Append("<h").Append(headingLevel).Append(">").Append(WebUtility.HtmlEncode(headingText)).Append("</h").Append(headingLevel).Append(">")
                    i += 1
                    Continue While
                End If

                Dim bulletItem = TryParseBulletItem(line)
                ' The inner loop starts on the current line and consumes consecutive bullet lines.
                ' A blank or non-bullet line ends the list without being consumed, so the outer
                ' loop classifies it next. For example, "- a", "* b", "1. c" yields a ul with two
                ' items followed by an ol.
                If bulletItem IsNot Nothing Then
                    sb.Append("<ul>")
                    While i < lines.Length
                        Dim bulletLine = lines(i).Trim()
                        If bulletLine.Length = 0 Then
                            Exit While
                        End If
                        Dim item = TryParseBulletItem(bulletLine)
                        If item Is Nothing Then
                            Exit While
                        End If
                        sb.Append("<li>").Append(WebUtility.HtmlEncode(item)).Append("</li>")
                        i += 1
                    End While
                    sb.Append("</ul>")
                    Continue While
                End If

                Dim orderedItem = TryParseOrderedItem(line)
                If orderedItem IsNot Nothing Then
                    ' Source numbers are dropped and the ol renumbers from 1, so "3. x" renders as
                    ' item one.
                    sb.Append("<ol>")
                    While i < lines.Length
                        Dim orderedLine = lines(i).Trim()
                        If orderedLine.Length = 0 Then
                            Exit While
                        End If
                        Dim item = TryParseOrderedItem(orderedLine)
                        If item Is Nothing Then
                            Exit While
                        End If
                        sb.Append("<li>").Append(WebUtility.HtmlEncode(item)).Append("</li>")
                        i += 1
                    End While
                    sb.Append("</ol>")
                    Continue While
                End If

                '   Paragraph until blank line or block boundary.
                sb.Append("<p>")
                Dim firstParaLine = True
                ' The first line always reaches the output because it already failed every block
                ' test. Later lines end the paragraph at a blank line, heading or list item, and
                ' are joined with br tags.
                While i < lines.Length
                    Dim paraLine = lines(i)
                    Dim paraTrim = paraLine.Trim()
                    If paraTrim.Length = 0 Then Exit While
                    If TryParseHeading(paraTrim) > 0 Then Exit While
                    If TryParseBulletItem(paraTrim) IsNot Nothing Then Exit While
                    If TryParseOrderedItem(paraTrim) IsNot Nothing Then Exit While
                    If Not firstParaLine Then sb.Append("<br />")
                    sb.Append(WebUtility.HtmlEncode(paraTrim))
                    firstParaLine = False
                    i += 1
                End While
                sb.Append("</p>")
                Continue While

            End While
            Return sb.ToString()
        End Function

        '   Returns heading level 1 to 6, or 0 when the trimmed line is not a heading.
        Private Function TryParseHeading(trimmedLine As String) As Integer
            If trimmedLine.Length = 0 OrElse trimmedLine(0) <> "#"c Then Return 0
            Dim level = 0
            While level < trimmedLine.Length AndAlso level < 6 AndAlso trimmedLine(level) = "#"c
                level += 1
            End While
            If level = 0 Then Return 0
            ' The hashes must be followed by a space. "## Title" gives 2, while "##Title" and
            ' "#######" give 0; in the latter the count stops at six and the seventh character is
            ' not a space.
            If level >= trimmedLine.Length OrElse trimmedLine(level) <> " "c Then Return 0
            Return level
        End Function

        Private Function ExtractHeadingText(trimmedLine As String, level As Integer) As String
            ' Skips the hashes and the space: for "## Title", level 2 takes Substring(3), giving
            ' "Title".
            If trimmedLine.Length <= level + 1 Then Return ""
            Return trimmedLine.Substring(level + 1).Trim()
        End Function

        Private Function TryParseBulletItem(trimmedLine As String) As String
            If trimmedLine.Length < 2 Then Return Nothing
            Dim marker = trimmedLine(0)
            If marker <> "-"c AndAlso marker <> "*"c Then Return Nothing
            If trimmedLine(1) <> " "c Then Return Nothing
            Return trimmedLine.Substring(2).Trim()
        End Function

        Private Function TryParseOrderedItem(trimmedLine As String) As String
            Dim i = 0
            While i < trimmedLine.Length AndAlso Char.IsDigit(trimmedLine(i))
                i += 1
            End While
            If i = 0 Then Return Nothing
            ' The line needs digits, a period, then a space. "12. Step" stops at index 2, finds
            ' "." and " ", and returns Substring(4), which is "Step"; "12.Step" returns Nothing.
            If i >= trimmedLine.Length OrElse trimmedLine(i) <> "."c Then Return Nothing
            If i + 1 >= trimmedLine.Length OrElse trimmedLine(i + 1) <> " "c Then Return Nothing
            Return trimmedLine.Substring(i + 2).Trim()
        End Function

    End Module
End Namespace
