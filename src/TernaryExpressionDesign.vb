''' <summary>
''' Builds an on-screen tree of nested ternary-expression panels inside a preview panel. When
''' element 2 or 3 of a panel changes type, the panels under that slot are removed and, if the new
''' content is an expression, a new child panel is created, wired to the same handler and named
''' parent name plus "_Element2" or "_Element3". That naming lets RemovePanels find whole subtrees
''' by prefix and lets AlignPanels look up children by name. After every change the tree is laid out
''' again, starting from BaseExpression.
''' </summary>
Public Class TernaryExpressionDesign
    Private Sub HandleElementTypeChanged(sender As Object, e As BeltadorHybridUI.TernaryElement) Handles BaseExpression.ElementTypeChanged
        Dim expressionChanged = CType(sender, BeltadorHybridUI.TernaryExpressionPanel)

        ' Any element other than Element2 is handled as Element3.
        If e Is expressionChanged.TernaryExpression.Element2 Then
            RemovePanels(expressionChanged.Name & "_Element2")
            If TypeOf (e.Content) Is BeltadorHybridUI.TernaryExpression Then
                Dim pnl = New BeltadorHybridUI.TernaryExpressionPanel()

                pnl.Name = expressionChanged.Name & "_Element2"

                AddHandler pnl.ElementTypeChanged, AddressOf HandleElementTypeChanged
                ' The element's content becomes the new panel's expression object, so editing the
                ' panel edits the expression in the tree.
                e.Content = pnl.TernaryExpression

                pnlPreview.Controls.Add(pnl)
                pnl.BringToFront()
            Else
            End If
        Else
            RemovePanels(expressionChanged.Name & "_Element3")
            If TypeOf (e.Content) Is BeltadorHybridUI.TernaryExpression Then
                Dim pnl = New BeltadorHybridUI.TernaryExpressionPanel()

                pnl.Name = expressionChanged.Name & "_Element3"

                AddHandler pnl.ElementTypeChanged, AddressOf HandleElementTypeChanged
                e.Content = pnl.TernaryExpression

                pnlPreview.Controls.Add(pnl)
                pnl.BringToFront()
            Else
            End If
        End If

        ' Layout always restarts at the root, because removing or adding a subtree can change
        ' where other children belong.
        AlignPanels(BaseExpression)
    End Sub

    Private Sub AlignPanels(pnl As BeltadorHybridUI.TernaryExpressionPanel)
        If pnl.Element2IsExpression Then
            Dim ep = CType(Me.pnlPreview.Controls(pnl.Name & "_Element2"), BeltadorHybridUI.TernaryExpressionPanel)
            ep.Location = GetAttachmentPoint(pnl, ep, 2)
            AlignPanels(ep)
        End If

        If pnl.Element3IsExpression Then
            Dim ep = CType(Me.pnlPreview.Controls(pnl.Name & "_Element3"), BeltadorHybridUI.TernaryExpressionPanel)
            ep.Location = GetAttachmentPoint(pnl, ep, 3)
            AlignPanels(ep)
        End If
    End Sub

    Private Function GetAttachmentPoint(parentPanel As BeltadorHybridUI.TernaryExpressionPanel, childPanel As BeltadorHybridUI.TernaryExpressionPanel, iElement As Integer)
        'The link should occur exactly Element1LinkLocation off from the base of the parent.
        Dim elementLocation = If(iElement = 2, parentPanel.Element2LinkPoint, parentPanel.Element3LinkPoint)

        elementLocation.X += parentPanel.Location.X
        elementLocation.Y += parentPanel.Location.Y

        ' The child is shifted so its own Element1 link point lands on the parent's link point: a
        ' parent at (100,50) with link (40,80) and a child link of (10,5) gives (130,125).
        elementLocation.X -= childPanel.Element1LinkPoint.X
        elementLocation.Y -= childPanel.Element1LinkPoint.Y

        Return elementLocation
    End Function

    Private Sub RemovePanels(name As String)
        ' The loop runs backwards so that removing a control does not shift the indexes still to
        ' be visited.
        For i = pnlPreview.Controls.Count - 1 To 0 Step -1
            Dim ctl = pnlPreview.Controls(i)
            ' The "_" suffix matches descendants such as "X_Element2_Element3" but not unrelated
            ' names that merely begin with the same text.
            If ctl.Name = name OrElse ctl.Name.StartsWith(name & "_") Then
                pnlPreview.Controls.Remove(ctl)
                ctl.Dispose()
            End If
        Next
    End Sub
End Class
