Public Class frmDeleteMeBrirariaTest
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim serial As String = TextBox1.Text
        Dim model As String = TextBox2.Text
        ' Single.Parse and Integer.Parse throw on blank or non-numeric text, which is not caught
        ' here; decimals follow the current culture.
        Dim charge1 As Single = Single.Parse(TextBox3.Text)
        Dim charge2 As Single = Single.Parse(TextBox4.Text)
        Dim fill As Integer = Integer.Parse(TextBox5.Text)
        Dim results As String = CStr(AlveZa.modEngineCustomizations.GetChargeInfo(serial, model, charge1, charge2, fill, ConnectionString.Text))
        TextBox2.Text = model
        TextBox6.Text = results
    End Sub
End Class
