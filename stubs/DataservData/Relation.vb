' Stand-in for the maker's DataservData library (not available): table relations.
' A Relation is a TableRelation entry of TableRelation.xml: a parent table, a child table and the
' field pairs (ParentField, ChildField) that join them.
Namespace Global.DataservData

    <Serializable>
    Public Class Relation
        Public Property ParentTable As String = ""
        Public Property ChildTable As String = ""
        Public Property RelationFields As New List(Of RelationField)

        ''' <summary>Builds the relation from a TableRelation row; its Field rows are the nested
        ''' rows of the same DataSet.</summary>
        Public Sub New(dr As DataRow)
            ParentTable = Table.Text(dr, "ParentTable")
            ChildTable = Table.Text(dr, "ChildTable")
            For Each rel As DataRelation In dr.Table.ChildRelations
                For Each drField As DataRow In dr.GetChildRows(rel)
                    If drField.Table.Columns.Contains("ParentField") Then
                        RelationFields.Add(New RelationField(Table.Text(drField, "ParentField"), Table.Text(drField, "ChildField")))
                    End If
                Next
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return ParentTable & " -> " & ChildTable
        End Function
    End Class

    <Serializable>
    Public Class RelationField
        Public Property ParentField As String
        Public Property ChildField As String

        Public Sub New(sParentField As String, sChildField As String)
            ParentField = sParentField
            ChildField = sChildField
        End Sub
    End Class

    <Serializable>
    Public Class RelationCollection
        Inherits List(Of Relation)
    End Class

End Namespace
