' Stand-in for the maker's DataservFileTemplate library (not available): file templates read from FileTemplate.xml.
Imports System.Collections.ObjectModel

Namespace Global.DataservFileTemplate

    ''' <summary>
    ''' One FileTemplate row of FileTemplate.xml with its TemplateMapping and ChildTableMapping rows.
    ''' A template is known by its Description.
    ''' </summary>
    <Serializable>
    Public Class FileTemplate

        Public Enum TemplateType
            Xml = 0
            Word = 1
            WordCycleReport = 2
            WORD_OFFICEAUTOMATION = 3
        End Enum

        ''' <summary>Output formats, numbered as the word processor's save formats.</summary>
        Public Enum WordFileOutput
            DOC = 0
            DOCX = 16
            PDF = 17
        End Enum

        Public Property FileTemplateType As TemplateType
        Public Property TemplateFilePath As String = ""
        Public Property Description As String = ""
        Public Property DestinationFilePath As String = ""
        Public Property ReadSchema As Boolean
        Public Property WriteSchema As Boolean
        Public Property WordFileOutputType As WordFileOutput = WordFileOutput.DOCX
        Public Property PrinterName As String = ""
        Public Property Printed As Boolean
        Public Property PrintConditional As String = ""
        Public Property AvailableAsUnitReport As Boolean
        Public Property FieldMappings As New List(Of TemplateMapping)
        Public Property ChildTableMappings As New List(Of ChildTableMapping)

        Public ReadOnly Property Name As String
            Get
                Return Description
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            FileTemplateType = CType(CInt(Field(row, "TemplateType", 0)), TemplateType)
            TemplateFilePath = CStr(Field(row, "TemplateFilePath", ""))
            Description = CStr(Field(row, "Description", ""))
            DestinationFilePath = CStr(Field(row, "TemplateDestinationPath", ""))
            ReadSchema = CBool(Field(row, "ReadSchema", False))
            WriteSchema = CBool(Field(row, "WriteSchema", False))
            WordFileOutputType = CType(CInt(Field(row, "WordOutputFormat", CInt(WordFileOutput.DOCX))), WordFileOutput)
            PrinterName = CStr(Field(row, "PrinterName", ""))
            Printed = CBool(Field(row, "Printed", False))
            PrintConditional = CStr(Field(row, "PrintConditional", ""))
            AvailableAsUnitReport = CBool(Field(row, "AvailableAsUnitReport", False))
            For Each child As DataRow In ChildRows(row, "TemplateMapping")
                FieldMappings.Add(New TemplateMapping(child))
            Next
            For Each child As DataRow In ChildRows(row, "ChildTableMapping")
                ChildTableMappings.Add(New ChildTableMapping(child))
            Next
        End Sub

        Friend Shared Function Field(ByVal row As DataRow, ByVal column As String, ByVal defaultValue As Object) As Object
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return defaultValue
            Return row(column)
        End Function

        ''' <summary>Rows of the nested table that belong to this row (through the generated FileTemplate_Id column).</summary>
        Private Shared Function ChildRows(ByVal row As DataRow, ByVal childTable As String) As DataRow()
            For Each rel As DataRelation In row.Table.ChildRelations
                If rel.ChildTable.TableName = childTable Then Return row.GetChildRows(rel)
            Next
            Return New DataRow() {}
        End Function

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    ''' <summary>A template field: Source is parsed, its Value goes to Destination (XML: table DestinationIdentifier, row DestinationIndex).</summary>
    <Serializable>
    Public Class TemplateMapping
        Public Property Source As String = ""
        Public Property DestinationIdentifier As String = ""
        Public Property DestinationIndex As Integer
        Public Property Destination As String = ""
        Public Property SampleValue As String = ""
        ''' <summary>-1 when the template sets no numeric formatting.</summary>
        Public Property DecimalPlaces As Integer = -1
        Public Property CanDisable As Boolean
        Public Property CanUserOverride As Boolean
        Public Property Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            Source = CStr(FileTemplate.Field(row, "Source", ""))
            DestinationIdentifier = CStr(FileTemplate.Field(row, "DestinationIdentifier", ""))
            DestinationIndex = CInt(FileTemplate.Field(row, "DestinationIndex", 0))
            Destination = CStr(FileTemplate.Field(row, "Destination", ""))
            SampleValue = CStr(FileTemplate.Field(row, "SampleValue", ""))
            DecimalPlaces = CInt(FileTemplate.Field(row, "DecimalPlaces", -1))
            CanDisable = CBool(FileTemplate.Field(row, "CanDisable", False))
            CanUserOverride = CBool(FileTemplate.Field(row, "CanUserOverride", False))
            Value = SampleValue
        End Sub
    End Class

    ''' <summary>A child table drawn as a graph into the document (picture titled ImageTitle).</summary>
    <Serializable>
    Public Class ChildTableMapping
        Public Property ChildTable As String = ""
        Public Property ChildTableLinkField As String = ""
        Public Property CircuitIDTag As String = ""
        Public Property GraphOptionsFile As String = ""
        Public Property OverrideHeight As Integer
        Public Property OverrideWidth As Integer
        Public Property ImageTitle As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal row As DataRow)
            ChildTable = CStr(FileTemplate.Field(row, "ChildTable", ""))
            ChildTableLinkField = CStr(FileTemplate.Field(row, "ChildTableLinkField", ""))
            CircuitIDTag = CStr(FileTemplate.Field(row, "CircuitIDTag", ""))
            GraphOptionsFile = CStr(FileTemplate.Field(row, "GraphOptionsFile", ""))
            OverrideHeight = CInt(FileTemplate.Field(row, "OverrideHeight", 0))
            OverrideWidth = CInt(FileTemplate.Field(row, "OverrideWidth", 0))
            ImageTitle = CStr(FileTemplate.Field(row, "ImageTitle", ""))
        End Sub
    End Class

    ''' <summary>All file templates, looked up by name (Description); a missing name gives Nothing.</summary>
    <Serializable>
    Public Class FileTemplateCollection
        Inherits Collection(Of FileTemplate)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FileTemplate
            Get
                Return Me.FirstOrDefault(Function(t) String.Equals(t.Description, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

End Namespace
