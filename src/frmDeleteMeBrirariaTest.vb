Imports DataservMessaging

Public Class frmDeleteMeBrirariaTest

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim Serial As String = TextBox1.Text
        Dim OptionCodes As String = TextBox2.Text
        ' Single.Parse and Int32.Parse throw on empty or non-numeric text, and nothing here
        ' catches it.
        Dim Charge1 As Single = Single.Parse(TextBox3.Text)
        Dim Charge2 As Single = Single.Parse(TextBox4.Text)
        Dim FillType As Int32 = Int32.Parse(TextBox5.Text)
        Dim ChargeInfo As Object = modEngineCustomizations.GetChargeInfo(Serial, OptionCodes, Charge1, Charge2, FillType, Me.ConnectionString.Text)
        TextBox2.Text = OptionCodes
        ' CStr turns Nothing into an empty string.
        Dim Result As String = CStr(ChargeInfo)
        TextBox6.Text = Result
    End Sub

End Class
