' Stand-in for the maker's DataservGraphics library (not available): image helpers shared by layouts and barcodes.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression

Namespace Global.DataservGraphics

    Public NotInheritable Class GraphicsGlobal

        ''' <summary>Where a barcode's human-readable text is drawn.</summary>
        Public Enum TextLocations
            None = 0
            Top = 1
            Bottom = 2
        End Enum

        ''' <summary>What an IMAGE element's source holds.</summary>
        Public Enum ImageSourceTypes
            File = 0
            Url = 1
            Base64 = 2
            CompressedBitmap = 3
        End Enum

        Private Sub New()
        End Sub

        ''' <summary>Loads an image from its source and returns it at width x height, turned by rotation degrees (multiples of 90).</summary>
        Public Shared Function GetBitmapFromSource(ByVal sourceType As ImageSourceTypes, ByVal source As String, ByVal width As Integer, ByVal height As Integer, ByVal rotation As Integer) As Image
            Dim original As Image
            Select Case sourceType
                Case ImageSourceTypes.File
                    Using fs As New FileStream(source, FileMode.Open, FileAccess.Read)
                        original = New Bitmap(Image.FromStream(fs))
                    End Using
                Case ImageSourceTypes.Url
                    Using wc As New Net.WebClient
                        Using ms As New MemoryStream(wc.DownloadData(source))
                            original = New Bitmap(Image.FromStream(ms))
                        End Using
                    End Using
                Case ImageSourceTypes.Base64
                    Using ms As New MemoryStream(Convert.FromBase64String(source))
                        original = New Bitmap(Image.FromStream(ms))
                    End Using
                Case Else
                    original = GetBitmapFromCompressed(source)
            End Select
            Return Resize(original, width, height, rotation)
        End Function

        Friend Shared Function Resize(ByVal original As Image, ByVal width As Integer, ByVal height As Integer, ByVal rotation As Integer) As Bitmap
            If width <= 0 Then width = original.Width
            If height <= 0 Then height = original.Height
            Dim bmp As New Bitmap(width, height)
            Using g = Graphics.FromImage(bmp)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(original, 0, 0, width, height)
            End Using
            Select Case ((rotation Mod 360) + 360) Mod 360
                Case 90 : bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Case 180 : bmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Case 270 : bmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
            End Select
            Return bmp
        End Function

        ''' <summary>The image as Base64 text of a gzip-compressed PNG (or JPEG when lossy).</summary>
        Public Shared Function GetCompressedBitmap(ByVal image As Image, ByVal lossy As Boolean) As String
            Using raw As New MemoryStream
                image.Save(raw, If(lossy, ImageFormat.Jpeg, ImageFormat.Png))
                Using packed As New MemoryStream
                    Using gz As New GZipStream(packed, CompressionMode.Compress, True)
                        raw.Position = 0
                        raw.CopyTo(gz)
                    End Using
                    Return Convert.ToBase64String(packed.ToArray)
                End Using
            End Using
        End Function

        ''' <summary>Reverses GetCompressedBitmap.</summary>
        Public Shared Function GetBitmapFromCompressed(ByVal compressed As String) As Bitmap
            Using packed As New MemoryStream(Convert.FromBase64String(compressed))
                Using gz As New GZipStream(packed, CompressionMode.Decompress)
                    Using raw As New MemoryStream
                        gz.CopyTo(raw)
                        raw.Position = 0
                        Return New Bitmap(Image.FromStream(raw))
                    End Using
                End Using
            End Using
        End Function
    End Class

End Namespace
