Imports System.Xml.Serialization
Imports AlveZa
Imports AlveZa.BeltadorData.WorkOrder.Models

''' <summary>
''' The xUnit collection attribute runs these tests one at a time with the other classes in the same
''' collection, all sharing one EngineFixture instance, so the single console and its data folder
''' are never driven by two tests at once.
''' </summary>
<Collection("Engine")>
Public Class WorkOrderDesignerTests

    Private ReadOnly _engine As EngineFixture

    ''' <summary>
    ''' xUnit passes in the shared collection fixture; every helper below goes through it to reach
    ''' the data path and the UI thread.
    ''' </summary>
    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    Private Function WorkOrderFile(id As String) As String
        ' Each test deletes this file in its Finally block; File.Delete does not throw when the
        ' file is absent, so a test that failed before saving still cleans up.
        Return Path.Combine(_engine.DataPath, "WorkOrders", id & ".xml")
    End Function

    ''' <summary>Opens the designer from the console's menu and creates a work order with New, answering its id prompt.</summary>
    Private Function OpenDesignerWithNewWorkOrder(id As String) As AdministrationWorkOrderDesigner
        ' Assigned inside the UI-thread lambda and read after OnUi returns, so it is Nothing until
        ' that call has run.
        Dim designer As AdministrationWorkOrderDesigner = Nothing
        _engine.OnUi(Sub()
                         DataservForm.mnuDesigner_WorkOrders.PerformClick()
                         ' Single() fails if an earlier designer is still open, so each test has
                         ' to close its designer before it ends.
                         designer = DataservForm.MdiChildren.OfType(Of AdministrationWorkOrderDesigner).Single()
                     End Sub)
        ' The click is queued rather than run inline, so the modal id prompt it raises can be
        ' found and answered by the Answer call that follows.
        ClickLater(AddressOf designer.btnNew.PerformClick)
        Answer(_engine, "New work order", Sub(prompt)
                                              prompt.Controls.OfType(Of TextBox).Single().Text = id
                                              prompt.AcceptButton.PerformClick()
                                          End Sub)
        ' The id appearing in the designer's id box confirms the prompt was accepted and the new
        ' work order is loaded.
        Assert.True(WaitForUi(Function() designer.txtWorkOrderId.Text = id))
        Return designer
    End Function

    ''' <summary>
    ''' The condition runs inside OnUi on every poll, because Windows Forms controls may only be
    ''' read on their own thread; WaitFor does the retrying and reports whether the condition became
    ''' true.
    ''' </summary>
    Private Function WaitForUi(condition As Func(Of Boolean)) As Boolean
        Return EngineFixture.WaitFor(Function()
                                         Dim met As Boolean
                                         _engine.OnUi(Sub() met = condition())
                                         Return met
                                     End Function)
    End Function

    <Fact>
    Public Sub TheDesignerShowsTheErrorsOfABrokenWorkOrderAndSavesAndListsAValidOne()
        ' A fresh GUID-based id keeps this file apart from any other work order in the shared data
        ' folder.
        Dim id = "WO-" & Guid.NewGuid.ToString("N")
        Dim listed As Boolean
        Try
            Using shown As New ShownConsole(_engine), user As New SignedInUser("ViewOptions")
                Dim designer = OpenDesignerWithNewWorkOrder(id)
                _engine.OnUi(Sub()
                                 ' A Select element whose options box is emptied has neither a
                                 ' lookup list nor an option, which is exactly the broken rule the
                                 ' label is expected to report.
                                 designer.cboAddElementType.SelectedItem = "Select"
                                 designer.btnElemAdd.PerformClick()
                                 designer.txtSelOptions.Text = ""
                             End Sub)
                ' Only the end of the message is compared, so whatever prefix the validator puts
                ' before it does not matter.
                Assert.True(WaitForUi(Function() designer.lblValidation.Text.EndsWith("must define a lookupList or at least one Option.")))
                ClickLater(AddressOf designer.btnSave.PerformClick)
                Answer(_engine, "Validation", Sub(box) box.Close())
                ' The work order file being absent shows the failed validation stopped the save
                ' entirely.
                Assert.False(File.Exists(WorkOrderFile(id)))
                ' Closing with Yes to the save keeps the designer open while the save fails.
                ClickLater(AddressOf designer.Close)
                ' Yes starts a save, and that save raises the same Validation box again.
                Answer(_engine, "Save?", Sub(box) box.DialogResult = DialogResult.Yes)
                Answer(_engine, "Validation", Sub(box) box.Close())
                ' The pause gives the form time to finish any close handling before the test
                ' checks that it is still alive.
                Threading.Thread.Sleep(500)
                Assert.False(designer.IsDisposed)

                ' The two vbLf-separated lines become two options; the reloaded definition is
                ' checked for exactly "Pump A" and "Pump B" below.
                _engine.OnUi(Sub() designer.txtSelOptions.Text = "Pump A" & vbLf & "Pump B")
                Assert.True(WaitForUi(Function() designer.lblValidation.Text = "Valid"))
                _engine.OnUi(Sub()
                                 designer.btnSave.PerformClick()
                                 ' The list is read in the same UI call, straight after the save
                                 ' and before Close, while the designer still exists.
                                 listed = designer.lstWorkOrders.Items.ContainsKey(id)
                                 designer.Close()
                             End Sub)
            End Using
            Assert.True(listed)
            ' The definition is reloaded from disk, so the check covers what was really written,
            ' not the designer's in-memory state.
            Dim saved = DirectCast(ModWorkOrder.LoadWorkOrderDefinition(id).Pages.Single().Elements.Single(), SelectElement)
            Assert.Equal({"Pump A", "Pump B"}, saved.Options.Select(Function(o) o.Value))
        Finally
            File.Delete(WorkOrderFile(id))
        End Try
    End Sub

    <Fact>
    Public Sub RemovingAnElementAndRemovingOrMovingAPageLeaveTheOthersAsTheyWere()
        Dim id = "WO-" & Guid.NewGuid.ToString("N")
        Try
            Using shown As New ShownConsole(_engine), user As New SignedInUser("ViewOptions")
                Dim designer = OpenDesignerWithNewWorkOrder(id)
                _engine.OnUi(Sub()
                                 ' Text is the kind selected to add.
                                 Dim addText = Sub(content As String)
                                                   designer.btnElemAdd.PerformClick()
                                                   designer.txtTextContent.Text = content
                                               End Sub
                                 ' Trace: page 1 gets "removed" then "first", page 2 gets "removed
                                 ' page", page 3 gets "second"; the test relies on Add Page
                                 ' selecting the new page.
                                 addText("removed") : addText("first")
                                 designer.btnPageAdd.PerformClick() : addText("removed page")
                                 designer.btnPageAdd.PerformClick() : addText("second")
                                 designer.lstPages.SelectedIndex = 0
                                 designer.lstElements.SelectedIndex = 0
                                 ' Removing element 0 of page 1 leaves only "first" there.
                                 designer.btnElemRemove.PerformClick()
                                 designer.lstPages.SelectedIndex = 1
                                 ' Removing page index 1 drops the "removed page" page, so the
                                 ' "second" page becomes index 1.
                                 designer.btnPageRemove.PerformClick()
                                 designer.lstPages.SelectedIndex = 1
                                 ' Moving up and then down returns the page order to first,
                                 ' second, so a reorder must not lose or swap element contents.
                                 designer.btnPageUp.PerformClick()
                                 designer.btnPageDown.PerformClick()
                                 designer.btnSave.PerformClick()
                                 designer.Close()
                             End Sub)
            End Using
            Dim pages = ModWorkOrder.LoadWorkOrderDefinition(id).Pages
            Assert.Equal({"first", "second"}, pages.Select(Function(p) DirectCast(p.Elements.Single(), TextElement).Content))
        Finally
            File.Delete(WorkOrderFile(id))
        End Try
    End Sub

    <Fact>
    Public Sub ThePreviewRouteServesEachPageAndAnswers404ForAnUnknownWorkOrder()
        Dim id = "WO-" & Guid.NewGuid.ToString("N")
        Dim def As New WorkOrderDefinition With {.Id = id, .Title = "Pump check"}
        def.Pages.Add(New WorkOrderPage With {.Number = 1, .Title = "Measure"})
        ' Required is a string property, so "true" is given as text.
        def.Pages(0).Elements.Add(New InputElement With {.Id = "Pressure", .Label = "Pressure", .InputType = "number", .Required = "true"})
        ' A list of IDLookups.xml with no source, as the designer offers it.
        def.Pages(0).Elements.Add(New SelectElement With {.Id = "Step", .Label = "Step", .LookupList = "Generic Step Numbers"})
        def.Pages.Add(New WorkOrderPage With {.Number = 2, .Title = "Confirm"})
        def.Pages(1).Elements.Add(New CheckboxElement With {.Id = "Done", .Label = "Checked", .RequireAckToProceed = "true"})
        ' The WorkOrders folder may not exist yet in a fresh data path, so it is created before
        ' the file is written.
        Directory.CreateDirectory(Path.GetDirectoryName(WorkOrderFile(id)))
        Using writer As New StreamWriter(WorkOrderFile(id))
            Call New XmlSerializer(GetType(WorkOrderDefinition)).Serialize(writer, def)
        End Using
        Try
            ' With no Page parameter, the first page is expected to be served.
            Dim first = _engine.Send("WorkOrder?Action=Page&WorkOrder=" & id)
            Assert.Contains("<h2>Page 1 of 2 - Measure</h2>", first)
            Assert.Contains("<input type=""number"" id=""Pressure"" name=""Pressure"" required=""required"" />", first)
            ' This option can only come from the named lookup list, because the element itself
            ' defines no options.
            Assert.Contains("<option value=""98"">Error Hold Step</option>", first)
            ' The hidden field carries the next page number, so submitting the form moves to page
            ' 2.
            Assert.Contains("<input type=""hidden"" name=""Page"" value=""2"" />", first)
            Assert.Contains("<button type=""submit"">Next</button>", first)

            Dim second = _engine.Send("WorkOrder?Action=Page&WorkOrder=" & id & "&Page=2")
            Assert.Contains("<h2>Page 2 of 2 - Confirm</h2>", second)
            Assert.Contains("<input type=""checkbox"" id=""Done"" name=""Done"" value=""true"" required=""required"" /> Checked", second)
            ' The link back to page 1 is HTML-encoded, so its query string shows &amp; in place of
            ' a bare ampersand.
            Assert.Contains("&amp;Page=1"">Previous</a>", second)
            ' The last page must not offer a Next button.
            Assert.DoesNotContain("Next", second)

            ' The unknown id makes Send throw; the 404 status is read from the innermost
            ' exception's message.
            Dim missing = Assert.ThrowsAny(Of Exception)(Sub() _engine.Send("WorkOrder?Action=Page&WorkOrder=NoSuchWorkOrder"))
            Assert.Contains("404", missing.GetBaseException().Message)
        Finally
            File.Delete(WorkOrderFile(id))
        End Try
    End Sub

End Class
