''' <summary>
''' Lets the user pick an image file, through a dialog filtered to the extensions of every installed
''' image decoder, and puts its base64 text into TextBox1. The text comes from AlveZa's
''' SerializeToBase64 when AsBeltadorImageCB is checked; otherwise the image is re-encoded as PNG
''' first. The chosen path stays in sFile, and Button2 reads it to write an icon copy next to the
''' source and open that folder. Button2 does nothing until a file has been picked.
''' </summary>
Public Class frmImage
    ''' <summary>
    ''' An empty value means no file has been picked yet. It is set before any conversion is tried,
    ''' so a file that failed to convert is still used by Button2.
    ''' </summary>
    Dim sFile As String = ""

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim oFD = New OpenFileDialog
        oFD.Multiselect = False

        'Let's create a filter
        'We can do it inline but I like to create the filter first
        Dim FilterList As String = String.Join(";", System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders().Select(Function(ici) ici.FilenameExtension))
        ' Each decoder's FilenameExtension is already a semicolon list such as
        ' "*.BMP;*.DIB;*.RLE", so joining them with ";" gives one pattern list. The filter text
        ' alternates label and pattern.
        oFD.Filter = $"Images|{FilterList}|All Files|*.*"

        'Show it
        Dim oDR = oFD.ShowDialog
        'if they hit OK
        If oDR = Windows.Forms.DialogResult.OK Then
            ' Any failure here, such as a file that is not a readable image, falls to the Catch
            ' and no text is written.
            Try
                sFile = oFD.FileName
                ' When checked, the loaded image goes straight to SerializeToBase64 and its result
                ' becomes the text.
                If AsBeltadorImageCB.Checked = True Then
                    Dim sString = AlveZa.Global.Functions.SerializeToBase64(System.Drawing.Image.FromFile(Me.sFile))

                    TextBox1.Text = sString

                Else
                    'Convert File to base 64
                    Using oImage As Image = Image.FromFile(oFD.FileName)

                    Dim ms = New System.IO.MemoryStream()
                    ' Re-encoding means the text holds PNG bytes whatever the source format was,
                    ' so a JPEG yields base64 of a PNG.
                    oImage.Save(ms, System.Drawing.Imaging.ImageFormat.Png) ' Or whatever format you want.
                    Dim [sByte]() As Byte = ms.ToArray()
                    Dim sString = Convert.ToBase64String([sByte])
                    TextBox1.Text = sString
                    End Using
                End If

            Catch ex As Exception
                ' The error text is passed with the Error theme and a single Okay button.
                Dim oTm As New BeltadorMessaging.MessageDisplay(String.Format("Error Encapsulating Image: '{0}'", ex.Message), BeltadorMessaging.Theme.Themes.Error, BeltadorMessaging.ButtonType.Okay, Nothing)
            End Try
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Without a picked file there is no source, so the click is ignored.
        If Me.sFile <> "" Then
            Dim original As System.Drawing.Image
            Try
                original = System.Drawing.Image.FromFile(Me.sFile)
            Catch ex As Exception
                ' The picked file may be no image; that is shown in a message, as when it is picked.
                Dim oTm As New BeltadorMessaging.MessageDisplay(String.Format("Error Saving Icon: '{0}'", ex.Message), BeltadorMessaging.Theme.Themes.Error, BeltadorMessaging.ButtonType.Okay, Nothing)
                Exit Sub
            End Try
            Dim oFinfo As New System.IO.FileInfo(Me.sFile)
            ' The icon is always named NewIcon.ico in the source file's folder, so a second run
            ' targets the same file.
            original.Save(IO.Path.Combine(oFinfo.DirectoryName, "NewIcon.ico"), Imaging.ImageFormat.Icon)
            original.Dispose()

            ' The folder path is wrapped in quotes so that a path containing spaces stays one
            ' argument.
            System.Diagnostics.Process.Start("""" & oFinfo.DirectoryName & """")
        End If
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        ' Ctrl+A is handled here so the whole base64 text can be selected for copying.
        If e.Control AndAlso e.KeyCode = Keys.A Then
            TextBox1.SelectAll()
        End If
    End Sub
End Class
