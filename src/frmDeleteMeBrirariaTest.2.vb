Public Class frmDeleteMeBrirariaTest
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim serial As String = TextBox1.Text
        Dim model As String = TextBox2.Text
        ' Blank or non-numeric text in the charge or fill boxes leaves the handler without a
        ' lookup; decimals follow the current culture.
        Dim charge1 As Single, charge2 As Single, fill As Integer
        If Not Single.TryParse(TextBox3.Text, charge1) OrElse Not Single.TryParse(TextBox4.Text, charge2) OrElse Not Integer.TryParse(TextBox5.Text, fill) Then Return
        Dim results As String = CStr(AlveZa.modEngineCustomizations.GetChargeInfo(serial, model, charge1, charge2, fill, ConnectionString.Text))
        TextBox2.Text = model
        TextBox6.Text = results
    End Sub
End Class
