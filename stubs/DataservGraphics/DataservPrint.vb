' Stand-in for the maker's DataservGraphics library (not available): print layouts, mappings and links, rendered and sent to a printer.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Namespace Global.DataservGraphics

    Friend Module PrintRows
        Friend Function Field(ByVal row As DataRow, ByVal column As String, ByVal defaultValue As Object) As Object
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return defaultValue
            Return row(column)
        End Function

        ''' <summary>The rows of the nested element table (TEXT, FIELD...) that belong to this row.</summary>
        Friend Function Children(ByVal row As DataRow, ByVal childTable As String) As DataRow()
            For Each rel As DataRelation In row.Table.ChildRelations
                If rel.ChildTable.TableName = childTable Then Return row.GetChildRows(rel)
            Next
            Return New DataRow() {}
        End Function

        Friend Function ToArgb(ByVal value As Object) As Color
            Return Color.FromArgb(CInt(value))
        End Function
    End Module

    ''' <summary>A named value of a layout; %%Name%% in element texts is replaced by its Value.</summary>
    <Serializable>
    Public Class DataservPrintVariable
        Public Property Name As String = ""
        Public Property SampleText As String = ""
        Public Property VariableType As String = "Normal"
        Public Property Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            Name = CStr(Field(row, "name", ""))
            SampleText = CStr(Field(row, "sampletext", ""))
            VariableType = CStr(Field(row, "type", "Normal"))
            Value = SampleText
        End Sub
    End Class

    ''' <summary>One drawn element of a layout (TEXT, BARCODE, IMAGE or SHAPE) with its attributes.</summary>
    <Serializable>
    Public Class DataservPrintElement
        Public Property Kind As String
        Public Property Attributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal kind As String, ByVal row As DataRow)
            Me.Kind = kind
            For Each c As DataColumn In row.Table.Columns
                If c.ColumnMapping = MappingType.Attribute AndAlso Not row.IsNull(c) Then Attributes(c.ColumnName) = row(c)
            Next
        End Sub

        Public Function Item(ByVal name As String, Optional ByVal defaultValue As Object = 0) As Object
            Dim v As Object = Nothing
            Return If(Attributes.TryGetValue(name, v), v, defaultValue)
        End Function
    End Class

    ''' <summary>A LAYOUT of PrintLayout.xml: size in inches, resolution, elements and variables.</summary>
    <Serializable>
    Public Class DataservPrintLayout
        Public Property Name As String = ""
        Public Property Height As Decimal
        Public Property Width As Decimal
        Public Property Dpi As Integer = 203
        Public Property BackColor As Integer = Color.White.ToArgb
        Public Property Revision As String = "1"
        Public Property Elements As New List(Of DataservPrintElement)
        Public Property Variables As New List(Of DataservPrintVariable)

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            Name = CStr(Field(row, "name", ""))
            Height = CDec(Field(row, "height", 0D))
            Width = CDec(Field(row, "width", 0D))
            Dpi = CInt(Field(row, "dpi", 203))
            BackColor = CInt(Field(row, "backcolor", Color.White.ToArgb))
            Revision = CStr(Field(row, "revision", "1"))
            For Each kind As String In {"SHAPE", "IMAGE", "TEXT", "BARCODE"}
                For Each child As DataRow In Children(row, kind)
                    Elements.Add(New DataservPrintElement(kind, child))
                Next
            Next
            For Each child As DataRow In Children(row, "VARIABLE")
                Variables.Add(New DataservPrintVariable(child))
            Next
        End Sub

        ''' <summary>Replaces every %%Name%% of the layout's variables by the variable's Value.</summary>
        Public Function ApplyVariables(ByVal text As String) As String
            If text Is Nothing Then Return ""
            For Each v As DataservPrintVariable In Variables
                text = text.Replace("%%" & v.Name & "%%", If(v.Value, ""))
            Next
            Return text
        End Function

        ''' <summary>Draws the layout at its own resolution.</summary>
        Public Function Render() As Bitmap
            Dim pxW As Integer = Math.Max(1, CInt(Width * Dpi)), pxH As Integer = Math.Max(1, CInt(Height * Dpi))
            Dim bmp As New Bitmap(pxW, pxH)
            bmp.SetResolution(Dpi, Dpi)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(BackColor))
                g.SmoothingMode = SmoothingMode.AntiAlias
                For Each e As DataservPrintElement In Elements
                    DrawElement(g, e)
                Next
            End Using
            Return bmp
        End Function

        Private Sub DrawElement(ByVal g As Graphics, ByVal e As DataservPrintElement)
            Dim x As Integer = CInt(e.Item("x")), y As Integer = CInt(e.Item("y"))
            Dim state = g.Save()
            g.TranslateTransform(x, y)
            g.RotateTransform(CSng(CInt(e.Item("rotation"))))
            Select Case e.Kind
                Case "TEXT"
                    Using f As New Font(CStr(e.Item("fontfamily", "Arial")), Math.Max(1, CInt(e.Item("fontsize", 10))), CType(CInt(e.Item("fontstyle")), FontStyle), GraphicsUnit.Point)
                        Dim text = ApplyVariables(CStr(e.Item("basetext", "")))
                        Dim sz = g.MeasureString(text, f)
                        Dim forced As Integer = CInt(e.Item("forcedheight"))
                        If forced > 0 Then sz.Height = forced
                        Using back As New SolidBrush(ToArgb(e.Item("backcolor", Color.Transparent.ToArgb))), fore As New SolidBrush(ToArgb(e.Item("forecolor", Color.Black.ToArgb)))
                            g.FillRectangle(back, 0, 0, sz.Width, sz.Height)
                            g.DrawString(text, f, fore, New RectangleF(0, 0, sz.Width, sz.Height))
                        End Using
                    End Using
                Case "BARCODE"
                    Using f As New Font(CStr(e.Item("fontfamily", "Arial")), Math.Max(1, CInt(e.Item("fontsize", 8))), CType(CInt(e.Item("fontstyle")), FontStyle))
                        Using code = (New DataservBarcodeFactory).GetBarcode(CType(CInt(e.Item("symbology")), DataservBarcodeFactory.BarcodeSymbology),
                                                                             ApplyVariables(CStr(e.Item("basetext", ""))), ApplyVariables(CStr(e.Item("labeltext", ""))),
                                                                             CInt(e.Item("barheight", 50)), CInt(e.Item("unitsize", 1)), f,
                                                                             ToArgb(e.Item("forecolor", Color.Black.ToArgb)), ToArgb(e.Item("backcolor", Color.White.ToArgb)),
                                                                             ToArgb(e.Item("textforecolor", Color.Black.ToArgb)), ToArgb(e.Item("textbackcolor", Color.White.ToArgb)),
                                                                             CType(CInt(e.Item("textlocation")), GraphicsGlobal.TextLocations), CBool(e.Item("checkdigit", False)))
                            g.DrawImageUnscaled(code, 0, 0)
                        End Using
                    End Using
                Case "IMAGE"
                    Dim source As String = CStr(e.Item("source", ""))
                    If source <> "" Then
                        Using img = GraphicsGlobal.GetBitmapFromSource(If(source.StartsWith("H4sI"), GraphicsGlobal.ImageSourceTypes.CompressedBitmap, CType(CInt(e.Item("sourcetype")), GraphicsGlobal.ImageSourceTypes)),
                                                                       source, CInt(e.Item("width")), CInt(e.Item("height")), 0)
                            g.DrawImage(img, 0, 0, img.Width, img.Height)
                        End Using
                    End If
                Case "SHAPE"
                    Dim r As New Rectangle(0, 0, CInt(e.Item("width")), CInt(e.Item("height")))
                    Using fill As New SolidBrush(ToArgb(e.Item("color", Color.Transparent.ToArgb))), border As New Pen(ToArgb(e.Item("bordercolor", Color.Black.ToArgb)), Math.Max(0, CInt(e.Item("lineweight", 1))))
                        Select Case CInt(e.Item("shapetype"))
                            Case 1 ' ellipse
                                g.FillEllipse(fill, r) : If border.Width > 0 Then g.DrawEllipse(border, r)
                            Case 2 ' line from corner to corner
                                If border.Width > 0 Then g.DrawLine(border, r.Left, r.Top, r.Right, r.Bottom)
                            Case Else ' rectangle
                                g.FillRectangle(fill, r) : If border.Width > 0 Then g.DrawRectangle(border, r)
                        End Select
                    End Using
            End Select
            g.Restore(state)
        End Sub
    End Class

    ''' <summary>A FIELD of a print mapping: the Source expression that fills layout variable Variable.</summary>
    <Serializable>
    Public Class DataservPrintMappingField
        Public Property Source As String = ""
        Public Property Variable As String = ""
    End Class

    ''' <summary>A PRINTMAPPING of PrintMapping.xml: where each layout variable takes its value from.</summary>
    <Serializable>
    Public Class DataservPrintMapping
        Public Property Name As String = ""
        Public Property Fields As New DataservPrintMappingFieldCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            Name = CStr(Field(row, "name", ""))
            For Each child As DataRow In Children(row, "FIELD")
                Fields.Add(New DataservPrintMappingField With {.Source = CStr(Field(child, "source", "")), .Variable = CStr(Field(child, "variable", ""))})
            Next
        End Sub
    End Class

    <Serializable>
    Public Class DataservPrintMappingFieldCollection
        Inherits Collection(Of DataservPrintMappingField)

        Default Public Overloads ReadOnly Property Item(ByVal variable As String) As DataservPrintMappingField
            Get
                Return Me.FirstOrDefault(Function(f) String.Equals(f.Variable, variable, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>A PRINTLINK of PrintLink.xml: which layout is filled by which mapping and printed where.</summary>
    <Serializable>
    Public Class DataservPrintLink
        Public Property Name As String = ""
        Public Property Layout As String = ""
        Public Property Mapping As String = ""
        Public Property Printer As String = ""
        Public Property Color As Boolean
        Public Property Copies As Integer = 1
        Public Property PaperName As String = ""
        Public Property Margins As String = ""
        Public Property Resolution As String = ""
        Public Property PaperHeight As Decimal
        Public Property PaperWidth As Decimal
        Public Property Rotation As Integer
        Public Property Landscape As Boolean
        Public Property PaperFit As Integer
        Public Property XPos As Decimal
        Public Property YPos As Decimal
        Public Property ScaleHorizontal As Boolean
        Public Property ScaleVertical As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            Name = CStr(Field(row, "NAME", ""))
            Layout = CStr(Field(row, "LAYOUT", ""))
            Mapping = CStr(Field(row, "MAPPING", ""))
            Printer = CStr(Field(row, "PRINTER", ""))
            Color = CBool(Field(row, "COLOR", False))
            Copies = CInt(Field(row, "COPIES", 1))
            PaperName = CStr(Field(row, "PAPERNAME", ""))
            Margins = CStr(Field(row, "MARGINS", ""))
            Resolution = CStr(Field(row, "RESOLUTION", ""))
            PaperHeight = CDec(Field(row, "PAPERHEIGHT", 0D))
            PaperWidth = CDec(Field(row, "PAPERWIDTH", 0D))
            Rotation = CInt(Field(row, "ROTATION", 0))
            Landscape = CBool(Field(row, "LANDSCAPE", False))
            PaperFit = CInt(Field(row, "PAPERFIT", 0))
            XPos = CDec(Field(row, "XPOS", 0D))
            YPos = CDec(Field(row, "YPOS", 0D))
            ScaleHorizontal = CBool(Field(row, "SCALEHORIZONTAL", False))
            ScaleVertical = CBool(Field(row, "SCALEVERTICAL", False))
        End Sub
    End Class

    <Serializable>
    Public Class DataservPrintLayout_Collection
        Inherits Collection(Of DataservPrintLayout)
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As DataservPrintLayout
            Get
                Return Me.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    <Serializable>
    Public Class DataservPrintMapping_Collection
        Inherits Collection(Of DataservPrintMapping)
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As DataservPrintMapping
            Get
                Return Me.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    <Serializable>
    Public Class DataservPrintLink_Collection
        Inherits Collection(Of DataservPrintLink)
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As DataservPrintLink
            Get
                Return Me.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>What is kept of a printed label: the link, the filled layout and the mapping, and the picture that was printed.</summary>
    <Serializable>
    Public Class DatabasePrintedItem
        Public Property PrintLink As DataservPrintLink
        Public Property PrintLayout As DataservPrintLayout
        Public Property PrintMapping As DataservPrintMapping
        Public Property PrintedDate As Date = Now
        ''' <summary>The rendered layout as GraphicsGlobal compressed-bitmap text.</summary>
        Public Property Image As String

        Public Sub New(ByVal link As DataservPrintLink, ByVal layout As DataservPrintLayout, ByVal mapping As DataservPrintMapping)
            PrintLink = link
            PrintLayout = layout
            PrintMapping = mapping
            Using bmp = layout.Render()
                Image = GraphicsGlobal.GetCompressedBitmap(bmp, False)
            End Using
        End Sub
    End Class

    ''' <summary>Prints a filled layout on the link's printer.</summary>
    Public Class DataservPrintManager
        Private ReadOnly _link As DataservPrintLink
        Private ReadOnly _layout As DataservPrintLayout
        Private ReadOnly _mapping As DataservPrintMapping

        Public Sub New(ByVal link As DataservPrintLink, ByVal layout As DataservPrintLayout, ByVal mapping As DataservPrintMapping)
            _link = link
            _layout = layout
            _mapping = mapping
        End Sub

        ''' <summary>Sends the rendered layout to the printer; an unknown printer raises InvalidPrinterException.</summary>
        Public Sub Print()
            Dim page As Bitmap = _layout.Render()
            Using doc As New PrintDocument
                doc.DocumentName = _layout.Name
                If Not String.IsNullOrEmpty(_link.Printer) Then
                    Dim installed As Boolean
                    Try
                        installed = PrinterSettings.InstalledPrinters.Cast(Of String).Contains(_link.Printer, StringComparer.OrdinalIgnoreCase)
                    Catch
                        installed = False
                    End Try
                    If Not installed Then Throw New InvalidOperationException("Printer '" & _link.Printer & "' is not installed on this system.")
                    doc.PrinterSettings.PrinterName = _link.Printer
                End If
                If Not doc.PrinterSettings.IsValid Then Throw New InvalidOperationException("No valid printer is available for print link '" & _link.Name & "'.")
                doc.PrinterSettings.Copies = CShort(Math.Max(1, _link.Copies))
                doc.DefaultPageSettings.Landscape = _link.Landscape
                doc.DefaultPageSettings.Color = _link.Color
                If _link.PaperWidth > 0 AndAlso _link.PaperHeight > 0 Then
                    doc.DefaultPageSettings.PaperSize = New PaperSize(If(_link.PaperName, "Custom"), CInt(_link.PaperWidth * 100), CInt(_link.PaperHeight * 100))
                End If
                AddHandler doc.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                              ' Page units are hundredths of an inch; the layout is placed at XPOS/YPOS (inches).
                                              Dim w As Single = CSng(_layout.Width * 100), h As Single = CSng(_layout.Height * 100)
                                              If _link.ScaleHorizontal Then w = e.MarginBounds.Width
                                              If _link.ScaleVertical Then h = e.MarginBounds.Height
                                              e.Graphics.TranslateTransform(CSng(_link.XPos * 100), CSng(_link.YPos * 100))
                                              e.Graphics.RotateTransform(_link.Rotation)
                                              e.Graphics.DrawImage(page, 0, 0, w, h)
                                              e.HasMorePages = False
                                          End Sub
                doc.Print()
            End Using
            page.Dispose()
        End Sub
    End Class

End Namespace
