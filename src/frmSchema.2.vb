''' <summary>
''' Turns schema text into Visual Basic source declaring a String variable, writing each quote as
''' Chr(34) and each line break as a line continuation.
''' </summary>
Public Class frmSchema

    Private Sub cmdGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGenerate.Click
        txtOut.Text = "Dim " & txtVariable.Text & " as String = """
        Dim cmd As String
        cmd = txtSchema.Text
        cmd = Replace(cmd, """", """ & Chr(34) & """)
        cmd = Replace(cmd, vbCrLf, """ & _" & vbCrLf & "            """)
        txtOut.Text = txtOut.Text & cmd & """"
    End Sub
End Class
