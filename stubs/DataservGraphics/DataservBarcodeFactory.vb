' Stand-in for the maker's DataservGraphics library (not available): linear barcodes (Code 39 and Code 128) drawn as bitmaps.
Imports System.Drawing

Namespace Global.DataservGraphics

    Public Class DataservBarcodeFactory

        Public Enum BarcodeSymbology
            Code39 = 0
            Code128 = 1
        End Enum

        Private Const Code39Chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%*"
        ' Bar/space widths (n = narrow, w = wide) for each Code39Chars entry, bars and spaces alternating.
        Private Shared ReadOnly Code39Patterns As String() = {
            "nnnwwnwnn", "wnnwnnnnw", "nnwwnnnnw", "wnwwnnnnn", "nnnwwnnnw", "wnnwwnnnn", "nnwwwnnnn", "nnnwnnwnw", "wnnwnnwnn", "nnwwnnwnn",
            "wnnnnwnnw", "nnwnnwnnw", "wnwnnwnnn", "nnnnwwnnw", "wnnnwwnnn", "nnwnwwnnn", "nnnnnwwnw", "wnnnnwwnn", "nnwnnwwnn", "nnnnwwwnn",
            "wnnnnnnww", "nnwnnnnww", "wnwnnnnwn", "nnnnwnnww", "wnnnwnnwn", "nnwnwnnwn", "nnnnnnwww", "wnnnnnwwn", "nnwnnnwwn", "nnnnwnwwn",
            "wwnnnnnnw", "nwwnnnnnw", "wwwnnnnnn", "nwnnwnnnw", "wwnnwnnnn", "nwwnwnnnn", "nwnnnnwnw", "wwnnnnwnn", "nwwnnnwnn", "nwnwnwnnn",
            "nwnwnnnwn", "nwnnnwnwn", "nnnwnwnwn", "nwnnwnwnn"}

        ' Module widths of the 107 Code 128 symbols (value 106 is the stop, 7 elements).
        Private Shared ReadOnly Code128Widths As String() = {
            "212222", "222122", "222221", "121223", "121322", "131222", "122213", "122312", "132212", "221213",
            "221312", "231212", "112232", "122132", "122231", "113222", "123122", "123221", "223211", "221132",
            "221231", "213212", "223112", "312131", "311222", "321122", "321221", "312212", "322112", "322211",
            "212123", "212321", "232121", "111323", "131123", "131321", "112313", "132113", "132311", "211313",
            "231113", "231311", "112133", "112331", "132131", "113123", "113321", "133121", "313121", "211331",
            "231131", "213113", "213311", "213131", "311123", "311321", "331121", "312113", "312311", "332111",
            "314111", "221411", "431111", "111224", "111422", "121124", "121421", "141122", "141221", "112214",
            "112412", "122114", "122411", "142112", "142211", "241211", "221114", "413111", "241112", "134111",
            "111242", "121142", "121241", "114212", "124112", "124211", "411212", "421112", "421211", "212141",
            "214121", "412121", "111143", "111341", "131141", "114113", "114311", "411113", "411311", "113141",
            "114131", "311141", "411131", "211412", "211214", "211232", "2331112"}

        ''' <summary>
        ''' Draws text as a barcode: bars of barHeight pixels, each module unitPixelSize pixels wide, with
        ''' labelText (or the text itself when empty) at textLocation.
        ''' </summary>
        Public Function GetBarcode(ByVal symbology As BarcodeSymbology, ByVal text As String, ByVal labelText As String,
                                   ByVal barHeight As Integer, ByVal unitPixelSize As Integer, ByVal font As Font,
                                   ByVal foreColor As Color, ByVal backColor As Color, ByVal textForeColor As Color, ByVal textBackColor As Color,
                                   ByVal textLocation As GraphicsGlobal.TextLocations, ByVal checkDigit As Boolean) As Bitmap
            If text Is Nothing Then text = ""
            If unitPixelSize < 1 Then unitPixelSize = 1
            If barHeight < 1 Then barHeight = 1
            Dim modules As List(Of Integer)
            Select Case symbology
                Case BarcodeSymbology.Code39 : modules = EncodeCode39(text, checkDigit)
                Case BarcodeSymbology.Code128 : modules = EncodeCode128(text)
                Case Else : Throw New NotSupportedException("Barcode symbology " & CInt(symbology) & " is not supported.")
            End Select

            Dim label As String = If(String.IsNullOrEmpty(labelText), text, labelText)
            Dim quiet As Integer = 10 * unitPixelSize
            Dim barsWidth As Integer = modules.Sum() * unitPixelSize
            Dim textHeight As Integer = 0
            If textLocation <> GraphicsGlobal.TextLocations.None AndAlso font IsNot Nothing Then textHeight = CInt(Math.Ceiling(font.GetHeight())) + 2
            Dim bmp As New Bitmap(barsWidth + 2 * quiet, barHeight + textHeight)
            Using g = Graphics.FromImage(bmp)
                g.Clear(backColor)
                Dim barTop As Integer = If(textLocation = GraphicsGlobal.TextLocations.Top, textHeight, 0)
                Dim x As Integer = quiet
                Using bar As New SolidBrush(foreColor)
                    For i As Integer = 0 To modules.Count - 1
                        Dim w As Integer = modules(i) * unitPixelSize
                        If i Mod 2 = 0 Then g.FillRectangle(bar, x, barTop, w, barHeight)
                        x += w
                    Next
                End Using
                If textHeight > 0 Then
                    Dim textTop As Integer = If(textLocation = GraphicsGlobal.TextLocations.Top, 0, barHeight)
                    Dim area As New Rectangle(0, textTop, bmp.Width, textHeight)
                    Using back As New SolidBrush(textBackColor), fore As New SolidBrush(textForeColor)
                        g.FillRectangle(back, area)
                        Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                            g.DrawString(label, font, fore, area, sf)
                        End Using
                    End Using
                End If
            End Using
            Return bmp
        End Function

        Private Shared Function EncodeCode39(ByVal text As String, ByVal checkDigit As Boolean) As List(Of Integer)
            Dim data As String = text.ToUpperInvariant
            For Each c As Char In data
                If c = "*"c OrElse Code39Chars.IndexOf(c) < 0 Then Throw New ArgumentException("Character '" & c & "' cannot be encoded in Code 39.")
            Next
            If checkDigit Then
                Dim sum As Integer = data.Sum(Function(c) Code39Chars.IndexOf(c))
                data &= Code39Chars(sum Mod 43)
            End If
            data = "*" & data & "*"
            Dim result As New List(Of Integer)
            For i As Integer = 0 To data.Length - 1
                For Each p As Char In Code39Patterns(Code39Chars.IndexOf(data(i)))
                    result.Add(If(p = "w"c, 3, 1))
                Next
                If i < data.Length - 1 Then result.Add(1) ' narrow gap between characters
            Next
            Return result
        End Function

        ''' <summary>Code 128 set B (printable ASCII) with its modulo-103 check symbol.</summary>
        Private Shared Function EncodeCode128(ByVal text As String) As List(Of Integer)
            Dim values As New List(Of Integer) From {104}
            For Each c As Char In text
                Dim code As Integer = AscW(c)
                If code < 32 OrElse code > 127 Then Throw New ArgumentException("Character '" & c & "' cannot be encoded in Code 128 set B.")
                values.Add(code - 32)
            Next
            Dim check As Integer = values(0)
            For i As Integer = 1 To values.Count - 1
                check += values(i) * i
            Next
            values.Add(check Mod 103)
            values.Add(106)
            Dim result As New List(Of Integer)
            For Each v As Integer In values
                For Each w As Char In Code128Widths(v)
                    result.Add(AscW(w) - AscW("0"c))
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
