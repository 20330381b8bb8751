Imports System.Xml.Serialization
Imports AlveZa.BeltadorData.WorkOrder.Models
Imports AlveZa.WorkOrder.Validation

Public Class WorkOrderTests

    ''' <summary>
    ''' This definition is valid and includes a Select element that names a lookup list but has no
    ''' options; each test below breaks one part of it.
    ''' </summary>
    Private Shared Function Sample() As WorkOrderDefinition
        Dim page As New WorkOrderPage With {.Number = 1, .Title = "Page 1"}
        page.Elements.Add(New TextElement With {.Content = "# Check"})
        page.Elements.Add(New InputElement With {.Id = "Pressure", .Label = "Pressure", .InputType = "number"})
        page.Elements.Add(New SelectElement With {.Id = "Pump", .Label = "Pump", .LookupList = "Pumps"})
        Dim def As New WorkOrderDefinition With {.Id = "WO-1", .Title = "Pump check", .TriggerTag = "Line1.Start", .TriggerValue = "1"}
        def.Pages.Add(page)
        Return def
    End Function

    Private Shared Function ToXml(def As WorkOrderDefinition) As String
        Using sw As New StringWriter()
            Call New XmlSerializer(GetType(WorkOrderDefinition)).Serialize(sw, def)
            Return sw.ToString()
        End Using
    End Function

    <Fact>
    Public Sub ADefinitionThatPassesBothValidatorsLoadsFromFile()
        ' GetTempFileName creates an empty file, which WriteAllText then overwrites.
        Dim path = IO.Path.GetTempFileName()
        Try
            File.WriteAllText(path, ToXml(Sample()))
            Dim loaded = WorkOrderDefinitionLoader.LoadFromFile(path)
            Assert.Equal("WO-1", loaded.Id)
            Assert.Equal(3, loaded.Pages(0).Elements.Count)
            Assert.Equal("Pumps", DirectCast(loaded.Pages(0).Elements(2), SelectElement).LookupList)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub TheSchemaRejectsAMissingIdAndUnknownElements()
        Dim def = Sample()
        ' Only the Id is cleared; the test expects the schema validator to reject a definition
        ' with no id.
        def.Id = Nothing
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() WorkOrderXsdValidator.Validate(ToXml(def)))
        Assert.Contains("schema validation", ex.Message)
        ' The string replace inserts an element the schema does not allow into the page, without
        ' touching the serializer.
        Dim xml = ToXml(Sample()).Replace("</Page>", "<Video /></Page>")
        Assert.Throws(Of InvalidOperationException)(Sub() WorkOrderXsdValidator.Validate(xml))
    End Sub

    <Fact>
    Public Sub TheBusinessRulesRejectEachBrokenRule()
        Dim noPages = Sample() : noPages.Pages.Clear()
        ' The tag is only whitespace while TriggerValue is still "1", so a blank tag must count as
        ' missing.
        Dim valueWithoutTag = Sample() : valueWithoutTag.TriggerTag = " "
        ' "PRESSURE" differs from the existing "Pressure" only in case, so the duplicate check
        ' must ignore case; the message names the later id.
        Dim duplicate = Sample() : duplicate.Pages(0).Elements.Add(New CheckboxElement With {.Id = "PRESSURE"})
        Dim emptySelect = Sample() : DirectCast(emptySelect.Pages(0).Elements(2), SelectElement).LookupList = ""
        For Each pair In {Tuple.Create(noPages, "at least one Page"), Tuple.Create(valueWithoutTag, "requires a trigger tag"),
                          Tuple.Create(duplicate, "Duplicate element id: PRESSURE"), Tuple.Create(emptySelect, "lookupList or at least one Option")}
            Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() WorkOrderBusinessRulesValidator.Validate(pair.Item1))
            Assert.Contains(pair.Item2, ex.Message)
        Next
        ' The reverse case, a trigger tag with no value, must pass validation without throwing.
        Dim tagWithoutValue = Sample() : tagWithoutValue.TriggerValue = Nothing
        WorkOrderBusinessRulesValidator.Validate(tagWithoutValue)
    End Sub

End Class
