' Stand-in for the maker's DataservGraphics library (not available): XY line graphs drawn with System.Drawing.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Global.DataservGraphics

    ''' <summary>One plotted series: its points, scaling, colours and axis labels.</summary>
    Public Class DataservGraphSeries

        ''' <summary>Where an axis label or the axis scale numbers go; Hidden draws nothing.</summary>
        Public Enum LabelPostion
            [Default] = 0
            Near = 1
            Far = 2
            Hidden = 3
        End Enum

        Public Property Name As String = ""
        Public Property AutoScaleX As Boolean = True
        Public Property AutoScaleY As Boolean = True
        Public Property Color As Color = Color.Blue
        Public Property PointSize As Integer = 3
        Public Property LineSize As Integer = 1
        Public Property ConnectPoints As Boolean = True
        Public Property XScaleLogarithmic As Boolean
        Public Property YScaleLogarithmic As Boolean
        Public Property XScaleMin As Double
        Public Property XScaleMax As Double = 1
        Public Property YScaleMin As Double
        Public Property YScaleMax As Double = 1
        Public Property XLabelText As String = ""
        Public Property YLabelText As String = ""
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 8)
        Public Property DisableXScaleLabels As Boolean
        Public Property DisableYScaleLabels As Boolean
        Public Property XScaleLabelPosition As LabelPostion
        Public Property YScaleLabelPosition As LabelPostion
        Public Property XLabelPostion As LabelPostion
        Public Property YLabelPosition As LabelPostion

        Public ReadOnly Property XValues As New List(Of Double)
        Public ReadOnly Property YValues As New List(Of Double)

        Public Sub SetPoints(ByVal x As IEnumerable(Of Double), ByVal y As IEnumerable(Of Double))
            XValues.Clear()
            YValues.Clear()
            XValues.AddRange(x)
            YValues.AddRange(y)
            If XValues.Count <> YValues.Count Then Throw New ArgumentException("A series needs as many X values as Y values.")
        End Sub

        Friend Function Range(ByVal values As List(Of Double), ByVal auto As Boolean, ByVal min As Double, ByVal max As Double, ByVal logarithmic As Boolean) As Double()
            Dim lo As Double = min, hi As Double = max
            If auto AndAlso values.Count > 0 Then
                lo = values.Min : hi = values.Max
            End If
            If logarithmic Then
                lo = Math.Log10(Math.Max(lo, Double.Epsilon)) : hi = Math.Log10(Math.Max(hi, Double.Epsilon))
            End If
            If hi <= lo Then hi = lo + 1
            Return {lo, hi}
        End Function
    End Class

    ''' <summary>A graph of one or more series, rendered to a bitmap of Size.</summary>
    Public Class DataservGraph
        Public Property EnableLegend As Boolean
        Public Property Size As Size = New Size(640, 480)
        Public Property ScalePrecision As Integer = 2
        Public Property GraphLabel As String = ""

        Private ReadOnly _series As New List(Of DataservGraphSeries)
        Private _image As Bitmap

        Public Sub AddSeries(ByVal series As DataservGraphSeries)
            _series.Add(series)
            _image = Nothing
        End Sub

        ''' <summary>Draws the graph again from the current series.</summary>
        Public Sub ForcedRedraw()
            _image = Render()
        End Sub

        ''' <summary>The rendered graph; a copy when asked, so the caller may dispose it.</summary>
        Public Function GetImage(ByVal copy As Boolean) As Bitmap
            If _image Is Nothing Then _image = Render()
            Return If(copy, New Bitmap(_image), _image)
        End Function

        Private Function Render() As Bitmap
            Dim w As Integer = Math.Max(Size.Width, 50), h As Integer = Math.Max(Size.Height, 50)
            Dim bmp As New Bitmap(w, h)
            Using g = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(Color.White)
                Dim titleFont As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold)
                Dim top As Integer = 10 + If(String.IsNullOrEmpty(GraphLabel), 0, CInt(titleFont.GetHeight) + 4)
                Dim legendHeight As Integer = If(EnableLegend, 18, 0)
                Dim plot As New Rectangle(60, top, w - 80, h - top - 45 - legendHeight)
                If Not String.IsNullOrEmpty(GraphLabel) Then
                    Using sf As New StringFormat With {.Alignment = StringAlignment.Center}
                        g.DrawString(GraphLabel, titleFont, Brushes.Black, New RectangleF(0, 5, w, titleFont.GetHeight + 2), sf)
                    End Using
                End If
                g.DrawRectangle(Pens.Black, plot)
                Dim fmt As String = "F" & Math.Max(0, ScalePrecision)
                Dim legendX As Integer = plot.Left
                For Each s As DataservGraphSeries In _series
                    Dim xr = s.Range(s.XValues, s.AutoScaleX, s.XScaleMin, s.XScaleMax, s.XScaleLogarithmic)
                    Dim yr = s.Range(s.YValues, s.AutoScaleY, s.YScaleMin, s.YScaleMax, s.YScaleLogarithmic)
                    Dim pts As New List(Of PointF)
                    For i As Integer = 0 To s.XValues.Count - 1
                        Dim xv = If(s.XScaleLogarithmic, Math.Log10(Math.Max(s.XValues(i), Double.Epsilon)), s.XValues(i))
                        Dim yv = If(s.YScaleLogarithmic, Math.Log10(Math.Max(s.YValues(i), Double.Epsilon)), s.YValues(i))
                        pts.Add(New PointF(CSng(plot.Left + (xv - xr(0)) / (xr(1) - xr(0)) * plot.Width),
                                           CSng(plot.Bottom - (yv - yr(0)) / (yr(1) - yr(0)) * plot.Height)))
                    Next
                    g.SetClip(plot)
                    Using pen As New Pen(s.Color, Math.Max(1, s.LineSize)), brush As New SolidBrush(s.Color)
                        If s.ConnectPoints AndAlso pts.Count > 1 Then g.DrawLines(pen, pts.ToArray)
                        If s.PointSize > 0 Then
                            For Each p In pts
                                g.FillEllipse(brush, p.X - s.PointSize / 2.0F, p.Y - s.PointSize / 2.0F, s.PointSize, s.PointSize)
                            Next
                        End If
                    End Using
                    g.ResetClip()
                    ' Scale numbers at both ends of each axis and the axis labels.
                    If Not s.DisableYScaleLabels AndAlso s.YScaleLabelPosition <> DataservGraphSeries.LabelPostion.Hidden Then
                        For Each v In {yr(1), yr(0)}
                            Dim text = ScaleText(v, s.YScaleLogarithmic, fmt)
                            Dim x = If(s.YScaleLabelPosition = DataservGraphSeries.LabelPostion.Far, plot.Right + 2, plot.Left - 2 - g.MeasureString(text, s.Font).Width)
                            g.DrawString(text, s.Font, Brushes.Black, x, If(v = yr(1), plot.Top, plot.Bottom - s.Font.GetHeight))
                        Next
                    End If
                    If Not s.DisableXScaleLabels AndAlso s.XScaleLabelPosition <> DataservGraphSeries.LabelPostion.Hidden Then
                        Dim y = If(s.XScaleLabelPosition = DataservGraphSeries.LabelPostion.Far, top - s.Font.GetHeight, plot.Bottom + 2)
                        g.DrawString(ScaleText(xr(0), s.XScaleLogarithmic, fmt), s.Font, Brushes.Black, plot.Left, y)
                        Dim hiText = ScaleText(xr(1), s.XScaleLogarithmic, fmt)
                        g.DrawString(hiText, s.Font, Brushes.Black, plot.Right - g.MeasureString(hiText, s.Font).Width, y)
                    End If
                    If s.XLabelPostion <> DataservGraphSeries.LabelPostion.Hidden AndAlso Not String.IsNullOrEmpty(s.XLabelText) Then
                        Using sf As New StringFormat With {.Alignment = StringAlignment.Center}
                            g.DrawString(s.XLabelText, s.Font, Brushes.Black, New RectangleF(plot.Left, plot.Bottom + 2 + s.Font.GetHeight, plot.Width, s.Font.GetHeight + 2), sf)
                        End Using
                    End If
                    If s.YLabelPosition <> DataservGraphSeries.LabelPostion.Hidden AndAlso Not String.IsNullOrEmpty(s.YLabelText) Then
                        Dim state = g.Save()
                        g.TranslateTransform(If(s.YLabelPosition = DataservGraphSeries.LabelPostion.Far, w - 4, 2), plot.Top + plot.Height \ 2)
                        g.RotateTransform(-90)
                        Using sf As New StringFormat With {.Alignment = StringAlignment.Center}
                            g.DrawString(s.YLabelText, s.Font, Brushes.Black, 0, 0, sf)
                        End Using
                        g.Restore(state)
                    End If
                    If EnableLegend Then
                        Dim legendY As Integer = h - legendHeight
                        Using brush As New SolidBrush(s.Color)
                            g.FillRectangle(brush, legendX, legendY + 4, 10, 10)
                        End Using
                        Dim text = If(String.IsNullOrEmpty(s.Name), "Series " & (_series.IndexOf(s) + 1), s.Name)
                        g.DrawString(text, s.Font, Brushes.Black, legendX + 14, legendY + 2)
                        legendX += 24 + CInt(g.MeasureString(text, s.Font).Width)
                    End If
                Next
            End Using
            Return bmp
        End Function

        Private Shared Function ScaleText(ByVal value As Double, ByVal logarithmic As Boolean, ByVal fmt As String) As String
            Return If(logarithmic, Math.Pow(10, value).ToString("G3"), value.ToString(fmt))
        End Function
    End Class

End Namespace
