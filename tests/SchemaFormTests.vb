Imports AlveZa

''' <summary>
''' Every class in the "Engine" collection receives the same EngineFixture instance, and xUnit runs
''' those classes one after another, so their tests never drive the console at the same time.
''' </summary>
<Collection("Engine")>
Public Class SchemaFormTests

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    <Fact>
    Public Sub GenerateTurnsPastedSchemaIntoAStringDeclaration()
        ' The generated text is copied into this local inside the lambda, and it is only asserted
        ' after the ShownConsole scope has ended.
        Dim generated As String = Nothing
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             DataservForm.XMLToMultilineStringDeclarationToolStripMenuItem.PerformClick()
                             Dim form = DataservForm.MdiChildren.OfType(Of AlveZa.frmSchema).Single()
                             form.txtVariable.Text = "sSchema"
                             form.txtSchema.Text = "<a x=""1"">" & vbCrLf & "</a>"
                             form.cmdGenerate.PerformClick()
                             generated = form.txtOut.Text
                             form.Close()
                         End Sub)
        End Using
        ' Each pasted line becomes its own quoted literal, with a line continuation and an
        ' indented next line. Every embedded double quote becomes a Chr(34) concatenation, so
        ' x="1" turns into two Chr(34) pieces around the 1.
        Assert.Equal("Dim sSchema as String = ""<a x="" & Chr(34) & ""1"" & Chr(34) & "">"" & _" & vbCrLf & "            ""</a>""", generated)
    End Sub

End Class
