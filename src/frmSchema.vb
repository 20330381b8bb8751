''' <summary>
''' Builds a VB declaration, Dim name as String = "...", from the schema text, escaping quotes and
''' continuing lines.
''' </summary>
Public Class frmSchema
    Private Sub cmdGenerate_Click(sender As Object, e As EventArgs) Handles cmdGenerate.Click

        Me.txtOut.Text = "Dim " + Me.txtVariable.Text + " as String = """
        Dim sOut As String = Me.txtSchema.Text
        ' For example, a"b becomes a" & Chr(34) & "b inside the literal.
        sOut = Replace(sOut, """", """ & Chr(34) & """)
        sOut = Replace(sOut, vbCrLf, """ & _" & vbCrLf & "            """)
        Me.txtOut.Text += sOut + """"

    End Sub


End Class
