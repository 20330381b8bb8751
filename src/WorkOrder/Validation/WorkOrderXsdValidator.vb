' Validates work order XML against an XSD embedded in the assembly that defines
' WorkOrderDefinition. The schema set is found by resource name, then loaded and compiled on first
' use. It is cached in a lock-guarded module field and reused by later Validate calls. Validate
' reads the whole document through a validating reader and turns a recorded schema error into
' InvalidOperationException.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Schema
Imports AlveZa.BeltadorData.WorkOrder.Models

Namespace WorkOrder.Validation
    Public Module WorkOrderXsdValidator

        Private ReadOnly SchemaLock As New Object()
        ''' <summary>
        ''' Stays Nothing until GetSchemaSet succeeds; a throw while loading or compiling leaves it
        ''' unset, so the next call tries again.
        ''' </summary>
        Private _cachedSet As XmlSchemaSet = Nothing

        '   Validates XML text against the embedded WorkOrder XSD. Throws InvalidOperationException on failure.
        Public Sub Validate(xmlContent As String)
            If String.IsNullOrWhiteSpace(xmlContent) Then Throw New ArgumentException("Work order XML is empty.", NameOf(xmlContent))
            Dim schemas As XmlSchemaSet = GetSchemaSet()
            ' XmlResolver is Nothing, so external entities and schema locations are not resolved
            ' during validation.
            Dim settings As New XmlReaderSettings() With {
                .ValidationType = ValidationType.Schema,
                .Schemas = schemas,
                .XmlResolver = Nothing
            }
            Dim firstError As XmlSchemaException = Nothing
            ' With a handler attached, schema errors arrive here instead of being thrown, and
            ' warnings are ignored.
            AddHandler settings.ValidationEventHandler,
                Sub(sender, args)
                    If args.Severity = XmlSeverityType.Error Then
                        firstError = args.Exception
                    End If
                End Sub
            ' The empty loop just drives the reader to the end, because validation happens as each
            ' node is read; malformed XML still throws XmlException from Read.
            Using xr As XmlReader = XmlReader.Create(New StringReader(xmlContent), settings)
                While xr.Read()
                End While
            End Using
            If firstError IsNot Nothing Then
                Throw New InvalidOperationException("Work order XML failed schema validation: " & firstError.Message, firstError)
            End If
        End Sub

        Private Function GetSchemaSet() As XmlSchemaSet
            SyncLock SchemaLock
                ' Holding the lock means concurrent first calls build the set only once.
                If _cachedSet IsNot Nothing Then Return _cachedSet
                Dim resourceName As String = ResolveSchemaResourceName()
                Dim asm As Assembly = Assembly.GetAssembly(GetType(WorkOrderDefinition))
                Using xsdStream As Stream = asm.GetManifestResourceStream(resourceName)
                    If xsdStream Is Nothing Then
                        Throw New InvalidOperationException("Embedded schema not found: " & resourceName)
                    End If
                    Dim set_ As New XmlSchemaSet With {
                        .XmlResolver = Nothing
                    }
                    Using xr As XmlReader = XmlReader.Create(xsdStream)
                        set_.Add(Nothing, xr)
                    End Using
                    set_.Compile()
                    _cachedSet = set_
                    Return _cachedSet
                End Using
            End SyncLock
        End Function

        ''' <summary>
        ''' Prefers an exact case-insensitive match, then any resource ending in
        ''' WorkOrderDefinition.xsd. If neither exists it returns the expected name anyway, and
        ''' GetSchemaSet then fails with "Embedded schema not found".
        ''' </summary>
        Private Function ResolveSchemaResourceName() As String
            Dim asm As Assembly = Assembly.GetAssembly(GetType(WorkOrderDefinition))
            Dim all() As String = asm.GetManifestResourceNames()
            For Each n As String In all
                If String.Equals(n, "AlveZa.BeltadorData.WorkOrder.Schemas.WorkOrderDefinition.xsd", StringComparison.OrdinalIgnoreCase) Then
                    Return n
                End If
            Next
            For Each n As String In all
                If n.EndsWith("WorkOrderDefinition.xsd", StringComparison.OrdinalIgnoreCase) Then
                    Return n
                End If
            Next
            Return "AlveZa.BeltadorData.WorkOrder.Schemas.WorkOrderDefinition.xsd"
        End Function

    End Module
End Namespace
