Imports System.IO
Imports System.Threading
Imports System.Xml
Imports AlveZa.Components.Tags
Imports AlveZa.Global.Models

Partial Module modFileUpload

    ''' <summary>The loaded file upload configurations (a snapshot, safe to enumerate while they reload).</summary>
    Public ReadOnly Property AllFileUploadConfigs As List(Of FileUploadConfiguration)
        Get
            SyncLock _configLock
                Return _AllFileUploadConfigs.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reads an uploaded XML file (content) against its XSD (schema) into the tag list: each element
    ''' that holds only text becomes the tag of its name in the group named by its parent element
    ''' (added when missing). A file that does not match the schema is refused (XmlException or
    ''' XmlSchemaValidationException) before any tag is written. Returns the full names of the tags.
    ''' </summary>
    Public Function ReadFromStreamToTagListAsync(schema As String, content As String, cancellationToken As CancellationToken) As Task(Of List(Of String))
        Return Task.Run(Function()
                            Dim settings As New XmlReaderSettings With {.ValidationType = ValidationType.Schema}
                            settings.Schemas.Add(Nothing, XmlReader.Create(New StringReader(schema)))
                            Dim document As New XmlDocument
                            Using reader As XmlReader = XmlReader.Create(New StringReader(content), settings)
                                document.Load(reader)
                            End Using
                            Dim written As New List(Of String)
                            For Each element As XmlElement In document.SelectNodes("//*[not(*)]")
                                Dim uploaded As New Tag(element.LocalName, element.ParentNode.LocalName, "", Tag.Tag_Type.STR, 0, "", element.InnerText)
                                AllDataservTaglist.AddOrUpdateIfNew(uploaded)
                                written.Add(uploaded.FullName)
                            Next
                            Return written
                        End Function, cancellationToken)
    End Function

End Module
