' Loads a picked image file and shows it as Base64 text, either through
' Functions.SerializeToBase64 or as PNG bytes. It can also write that image as a single-entry icon
' file next to the source. The first button stores the picked path in sFile so the second button
' can reuse it. Until a file is picked, the second button returns at once.
Imports System.Windows.Forms
Imports BeltadorMessaging
Imports BeltadorNeighborhood
Imports BeltadorNeighborhood.LoadSaveInterface
Imports System.IO
Imports BeltadorGlobal
Imports AlveZa.Global
Imports MiscExtensions




Public Class frmImage
    ''' <summary>
    ''' Path from the open dialog; it stays set even when reading that file then fails.
    ''' </summary>
    Dim sFile As String = ""

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim dlg As New OpenFileDialog      ' Create a new Open File dialog
        dlg.Multiselect = False
        Dim sep As String = ";"
        Dim a() As System.Drawing.Imaging.ImageCodecInfo = Drawing.Imaging.ImageCodecInfo.GetImageDecoders
        ' Each decoder's FilenameExtension is already a semicolon list like *.BMP;*.DIB, so
        ' joining with ';' gives one pattern for every installed decoder.
        Dim sAllExt As String = String.Join(sep, a.Select(Function(ici) ici.FilenameExtension))
        dlg.Filter = String.Format("Images|{0}|All Files|*.*", sAllExt)
        Dim ret As System.Windows.Forms.DialogResult
        ret = dlg.ShowDialog()
        If ret = Windows.Forms.DialogResult.OK Then
            Try
                sFile = dlg.FileName
                ' When checked, the Image object goes to Functions.SerializeToBase64 and the PNG
                ' encoding below is skipped.
                If AsBeltadorImageCB.Checked Then
                    Dim newThing As String = Functions.SerializeToBase64(Image.FromFile(sFile))
                    TextBox1.Text = newThing
                    Return
                End If
                Using i As Image = Image.FromFile(dlg.FileName)
                Dim ms As New IO.MemoryStream
                i.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                Dim sImage As String = Convert.ToBase64String(ms.ToArray)
                TextBox1.Text = sImage
                End Using
            Catch ex As Exception
                Dim msg As New MessageDisplay(String.Format("Error Encapsulating Image: '{0}'", ex.Message), Theme.Themes.Error, ButtonType.Okay, Nothing)
            End Try
        End If
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        If String.IsNullOrEmpty(sFile) Then Return
        Dim img As System.Drawing.Image
        Try
            img = Drawing.Image.FromFile(sFile)
        Catch ex As Exception
            ' The picked file may be no image; that is shown in a message, as when it is picked.
            Dim msg As New MessageDisplay(String.Format("Error Saving Icon: '{0}'", ex.Message), Theme.Themes.Error, ButtonType.Okay, Nothing)
            Return
        End Try

        Dim it As New IO.FileInfo(sFile)
        Using ms As New IO.MemoryStream, fs As New IO.FileStream(it.DirectoryName & "\NewIcon.ico", IO.FileMode.Create), bw As New IO.BinaryWriter(fs)
            img.Save(ms, Drawing.Imaging.ImageFormat.Png)
            ' Icon header and a single directory entry holding the PNG-encoded image.
            bw.Write(0S) : bw.Write(1S) : bw.Write(1S)
            ' Each dimension takes one byte, where 0 means 256: a 300-pixel width is written as 0,
            ' a 48-pixel width as 48.
            bw.Write(CByte(If(img.Width >= 256, 0, img.Width)))
            bw.Write(CByte(If(img.Height >= 256, 0, img.Height)))
            bw.Write(CByte(0)) : bw.Write(CByte(0))
            bw.Write(1S) : bw.Write(32S)
            ' The image data offset is 22: the 6-byte header plus one 16-byte directory entry.
            bw.Write(CInt(ms.Length)) : bw.Write(22)
            bw.Write(ms.ToArray())
        End Using
        img.Dispose()

        ' The folder path is quoted so a path with spaces stays one argument.
        System.Diagnostics.Process.Start("""" & it.DirectoryName & """")


    End Sub

   

    Private Sub TextBox1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.A Then
            TextBox1.SelectAll()
        End If
    End Sub
End Class
