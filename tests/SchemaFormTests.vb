Public Class SchemaFormTests

    <Fact>
    Public Sub GenerateTurnsPastedSchemaIntoAStringDeclaration()
        Using form As New AlveZa.frmSchema()
            form.Show()
            form.txtVariable.Text = "sSchema"
            form.txtSchema.Text = "<a x=""1"">" & vbCrLf & "</a>"
            form.cmdGenerate.PerformClick()
            Assert.Equal("Dim sSchema as String = ""<a x="" & Chr(34) & ""1"" & Chr(34) & "">"" & _" & vbCrLf & "            ""</a>""",
                         form.txtOut.Text)
        End Using
    End Sub

End Class
