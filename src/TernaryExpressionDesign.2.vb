' Builds a tree of TernaryExpressionPanel controls in pnlPreview. Each panel's name encodes its
' path from the root, for example "X", then "X_Element2", then "X_Element2_Element3". When an
' element of any panel changes type, the handler deletes that element's panel subtree by name
' prefix. If the new content is an expression, it creates a child panel wired to the same handler.
' It then re-positions the whole tree from BaseExpression, so child panels sit on their parent's
' link points.
Imports BeltadorHybridUI

Public Class TernaryExpressionDesign

    Private Sub HandleElementTypeChanged(ByVal sender As Object, ByVal e As TernaryElement) Handles BaseExpression.ElementTypeChanged
        ' Any element that is not Element2 is handled as Element3.
        If e Is DirectCast(sender, TernaryExpressionPanel).TernaryExpression.Element2 Then
            RemovePanels(DirectCast(sender, TernaryExpressionPanel).Name & "_Element2")
            If TypeOf e.Content Is TernaryExpression Then
                Dim pnl As New TernaryExpressionPanel()
                pnl.Name = DirectCast(sender, TernaryExpressionPanel).Name & "_Element2"
                AddHandler pnl.ElementTypeChanged, New TernaryExpressionPanel.ElementTypeChangedEventHandler(AddressOf HandleElementTypeChanged)
                ' Replacing the element's content with the new panel's expression lets later edits
                ' in the child panel reach the parent's model.
                e.Content = pnl.TernaryExpression
                pnlPreview.Controls.Add(pnl)

                pnl.BringToFront()
            Else

            End If
        Else
            RemovePanels(DirectCast(sender, TernaryExpressionPanel).Name & "_Element3")
            If TypeOf e.Content Is TernaryExpression Then
                Dim pnl As New TernaryExpressionPanel()
                pnl.Name = DirectCast(sender, TernaryExpressionPanel).Name & "_Element3"
                AddHandler pnl.ElementTypeChanged, New TernaryExpressionPanel.ElementTypeChangedEventHandler(AddressOf HandleElementTypeChanged)
                e.Content = pnl.TernaryExpression
                pnlPreview.Controls.Add(pnl)

                pnl.BringToFront()
            Else

            End If

        End If

        ' Layout always restarts at the root, because a subtree removed or added here can move
        ' panels anywhere below it.
        AlignPanels(BaseExpression)

    End Sub

    Private Sub AlignPanels(ByVal pnl As TernaryExpressionPanel)

        If pnl.Element2IsExpression Then
            ' The lookup by name depends on the naming scheme set in HandleElementTypeChanged.
            ' Recursion then places grandchildren relative to the child's new location.
            Dim element2Expr As TernaryExpressionPanel = pnlPreview.Controls.Item(pnl.Name & "_Element2")

            element2Expr.Location = GetAttachmentPoint(pnl, element2Expr, 2)

            AlignPanels(element2Expr)

        End If

        If pnl.Element3IsExpression Then
            Dim element3Expr As TernaryExpressionPanel = pnlPreview.Controls.Item(pnl.Name & "_Element3")

            element3Expr.Location = GetAttachmentPoint(pnl, element3Expr, 3)

            AlignPanels(element3Expr)

        End If

    End Sub

    ''' <summary>
    ''' The result puts the child's Element1 link point on the parent's chosen link point. For
    ''' example, a parent at (100,50) with link (80,20) and a child with Element1 at (0,10) gives
    ''' (180,60).
    ''' </summary>
    Private Function GetAttachmentPoint(ByVal parentPanel As TernaryExpressionPanel, ByVal childPanel As TernaryExpressionPanel, ByVal iElement As Integer)

        'find the parent element location
        Dim parentLocation As Point

        If iElement = 2 Then
            parentLocation = parentPanel.Element2LinkPoint
        Else
            parentLocation = parentPanel.Element3LinkPoint
        End If

        'map to canvas mouse coordinates
        parentLocation.X += parentPanel.Location.X
        parentLocation.Y += parentPanel.Location.Y

        'find the element1 location
        Dim element1Location As Point
        element1Location = childPanel.Element1LinkPoint

        parentLocation.X -= element1Location.X
        parentLocation.Y -= element1Location.Y

        Return parentLocation

    End Function

    Private Sub RemovePanels(name As String)
        ' Going backward keeps indices valid while controls are removed. Matching name & "_"
        ' removes the panel and all of its descendants, but not a sibling whose name only shares
        ' the same start.
        For i = pnlPreview.Controls.Count - 1 To 0 Step -1
            Dim ctl = pnlPreview.Controls(i)
            If ctl.Name = name OrElse ctl.Name.StartsWith(name & "_") Then
                pnlPreview.Controls.Remove(ctl)
                ctl.Dispose()
            End If
        Next
    End Sub
End Class
