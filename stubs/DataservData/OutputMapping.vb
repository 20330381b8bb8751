' Stand-in for the maker's DataservData library (not available): output mappings.
' An OutputMapping (an OUTPUTMAPPING entry of OutputMapping.xml) names a destination table and,
' per Mapping row, the parse statement (Source) whose value goes into a destination field.
Namespace Global.DataservData

    <Serializable>
    Public Class OutputMapping
        Public Property Name As String = ""
        Public Property DestinationTable As Table
        Public Property FieldMappings As New List(Of FieldMapping)

        ''' <summary>Builds the mapping for a destination table from its Mapping rows (columns
        ''' Source and Destination, the destination being a field name of the table; a name the
        ''' table does not have leaves that mapping's Destination empty).</summary>
        Public Sub New(oDestinationTable As Table, sName As String, drMappings() As DataRow)
            DestinationTable = oDestinationTable
            Name = If(sName, "")
            If drMappings IsNot Nothing Then
                For Each dr As DataRow In drMappings
                    Dim destination As Field = Nothing
                    If oDestinationTable IsNot Nothing Then destination = oDestinationTable.Fields(Table.Text(dr, "Destination"))
                    FieldMappings.Add(New FieldMapping(Table.Text(dr, "Source"), destination))
                Next
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>One source parse statement and the field that receives its value.</summary>
    <Serializable>
    Public Class FieldMapping
        Public Property Source As String = ""
        Public Property Destination As Field

        Public Sub New(sSource As String, oDestination As Field)
            Source = If(sSource, "")
            Destination = oDestination
        End Sub

        Public Overrides Function ToString() As String
            Return Source & " -> " & If(Destination Is Nothing, "?", Destination.Name)
        End Function
    End Class

End Namespace
