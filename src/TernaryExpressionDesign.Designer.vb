<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TernaryExpressionDesign
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TernaryExpressionDesign))
        Dim TernaryExpression2 As BeltadorHybridUI.TernaryExpression = New BeltadorHybridUI.TernaryExpression()
        Dim TernaryElement6 As BeltadorHybridUI.TernaryElement = New BeltadorHybridUI.TernaryElement()
        Dim TernaryElement7 As BeltadorHybridUI.TernaryElement = New BeltadorHybridUI.TernaryElement()
        Dim TernaryElement8 As BeltadorHybridUI.TernaryElement = New BeltadorHybridUI.TernaryElement()
        Me.pnlPreview = New System.Windows.Forms.Panel()
        Me.BaseExpression = New BeltadorHybridUI.TernaryExpressionPanel()
        Me.pnlPreview.SuspendLayout
        Me.SuspendLayout
        '
        'pnlPreview
        '
        Me.pnlPreview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.pnlPreview.AutoScroll = true
        Me.pnlPreview.AutoScrollMargin = New System.Drawing.Size(20, 20)
        Me.pnlPreview.AutoScrollMinSize = New System.Drawing.Size(20, 20)
        Me.pnlPreview.Controls.Add(Me.BaseExpression)
        Me.pnlPreview.Location = New System.Drawing.Point(15, 12)
        Me.pnlPreview.Name = "pnlPreview"
        Me.pnlPreview.Size = New System.Drawing.Size(821, 392)
        Me.pnlPreview.TabIndex = 83
        '
        'TernaryExpressionPanel1
        '
        Me.BaseExpression.BackgroundImage = CType(resources.GetObject("TernaryExpressionPanel1.BackgroundImage"),System.Drawing.Image)
        Me.BaseExpression.Element2IsExpression = false
        Me.BaseExpression.Element3IsExpression = false
        Me.BaseExpression.IsPrimary = false
        Me.BaseExpression.Location = New System.Drawing.Point(219, 3)
        Me.BaseExpression.Name = "TernaryExpressionPanel1"
        Me.BaseExpression.Size = New System.Drawing.Size(360, 164)
        Me.BaseExpression.TabIndex = 4
        TernaryElement6.Content = "LITERAL::1=LITERAL::1"
        TernaryElement6.DebugValue = Nothing
        TernaryElement6.IsElement1 = true
        TernaryExpression2.Element1 = TernaryElement6
        TernaryElement7.Content = "LITERAL::TRUE"
        TernaryElement7.DebugValue = Nothing
        TernaryElement7.IsElement1 = false
        TernaryExpression2.Element2 = TernaryElement7
        TernaryElement8.Content = "LITERAL::FALSE"
        TernaryElement8.DebugValue = Nothing
        TernaryElement8.IsElement1 = false
        TernaryExpression2.Element3 = TernaryElement8
        Me.BaseExpression.TernaryExpression = TernaryExpression2
        '
        'TernaryExpressionDesign
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(869, 563)
        Me.Controls.Add(Me.pnlPreview)
        Me.Name = "TernaryExpressionDesign"
        Me.Text = "TernaryExpressionDesign"
        Me.pnlPreview.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents pnlPreview As System.Windows.Forms.Panel
    Friend WithEvents BaseExpression As BeltadorHybridUI.TernaryExpressionPanel
End Class
