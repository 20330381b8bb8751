' Stand-in for the maker's DataservData library (not available): table annotations.
' A TableAnnotation is an ANNOTATION entry of the table annotations file: rows of a source table
' get one more column (Display) taken from AnnotationField of the newest matching row of an
' annotation table (see modDataAccess.GetAssociatedDataFromTable).
Namespace Global.DataservData

    <Serializable>
    Public Class TableAnnotation
        Public Property Name As String = ""
        Public Property Display As String = ""
        Public Property SourceTable As String = ""
        Public Property SourceLookupField As String = ""
        Public Property AnnotationTable As String = ""
        Public Property AnnotationField As String = ""
        Public Property AnnotationLookupField As String = ""
        Public Property AnnotationSortField As String = ""
        Public Property AnnotationNameField As String = ""

        Public Sub New(dr As DataRow)
            Name = Table.Text(dr, "Name")
            Display = Table.Text(dr, "Display")
            SourceTable = Table.Text(dr, "SourceTable")
            SourceLookupField = Table.Text(dr, "SourceLookupField")
            AnnotationTable = Table.Text(dr, "AnnotationTable")
            AnnotationField = Table.Text(dr, "AnnotationField")
            AnnotationLookupField = Table.Text(dr, "AnnotationLookupField")
            AnnotationSortField = Table.Text(dr, "AnnotationSortField")
            AnnotationNameField = Table.Text(dr, "AnnotationNameField")
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    <Serializable>
    Public Class TableAnnotationCollection
        Inherits List(Of TableAnnotation)

        ''' <summary>The annotation with this name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(sName As String) As TableAnnotation
            Get
                Return Me.FirstOrDefault(Function(a) String.Equals(a.Name, sName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>The annotations of a source table in list order, or Nothing when it has none.</summary>
        Public Function GetBySourceTable(sSourceTable As String) As List(Of TableAnnotation)
            Dim found As List(Of TableAnnotation) = Me.Where(Function(a) String.Equals(a.SourceTable, sSourceTable, StringComparison.OrdinalIgnoreCase)).ToList
            If found.Count = 0 Then Return Nothing
            Return found
        End Function
    End Class

End Namespace
