' Reads a serial, option codes, two charge values and a fill type from the form's text boxes,
' passes them with the connection-string text to GetChargeInfo, and shows the returned object as a
' string in TextBox6.
Imports DataservMessaging

Public Class frmDeleteMeBrirariaTest

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim Serial As String = TextBox1.Text
        Dim OptionCodes As String = TextBox2.Text
        ' Empty or non-numeric text in the charge or fill-type boxes leaves the handler
        ' without a lookup.
        Dim Charge1 As Single
        Dim Charge2 As Single
        Dim FillType As Int32
        If Not Single.TryParse(TextBox3.Text, Charge1) OrElse Not Single.TryParse(TextBox4.Text, Charge2) OrElse Not Int32.TryParse(TextBox5.Text, FillType) Then
            Return
        End If
        ' The raw text of ConnectionString is passed on as is, so this lookup uses whatever
        ' connection the user typed.
        Dim ChargeInfo As Object = modEngineCustomizations.GetChargeInfo(Serial, OptionCodes, Charge1, Charge2, FillType, Me.ConnectionString.Text)
        TextBox2.Text = OptionCodes
        Dim Result As String = CStr(ChargeInfo)
        TextBox6.Text = Result
    End Sub

End Class
