' Stand-in for the Word automation objects (no Office or COM here): documents are opened, edited and saved as .docx files with DocumentFormat.OpenXml.
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdReplace
        wdReplaceAll = 2
    End Enum

    Public Enum WdInlineShapeType
        wdInlineShapePicture = 3
    End Enum

    Public Interface _Application
        Sub Quit()
    End Interface

    Public Interface _Document
        Sub Close()
    End Interface

    Public Class Application
        Implements _Application

        Public Sub New()
            Documents = New Documents(Me)
            Selection = New Selection(Me)
        End Sub

        Public ReadOnly Property Documents As Documents
        Public ReadOnly Property Selection As Selection
        ''' <summary>
        ''' With no document open this is Nothing here, whereas reading ActiveDocument in Word
        ''' raises an error.
        ''' </summary>
        Public Property ActiveDocument As Document

        ''' <summary>
        ''' Closes every document still open, without saving.
        ''' </summary>
        Public Sub Quit() Implements _Application.Quit
            For Each doc In Documents.OpenDocuments.ToArray
                CType(doc, _Document).Close()
            Next
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly _app As Application
        Friend ReadOnly OpenDocuments As New List(Of Document)

        Friend Sub New(app As Application)
            _app = app
        End Sub

        ''' <summary>
        ''' Opens a .docx file; the document works on a copy in memory, so the file itself is left
        ''' untouched and may be deleted.
        ''' </summary>
        Public Function Open(fileName As String) As Document
            Dim doc As New Document(_app, fileName)
            OpenDocuments.Add(doc)
            _app.ActiveDocument = doc
            Return doc
        End Function
    End Class

    Public Class Document
        Implements _Document

        Private ReadOnly _app As Application
        Private ReadOnly _stream As IO.MemoryStream
        Friend ReadOnly Package As WordprocessingDocument

        Friend Sub New(app As Application, fileName As String)
            _app = app
            _stream = New IO.MemoryStream
            Dim bytes = IO.File.ReadAllBytes(fileName)
            _stream.Write(bytes, 0, bytes.Length)
            ' Only Open XML packages such as .docx can be read here; Word also opens .doc, .rtf
            ' and other formats.
            Package = WordprocessingDocument.Open(_stream, True)
            FullName = fileName
        End Sub

        Public ReadOnly Property FullName As String

        Friend ReadOnly Property Body As W.Body
            Get
                Return Package.MainDocumentPart.Document.Body
            End Get
        End Property

        Public Sub Activate()
            _app.ActiveDocument = Me
        End Sub

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(Me, Body)
            End Get
        End Property

        ''' <summary>
        ''' Saves the document as .docx at fileName. PDF output needs Word itself and is refused.
        ''' </summary>
        Public Sub SaveAs2(fileName As Object, Optional fileFormat As Object = Nothing)
            ' Any fileFormat whose text does not contain PDF is ignored, and the package is always
            ' written as .docx; Word writes the format asked for. FullName also keeps the opened
            ' path here, while in Word it names the new file after SaveAs2.
            If fileFormat IsNot Nothing AndAlso fileFormat.ToString.ToUpperInvariant.Contains("PDF") Then
                Throw New NotSupportedException("PDF output needs Word, which is not available here.")
            End If
            Package.MainDocumentPart.Document.Save()
            Package.Save()
            IO.File.WriteAllBytes(CStr(fileName), _stream.ToArray)
        End Sub

        ''' <summary>
        ''' There is no printer on this host: the document is not printed.
        ''' </summary>
        Public Sub PrintOut()
            Trace.WriteLine($"No printer available: '{FullName}' was not printed.")
        End Sub

        Public Sub Close() Implements _Document.Close
            If Not _app.Documents.OpenDocuments.Remove(Me) Then Return
            Package.Dispose()
            _stream.Dispose()
            If _app.ActiveDocument Is Me Then _app.ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Selection
        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        ''' <summary>
        ''' Searches the active document's body.
        ''' </summary>
        Public ReadOnly Property Find As Find
            Get
                ' A new Find with empty Text and Replacement is returned on every read, so
                ' settings made through one Selection.Find access are gone at the next; Word keeps
                ' the Find settings between accesses.
                Return New Find(_app)
            End Get
        End Property
    End Class

    Public Class Replacement
        Public Property Text As String = ""

        ''' <summary>
        ''' No formatting is matched or applied, so there is nothing to clear.
        ''' </summary>
        Public Sub ClearFormatting()
        End Sub
    End Class

    Public Class Find
        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Public Property Text As String = ""
        Public ReadOnly Property Replacement As New Replacement

        ''' <summary>
        ''' No formatting is matched, so there is nothing to clear.
        ''' </summary>
        Public Sub ClearFormatting()
        End Sub

        ''' <summary>
        ''' Replaces every occurrence of Text with Replacement.Text, also where Word split the text
        ''' over several runs of a paragraph. True when at least one was found.
        ''' </summary>
        Public Function Execute(Optional Replace As WdReplace = WdReplace.wdReplaceAll) As Boolean
            ' The Replace argument is ignored: every match is replaced, while Word with
            ' wdReplaceNone only finds. Matching here is ordinal and so case-sensitive, unlike
            ' Word with MatchCase off.
            Dim doc = _app.ActiveDocument
            If doc Is Nothing OrElse String.IsNullOrEmpty(Text) Then Return False
            Dim found = False
            For Each paragraph In doc.Body.Descendants(Of W.Paragraph)().ToList
                Dim texts = paragraph.Descendants(Of W.Text)().ToList
                Dim start = 0
                Do
                    Dim full = String.Concat(texts.Select(Function(t) t.Text))
                    Dim index = full.IndexOf(Text, start, StringComparison.Ordinal)
                    If index < 0 Then Exit Do
                    found = True
                    ReplaceSpan(texts, index, Text.Length, Replacement.Text)
                    start = index + Replacement.Text.Length
                Loop
            Next
            Return found
        End Function

        ''' <summary>
        ''' Puts replacement where the span begins and removes the rest of the span from the
        ''' following text elements.
        ''' </summary>
        Private Shared Sub ReplaceSpan(texts As List(Of W.Text), index As Integer, length As Integer, replacement As String)
            Dim offset = 0
            Dim inserted = False
            For Each t In texts
                Dim value = t.Text
                Dim localStart = index - offset
                Dim localEnd = index + length - offset
                If localStart < value.Length AndAlso localEnd > 0 Then
                    Dim cutStart = Math.Max(localStart, 0)
                    Dim cutEnd = Math.Min(localEnd, value.Length)
                    t.Text = value.Substring(0, cutStart) & If(inserted, "", replacement) & value.Substring(cutEnd)
                    t.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve
                    inserted = True
                End If
                offset += value.Length
                If offset >= index + length Then Exit For
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The run a shape sits in; new pictures are added to it.
    ''' </summary>
    Public Class Range
        Private ReadOnly _doc As Document
        Private ReadOnly _run As W.Run

        Friend Sub New(doc As Document, run As W.Run)
            _doc = doc
            _run = run
        End Sub

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(_doc, _run)
            End Get
        End Property
    End Class

    Public Class InlineShape
        Private ReadOnly _doc As Document
        Private ReadOnly _drawing As W.Drawing

        Friend Sub New(doc As Document, drawing As W.Drawing)
            _doc = doc
            _drawing = drawing
        End Sub

        Public ReadOnly Property Type As WdInlineShapeType
            Get
                Dim graphicData = _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault
                If graphicData IsNot Nothing AndAlso graphicData.Uri = InlineShapes.PictureUri Then Return WdInlineShapeType.wdInlineShapePicture
                ' Any drawing that is not a picture gives 0 here, a value this enum does not
                ' define, whereas Word reports the shape's own type, such as a chart.
                Return CType(0, WdInlineShapeType)
            End Get
        End Property

        ''' <summary>
        ''' The shape's alternative-text title.
        ''' </summary>
        Public ReadOnly Property Title As String
            Get
                Dim props = _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().FirstOrDefault
                Return If(props?.Title?.Value, "")
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range(_doc, _drawing.Ancestors(Of W.Run)().FirstOrDefault)
            End Get
        End Property

        ''' <summary>
        ''' Removes the shape, and its picture part once no other shape shows that picture.
        ''' </summary>
        Public Sub Delete()
            Dim main = _doc.Package.MainDocumentPart
            Dim embeds = _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().Select(Function(b) b.Embed?.Value).Where(Function(id) id IsNot Nothing).ToList
            _drawing.Remove()
            For Each id In embeds
                Dim stillUsed = main.Document.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().Any(Function(b) b.Embed?.Value = id)
                If Not stillUsed Then main.DeletePart(id)
            Next
        End Sub
    End Class

    Public Class InlineShapes
        Implements IEnumerable(Of InlineShape)

        Friend Const PictureUri As String = "http://schemas.openxmlformats.org/drawingml/2006/picture"

        Private ReadOnly _doc As Document
        Private ReadOnly _scope As DocumentFormat.OpenXml.OpenXmlElement

        Friend Sub New(doc As Document, scope As DocumentFormat.OpenXml.OpenXmlElement)
            _doc = doc
            _scope = scope
        End Sub

        ''' <summary>
        ''' Inserts the picture file (BMP, PNG, JPEG or GIF) at its own size, at the end of this range.
        ''' </summary>
        Public Function AddPicture(fileName As String) As InlineShape
            Dim bytes = IO.File.ReadAllBytes(fileName)
            Dim part = _doc.Package.MainDocumentPart.AddImagePart(ImageTypeOf(bytes))
            Using stream As New IO.MemoryStream(bytes)
                part.FeedData(stream)
            End Using
            Dim relId = _doc.Package.MainDocumentPart.GetIdOfPart(part)

            Dim cx, cy As Long
            Using image = System.Drawing.Image.FromFile(fileName)
                Dim dpiX = If(image.HorizontalResolution > 0, image.HorizontalResolution, 96)
                Dim dpiY = If(image.VerticalResolution > 0, image.VerticalResolution, 96)
                cx = CLng(image.Width * 914400L / dpiX)
                cy = CLng(image.Height * 914400L / dpiY)
            End Using
            Dim id = _doc.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().Select(Function(p) CLng(p.Id.Value)).DefaultIfEmpty(0).Max + 1
            Dim name = System.Security.SecurityElement.Escape(IO.Path.GetFileName(fileName))

            Dim drawing As New W.Drawing(
                "<w:drawing xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"">" &
                $"<wp:inline distT=""0"" distB=""0"" distL=""0"" distR=""0""><wp:extent cx=""{cx}"" cy=""{cy}""/><wp:effectExtent l=""0"" t=""0"" r=""0"" b=""0""/>" &
                $"<wp:docPr id=""{id}"" name=""Picture {id}""/><wp:cNvGraphicFramePr><a:graphicFrameLocks noChangeAspect=""1""/></wp:cNvGraphicFramePr>" &
                $"<a:graphic><a:graphicData uri=""{PictureUri}""><pic:pic><pic:nvPicPr><pic:cNvPr id=""0"" name=""{name}""/><pic:cNvPicPr/></pic:nvPicPr>" &
                $"<pic:blipFill><a:blip r:embed=""{relId}""/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" &
                $"<pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""{cx}"" cy=""{cy}""/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></pic:spPr></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing>")

            If TypeOf _scope Is W.Run Then
                _scope.AppendChild(drawing)
            Else
                _scope.AppendChild(New W.Paragraph(New W.Run(drawing)))
            End If
            Return New InlineShape(_doc, drawing)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of InlineShape) Implements IEnumerable(Of InlineShape).GetEnumerator
            Return _scope.Descendants(Of W.Drawing)().ToList.Select(Function(d) New InlineShape(_doc, d)).GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Shared Function ImageTypeOf(bytes As Byte()) As ImagePartType
            If bytes.Length > 1 AndAlso bytes(0) = &H42 AndAlso bytes(1) = &H4D Then Return ImagePartType.Bmp
            If bytes.Length > 3 AndAlso bytes(0) = &H89 AndAlso bytes(1) = &H50 Then Return ImagePartType.Png
            If bytes.Length > 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HD8 Then Return ImagePartType.Jpeg
            If bytes.Length > 2 AndAlso bytes(0) = &H47 AndAlso bytes(1) = &H49 Then Return ImagePartType.Gif
            ' Any other format is refused here, whereas Word also inserts, for example, TIFF, EMF
            ' and WMF pictures.
            Throw New NotSupportedException("The picture is not a BMP, PNG, JPEG or GIF file.")
        End Function
    End Class

End Namespace
