' Stand-in for the maker's DataservHybridUI library (not available): the ternary expression (condition ? value : value) and the panel that edits one.
Namespace Global.DataservHybridUI

    ''' <summary>One part of a ternary expression: a statement (text) or a nested TernaryExpression.</summary>
    Public Class TernaryElement
        Public Property Content As Object = ""
        ''' <summary>The value the element had when last evaluated, for display while debugging.</summary>
        Public Property DebugValue As Object
        ''' <summary>True for the condition (element 1).</summary>
        Public Property IsElement1 As Boolean
    End Class

    ''' <summary>Element1 ? Element2 : Element3.</summary>
    Public Class TernaryExpression
        Public Property Element1 As New TernaryElement With {.IsElement1 = True}
        Public Property Element2 As New TernaryElement
        Public Property Element3 As New TernaryElement
    End Class

    ''' <summary>
    ''' Edits one TernaryExpression: a box per element and, for elements 2 and 3, a check box that
    ''' makes the element a nested expression. Changing it raises ElementTypeChanged with the element,
    ''' whose Content is then a new TernaryExpression (checked) or an empty statement (cleared).
    ''' </summary>
    Public Class TernaryExpressionPanel
        Inherits Panel

        Public Event ElementTypeChanged(sender As Object, e As TernaryElement)

        Private ReadOnly txtElement(2) As TextBox
        Private ReadOnly chkElement2 As New CheckBox With {.Text = "Expression", .Location = New Point(250, 58), .AutoSize = True}
        Private ReadOnly chkElement3 As New CheckBox With {.Text = "Expression", .Location = New Point(250, 98), .AutoSize = True}
        Private _expression As New TernaryExpression
        Private _loading As Boolean

        Public Sub New()
            Size = New Size(360, 140)
            BorderStyle = BorderStyle.FixedSingle
            Dim captions = {"If", "Then", "Else"}
            For i As Integer = 0 To 2
                Dim index As Integer = i
                Controls.Add(New Label With {.Text = captions(i), .Location = New Point(8, 20 + 40 * i), .AutoSize = True})
                txtElement(i) = New TextBox With {.Location = New Point(50, 16 + 40 * i), .Width = 190}
                AddHandler txtElement(i).TextChanged, Sub() ElementTextChanged(index)
                Controls.Add(txtElement(i))
            Next
            Controls.Add(chkElement2)
            Controls.Add(chkElement3)
            AddHandler chkElement2.CheckedChanged, Sub() ElementKindChanged(2, chkElement2.Checked)
            AddHandler chkElement3.CheckedChanged, Sub() ElementKindChanged(3, chkElement3.Checked)
            ShowExpression()
        End Sub

        Public Property TernaryExpression As TernaryExpression
            Get
                Return _expression
            End Get
            Set(value As TernaryExpression)
                _expression = If(value, New TernaryExpression)
                ShowExpression()
            End Set
        End Property

        Public Property Element2IsExpression As Boolean
            Get
                Return chkElement2.Checked
            End Get
            Set(value As Boolean)
                SetChecked(chkElement2, value)
            End Set
        End Property

        Public Property Element3IsExpression As Boolean
            Get
                Return chkElement3.Checked
            End Get
            Set(value As Boolean)
                SetChecked(chkElement3, value)
            End Set
        End Property

        ''' <summary>True for the outermost expression of a design.</summary>
        Public Property IsPrimary As Boolean

        ''' <summary>Where a parent's link attaches to this panel (left edge, at the condition).</summary>
        Public ReadOnly Property Element1LinkPoint As Point
            Get
                Return New Point(0, txtElement(0).Top + txtElement(0).Height \ 2)
            End Get
        End Property

        ''' <summary>Where a nested expression for element 2 attaches (right edge, at element 2).</summary>
        Public ReadOnly Property Element2LinkPoint As Point
            Get
                Return New Point(Width, txtElement(1).Top + txtElement(1).Height \ 2)
            End Get
        End Property

        Public ReadOnly Property Element3LinkPoint As Point
            Get
                Return New Point(Width, txtElement(2).Top + txtElement(2).Height \ 2)
            End Get
        End Property

        Private Function Element(number As Integer) As TernaryElement
            Select Case number
                Case 1 : Return _expression.Element1
                Case 2 : Return _expression.Element2
                Case Else : Return _expression.Element3
            End Select
        End Function

        Private Sub SetChecked(box As CheckBox, value As Boolean)
            _loading = True
            box.Checked = value
            _loading = False
            ShowExpression()
        End Sub

        Private Sub ShowExpression()
            _loading = True
            For i As Integer = 0 To 2
                Dim content = Element(i + 1)?.Content
                Dim nested As Boolean = TypeOf content Is TernaryExpression
                txtElement(i).Text = If(nested, "(expression)", If(content Is Nothing, "", content.ToString))
                txtElement(i).Enabled = Not nested
            Next
            _loading = False
        End Sub

        Private Sub ElementTextChanged(index As Integer)
            If _loading Then Return
            Dim target = Element(index + 1)
            If target IsNot Nothing AndAlso Not TypeOf target.Content Is TernaryExpression Then target.Content = txtElement(index).Text
        End Sub

        Private Sub ElementKindChanged(number As Integer, isExpression As Boolean)
            If _loading Then Return
            Dim target = Element(number)
            target.Content = If(isExpression, CObj(New TernaryExpression), "")
            RaiseEvent ElementTypeChanged(Me, target)
            ShowExpression()
        End Sub

    End Class

End Namespace
