Imports System.Drawing
Imports System.Drawing.Imaging
Imports AlveZa

''' <summary>The console's tool and test windows, each opened from its menu item and driven through its own controls.</summary>
<Collection("Engine")>
Public Class ToolWindowTests

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    ''' <summary>Closes the message box the window opened and returns its text (Mono's MessageBox paints it from a field).</summary>
    Private Function AnswerMessageBox() As String
        ' The text is copied out of the lambda that Answer runs for the window captioned "AlveZa".
        Dim text As String = Nothing
        Answer(_engine, "AlveZa", Sub(box)
                                      ' The private field msgbox_text is read by reflection. If
                                      ' the field did not exist, GetField would return Nothing and
                                      ' GetValue would throw.
                                      text = CStr(box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                      box.Close()
                                  End Sub)
        Return text
    End Function

    ''' <summary>
    ''' The walk is depth-first in pre-order: each control is yielded before its children, so a
    ''' panel comes before its buttons, and the recursion goes as deep as the controls are nested.
    ''' </summary>
    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each d In AllControls(c) : Yield d : Next
        Next
    End Function

    <Fact>
    Public Sub TheMonitorShowsAGroupsTagsSendsAWriteAndCopiesAFullName()
        ' The tag is reset to 0 in Finally, whatever the outcome, so later tests start from that
        ' value.
        Dim pressure = modMainProgram.AllDataservTaglist.Tag("TAGGROUP::Press::TAG::Pressure")
        Dim monitor As frmMonitor = Nothing
        Dim row As ListViewItem = Nothing
        Dim answer As String = Nothing
        Dim copied As String = Nothing
        Try
            Using shown As New ShownConsole(_engine)
                _engine.OnUi(Sub()
                                 DataservForm.mnuDataMonitor.PerformClick()
                                 monitor = DataservForm.MdiChildren.OfType(Of frmMonitor).Single()
                                 ' Selecting the Press group is what fills lvTags, which is why
                                 ' the row is then waited for instead of read at once.
                                 monitor.lvGroups.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "Press").Selected = True
                             End Sub)
                Assert.True(EngineFixture.WaitFor(Function()
                                                      ' FirstOrDefault returns Nothing while the list is
                                                      ' still empty, so the wait keeps polling instead of
                                                      ' throwing.
                                                      _engine.OnUi(Sub() row = monitor.lvTags.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text = "Pressure"))
                                                      Return row IsNot Nothing
                                                  End Function), "No row for Pressure.")
                ' The row is there; a new value of its tag is shown on a later tick.
                pressure.Value = 42.5
                Dim text As String = Nothing
                Assert.True(EngineFixture.WaitFor(Function()
                                                      _engine.OnUi(Sub() text = row.SubItems(2).Text)
                                                      ' The comparison is on the displayed text, so the
                                                      ' third column must read exactly "42.5".
                                                      Return text = "42.5"
                                                  End Function), "The monitor shows '" & text & "'.")

                ' Set Value sends the write to the engine's listener, which writes it to SamplePLC; the window shows the engine's answer.
                Dim writer As DataservPLC.WriteSingleTag = Nothing
                _engine.OnUi(Sub()
                                 row.Selected = True
                                 ' Set Value opens a write window for the selected row. The window
                                 ' must hold one TextBox and one button captioned Write.
                                 monitor.SetValueToolStripMenuItem.PerformClick()
                                 writer = DataservForm.MdiChildren.OfType(Of DataservPLC.WriteSingleTag).Single()
                                 writer.Controls.OfType(Of TextBox).Single().Text = "5"
                                 writer.Controls.OfType(Of Button).Single(Function(b) b.Text = "Write").PerformClick()
                             End Sub)
                Assert.True(EngineFixture.WaitFor(Function()
                                                      ' The answer is taken from the last label. The wait
                                                      ' ends only once it contains the closing response
                                                      ' tag, so the whole reply is there before it is
                                                      ' asserted.
                                                      _engine.OnUi(Sub() answer = writer.Controls.OfType(Of Label).Last().Text)
                                                      Return answer.Contains("</DataServ_Response>")
                                                  End Function), "The write window shows '" & answer & "'.")
                ' The write must reach the tag itself, which then reads back as the Single 5.
                Assert.Equal(5.0F, pressure.Value)
                _engine.OnUi(Sub()
                                 monitor.FullPathCopyToolStripMenuItem.PerformClick()
                                 ' The clipboard is read in the same UI call as the copy command
                                 ' that fills it.
                                 copied = Clipboard.GetText()
                             End Sub)
            End Using
        Finally
            ' Cleanup runs before the final assertions, which check only values already captured
            ' in locals. Both the monitor and the write window are closed even after a failure.
            pressure.Value = 0
            _engine.OnUi(Sub()
                             For Each f In DataservForm.MdiChildren.Where(Function(c) TypeOf c Is frmMonitor OrElse TypeOf c Is DataservPLC.WriteSingleTag)
                                 f.Close()
                             Next
                         End Sub)
        End Try
        ' The request line encodes "::" as %3A%3A, and its ampersand appears as &amp; because it
        ' is echoed inside XML.
        Assert.Contains("<OriginalRequest>GET /Write?WRITESTYLE=KEYPAIR&amp;TAGGROUP%3A%3APress%3A%3ATAG%3A%3APressure=5</OriginalRequest>", answer)
        Assert.Contains("<ObjectData>Tag by Tag Write Successful.</ObjectData>", answer)
        Assert.Equal(pressure.FullName, copied)
    End Sub

    <Fact>
    Public Sub TheTestMailWindowQueuesAMailThroughTheDefaultServer()
        Dim mail = DataservNotification.DataservMailManager.getInstance()
        ' This is the configuration the manager held before the test. The Finally block reloads
        ' it.
        Dim before = mail.Save()
        ' DataSet.Copy duplicates structure and data, so the edits below leave the saved
        ' configuration untouched.
        Dim configuration = before.Copy()
        ' Nothing listens on port 1, so the queued mail reaches the sender, which logs that it could not be sent.
        configuration.Tables("Servers").Rows.Add("Test", "127.0.0.1", "1")
        configuration.Tables("MailSettings").Rows(0)("DefaultServer") = "Test"
        mail.Load(configuration, False)
        Dim address = "tester@example.com"
        Dim message As String = Nothing
        Try
            Using shown As New ShownConsole(_engine)
                _engine.OnUi(Sub()
                                 DataservForm.SendTestMailToolStripMenuItem.PerformClick()
                                 Dim window = DataservForm.MdiChildren.OfType(Of frmTestMail).Single()
                                 window.ToTextBox.Text = address
                                 window.SubjectTextBox.Text = "Test"
                                 window.MessageTextBox.Text = "A test mail."
                                 ' Send opens a message box, so the click goes through ClickLater
                                 ' and AnswerMessageBox then reads the box and closes it.
                                 ClickLater(AddressOf window.SendButton.PerformClick)
                             End Sub)
                message = AnswerMessageBox()
            End Using
            ' The expected text keeps the window's own spelling, "Successfuly", and must match it
            ' exactly.
            Assert.Equal("Mail Successfuly Enqueued.", message)
            ' This log entry appears once the sender has failed on the unreachable server, which
            ' happens after the box has been answered.
            Assert.True(EngineFixture.WaitFor(Function() AllDataservLog.Items.Any(Function(i) i.Message = "Mail to '" & address & "' could not be sent.")))
        Finally
            mail.Load(before, False)
            ' Any test-mail windows still open are closed even when an assertion failed.
            _engine.OnUi(Sub() DataservForm.MdiChildren.OfType(Of frmTestMail).ToList.ForEach(Sub(f) f.Close()))
        End Try
    End Sub

    <Fact>
    Public Sub TheTestMailWindowRefusesAWrongAddressAndAnEmptyMessage()
        Dim window As frmTestMail = Nothing
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             DataservForm.SendTestMailToolStripMenuItem.PerformClick()
                             window = DataservForm.MdiChildren.OfType(Of frmTestMail).Single()
                             ' The first address has no suffix after its domain name and is
                             ' refused, while the filled message rules that field out as the
                             ' cause.
                             window.ToTextBox.Text = "tester@example"
                             window.MessageTextBox.Text = "A test mail."
                             ClickLater(AddressOf window.SendButton.PerformClick)
                         End Sub)
            Dim message As String = AnswerMessageBox()
            Assert.Equal("Invalid email address. Mail Failed To Enqueue.", message)
            _engine.OnUi(Sub()
                             window.ToTextBox.Text = "tester@example.com"
                             ' With a valid address, the empty message is now the only thing that
                             ' can be refused.
                             window.MessageTextBox.Text = ""
                             ClickLater(AddressOf window.SendButton.PerformClick)
                         End Sub)
            message = AnswerMessageBox()
            Assert.Equal("Message is required. Mail Failed To Enqueue.", message)
            _engine.OnUi(AddressOf window.Close)
        End Using
    End Sub

    ''' <summary>Clicks the window's Open File... button and picks the file in the file dialog (a managed window under Mono).</summary>
    Private Sub PickFile(window As frmImage, file As String)
        ' The button opens a modal file dialog, so the click is made through ClickLater and the
        ' dialog is answered by its caption "Open".
        _engine.OnUi(Sub() ClickLater(AddressOf window.Button1.PerformClick))
        Answer(_engine, "Open", Sub(dialog)
                                    ' The file name box is the only DropDown-style ComboBox among
                                    ' all the dialog's nested controls, and it takes the full
                                    ' path.
                                    AllControls(dialog).OfType(Of ComboBox).Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                    AllControls(dialog).OfType(Of Button).Single(Function(b) b.Text = "Open").PerformClick()
                                End Sub)
    End Sub

    ''' <summary>Opens the image window from its menu item.</summary>
    Private Function ImageWindow() As frmImage
        Dim window As frmImage = Nothing
        _engine.OnUi(Sub()
                         DataservForm.EncapsulateImageToBase64StringToolStripMenuItem1.PerformClick()
                         window = DataservForm.MdiChildren.OfType(Of frmImage).Single()
                     End Sub)
        Return window
    End Function

    <Fact>
    Public Sub TheImageWindowEncodesAPickedImageAndSavesItAsAnIcon()
        ' The "N" format gives 32 hex digits with no hyphens, so each run gets its own folder. The
        ' folder is deleted only if every assertion before that passes.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "alveza-image-" & Guid.NewGuid.ToString("N"))).FullName
        Dim file = Path.Combine(folder, "picture.bmp")
        ' The 7 × 5 bitmap has one red pixel at (3, 2). That pixel is checked in the PNG text, the
        ' serialized text and the icon file.
        Using picture As New Bitmap(7, 5)
            picture.SetPixel(3, 2, Color.Red)
            picture.Save(file, ImageFormat.Bmp)
        End Using
        Dim asPng As String = Nothing
        Dim asImage As String = Nothing
        Using shown As New ShownConsole(_engine)
            Dim window = ImageWindow()
            ' With the checkbox cleared, the pick must yield Base64 PNG text.
            PickFile(window, file)
            Assert.True(EngineFixture.WaitFor(Function()
                                                  _engine.OnUi(Sub() asPng = window.TextBox1.Text)
                                                  Return asPng <> ""
                                              End Function))
            ' With the checkbox set, the same picture yields a serialized Bitmap instead. The wait
            ' relies on that text differing from the PNG text.
            _engine.OnUi(Sub() window.AsBeltadorImageCB.Checked = True)
            PickFile(window, file)
            Assert.True(EngineFixture.WaitFor(Function()
                                                  _engine.OnUi(Sub() asImage = window.TextBox1.Text)
                                                  Return asImage <> asPng
                                              End Function))
            _engine.OnUi(Sub()
                             ' The icon is written first; then the click opens its folder, which Mono here cannot do (no shell opener).
                             Try
                                 ' Any Win32Exception is swallowed so that the window still closes
                                 ' afterwards.
                                 window.Button2.PerformClick()
                             Catch ex As ComponentModel.Win32Exception
                             End Try
                             window.Close()
                         End Sub)
        End Using
        ' Decoding the Base64 and loading it must give a PNG that still has the red pixel.
        Using png As Image = Image.FromStream(New MemoryStream(Convert.FromBase64String(asPng)))
            Assert.Equal(ImageFormat.Png, png.RawFormat)
            Assert.Equal(Color.Red.ToArgb, CType(png, Bitmap).GetPixel(3, 2).ToArgb)
        End Using
        ' DeserializeFromBase64 must return a Bitmap, which the cast requires.
        Using serialized = CType([Global].Functions.DeserializeFromBase64(asImage), Bitmap)
            Assert.Equal(Color.Red.ToArgb, serialized.GetPixel(3, 2).ToArgb)
        End Using
        ' libgdiplus has no icon encoder: the picture is saved in its own format (here BMP) under the icon's name.
        Using icon As New Bitmap(Path.Combine(folder, "NewIcon.ico"))
            Assert.Equal(Color.Red.ToArgb, icon.GetPixel(3, 2).ToArgb)
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub TheImageWindowReportsAFileThatIsNoImage()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "no image")
        Dim message As String = Nothing
        Using shown As New ShownConsole(_engine)
            Dim window = ImageWindow()
            PickFile(window, file)
            Answer(_engine, "Error", Sub(box)
                                         ' The error box must hold exactly one Label, and its text
                                         ' is taken as the message.
                                         message = box.Controls.OfType(Of Label).Single().Text
                                         box.Close()
                                     End Sub)
            Assert.StartsWith("Error Encapsulating Image: '", message)
            ' Nor can it be saved as an icon.
            _engine.OnUi(Sub() ClickLater(AddressOf window.Button2.PerformClick))
            Answer(_engine, "Error", Sub(box)
                                         message = box.Controls.OfType(Of Label).Single().Text
                                         box.Close()
                                     End Sub)
            _engine.OnUi(AddressOf window.Close)
        End Using
        ' By now, message holds the second box's text, so the first box's text was already checked
        ' above.
        IO.File.Delete(file)
        Assert.StartsWith("Error Saving Icon: '", message)
    End Sub

    <Fact>
    Public Sub TheParseTestWindowOpensTheExpressionDesignerWithItsStatement()
        Dim statement As String = Nothing
        Dim result As String = Nothing
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             DataservForm.ParseTestToolStripMenuItem2.PerformClick()
                             Dim test = DataservForm.MdiChildren.OfType(Of frmEngineParseTest).Single()
                             ' This is the same statement as in ParseTests, and the sample
                             ' configuration makes it evaluate to True.
                             test.ParseTestStatementTB.Text = "EQUALS(ENVIRONMENT::RENSANORSerial,LITERAL::SAMPLE-0001)"
                             test.Button1.PerformClick()
                             Dim designer = Application.OpenForms.OfType(Of DataservParseEngine.ExpressionDesigner).Single()
                             ' The designer's first TextBox holds the statement passed in, and its
                             ' last TextBox shows the result after Test.
                             statement = designer.Controls.OfType(Of TextBox).First().Text
                             designer.Controls.OfType(Of Button).Single(Function(b) b.Text = "Test").PerformClick()
                             result = designer.Controls.OfType(Of TextBox).Last().Text
                             designer.Close()
                             test.Close()
                         End Sub)
        End Using
        Assert.Equal("EQUALS(ENVIRONMENT::RENSANORSerial,LITERAL::SAMPLE-0001)", statement)
        Assert.Equal("True", result)
    End Sub

    <Fact>
    Public Sub TheTernaryDesignChainsAPanelForEachNestedElement()
        ' The three panels are assigned inside the UI lambda and compared afterwards, after the
        ' design window has closed.
        Dim root, child, grandchild As DataservHybridUI.TernaryExpressionPanel
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             DataservForm.TernaryTestToolStripMenuItem.PerformClick()
                             Dim design = DataservForm.MdiChildren.OfType(Of TernaryExpressionDesign).Single()
                             root = design.BaseExpression
                             ' Checking the root's first CheckBox nests a new panel as Element2,
                             ' added to pnlPreview under the root's name plus "_Element2".
                             root.Controls.OfType(Of CheckBox).First().Checked = True
                             child = CType(design.pnlPreview.Controls(root.Name & "_Element2"), DataservHybridUI.TernaryExpressionPanel)
                             ' Checking the child's last CheckBox nests a further panel as its
                             ' Element3, named the same way with "_Element3".
                             child.Controls.OfType(Of CheckBox).Last().Checked = True
                             grandchild = CType(design.pnlPreview.Controls(child.Name & "_Element3"), DataservHybridUI.TernaryExpressionPanel)
                             ' The grandchild's three text boxes fill Element1, Element2 and
                             ' Element3 in order.
                             Dim boxes = grandchild.Controls.OfType(Of TextBox).ToArray
                             boxes(0).Text = "LITERAL::1=LITERAL::2"
                             boxes(1).Text = "LITERAL::A"
                             boxes(2).Text = "LITERAL::B"
                             design.Close()
                         End Sub)
        End Using
        ' The path follows the nesting: root Element2 leads to the child's expression, whose
        ' Element3 leads to the grandchild's expression.
        Dim nested As DataservHybridUI.TernaryExpression = root.TernaryExpression.Element2.Content.Element3.Content
        Assert.Equal(New Object() {"LITERAL::1=LITERAL::2", "LITERAL::A", "LITERAL::B"}, New Object() {nested.Element1.Content, nested.Element2.Content, nested.Element3.Content})
        ' Each nested panel must start where its parent ends, so the child's left edge equals the
        ' root's right edge.
        Assert.Equal(root.Right, child.Left)
        ' The parent's Element3 link point and the nested panel's Element1 link point must sit at
        ' the same height in pnlPreview coordinates.
        Assert.Equal(child.Top + child.Element3LinkPoint.Y, grandchild.Top + grandchild.Element1LinkPoint.Y)
    End Sub

End Class
