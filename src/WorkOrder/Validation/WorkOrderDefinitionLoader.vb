' Turns a work order definition file into a validated object. The text is read once, checked
' against the embedded schema, deserialized, and then passed through the business rules, with any
' failure propagating as an exception.
Imports System.IO
Imports System.Xml.Serialization
Imports AlveZa.BeltadorData.WorkOrder.Models

Namespace WorkOrder.Validation
    Public Module WorkOrderDefinitionLoader

        '   Read XML, validate against XSD (schema), deserialize, run business rules.
        Public Function LoadFromFile(path As String) As WorkOrderDefinition
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Path is required.", NameOf(path))
            If Not File.Exists(path) Then Throw New FileNotFoundException("Work order definition not found.", path)
            Dim xmlText As String = File.ReadAllText(path)
            ' Schema validation runs on the raw text first, so the deserializer and business rules
            ' only see documents that already match the XSD.
            WorkOrderXsdValidator.Validate(xmlText)
            Dim serializer As New XmlSerializer(GetType(WorkOrderDefinition))
            Using reader As New StringReader(xmlText)
                Dim def = DirectCast(serializer.Deserialize(reader), WorkOrderDefinition)
                WorkOrderBusinessRulesValidator.Validate(def)
                Return def
            End Using
        End Function

    End Module
End Namespace
