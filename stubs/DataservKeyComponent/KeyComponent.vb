' Stand-in for the maker's DataservKeyComponent library (not available): key-component models from KeyComponent.xml.

Namespace Global.DataservKeyComponent

    ''' <summary>
    ''' One MODEL row of KeyComponent.xml: the components a model built to a recipe must carry. Each
    ''' KEYCOMPONENT child row becomes a KeyComponent (a name may appear more than once, one per
    ''' part scanned for it), with its VALIDVALUE part numbers.
    ''' </summary>
    <Serializable()>
    Public Class KeyComponentModel
        Public Property Recipe As String
        Public Property ModelNumber As String
        Public Property KeyComponents As New List(Of KeyComponent)

        Public Sub New(modelRow As DataRow)
            Recipe = If(modelRow.IsNull("RECIPE"), "", CStr(modelRow("RECIPE")))
            ModelNumber = If(modelRow.IsNull("MODELNUMBER"), "", CStr(modelRow("MODELNUMBER")))
            For Each componentRow As DataRow In ChildRows(modelRow, "KEYCOMPONENT")
                KeyComponents.Add(New KeyComponent(componentRow))
            Next
        End Sub

        Friend Shared Function ChildRows(parent As DataRow, childTable As String) As DataRow()
            For Each relation As DataRelation In parent.Table.ChildRelations
                If relation.ChildTable.TableName = childTable Then Return parent.GetChildRows(relation)
            Next
            Return New DataRow() {}
        End Function

        Public Overrides Function ToString() As String
            Return Recipe & " / " & ModelNumber
        End Function
    End Class

    ''' <summary>A component to scan, with the part numbers accepted for it (none listed = any value).</summary>
    <Serializable()>
    Public Class KeyComponent
        Public Property Name As String
        Public Property ValidValues As New List(Of String)

        Public Sub New(componentRow As DataRow)
            Name = If(componentRow.IsNull("NAME"), "", CStr(componentRow("NAME")))
            For Each valueRow As DataRow In KeyComponentModel.ChildRows(componentRow, "VALIDVALUE")
                If Not valueRow.IsNull("PARTNUMBER") Then ValidValues.Add(CStr(valueRow("PARTNUMBER")).Trim())
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
