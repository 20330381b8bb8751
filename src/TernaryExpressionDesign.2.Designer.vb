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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TernaryExpressionDesign))
        Dim TernaryExpression1 As BeltadorHybridUI.TernaryExpression = New BeltadorHybridUI.TernaryExpression()
        Dim TernaryElement1 As BeltadorHybridUI.TernaryElement = New BeltadorHybridUI.TernaryElement()
        Dim TernaryElement2 As BeltadorHybridUI.TernaryElement = New BeltadorHybridUI.TernaryElement()
        Dim TernaryElement3 As BeltadorHybridUI.TernaryElement = New BeltadorHybridUI.TernaryElement()
        Me.pnlPreview = New System.Windows.Forms.Panel()
        Me.BaseExpression = New BeltadorHybridUI.TernaryExpressionPanel()
        Me.pnlPreview.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlPreview
        '
        Me.pnlPreview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlPreview.AutoScroll = True
        Me.pnlPreview.AutoScrollMargin = New System.Drawing.Size(20, 20)
        Me.pnlPreview.AutoScrollMinSize = New System.Drawing.Size(20, 20)
        Me.pnlPreview.Controls.Add(Me.BaseExpression)
        Me.pnlPreview.Location = New System.Drawing.Point(15, 12)
        Me.pnlPreview.Name = "pnlPreview"
        Me.pnlPreview.Size = New System.Drawing.Size(821, 392)
        Me.pnlPreview.TabIndex = 83
        '
        'BaseExpression
        '
        Me.BaseExpression.BackgroundImage = CType(resources.GetObject("TernaryExpressionPanel1.BackgroundImage"), System.Drawing.Image)
        Me.BaseExpression.Element2IsExpression = False
        Me.BaseExpression.Element3IsExpression = False
        Me.BaseExpression.IsPrimary = False
        Me.BaseExpression.Location = New System.Drawing.Point(219, 3)
        Me.BaseExpression.Name = "TernaryExpressionPanel1"
        Me.BaseExpression.Size = New System.Drawing.Size(360, 164)
        Me.BaseExpression.TabIndex = 4
        TernaryElement1.Content = "LITERAL::1=LITERAL::1"
        TernaryElement1.DebugValue = Nothing
        TernaryElement1.IsElement1 = True
        TernaryExpression1.Element1 = TernaryElement1
        TernaryElement2.Content = "LITERAL::TRUE"
        TernaryElement2.DebugValue = Nothing
        TernaryElement2.IsElement1 = False
        TernaryExpression1.Element2 = TernaryElement2
        TernaryElement3.Content = "LITERAL::FALSE"
        TernaryElement3.DebugValue = Nothing
        TernaryElement3.IsElement1 = False
        TernaryExpression1.Element3 = TernaryElement3
        Me.BaseExpression.TernaryExpression = TernaryExpression1
        '
        'TernaryExpressionDesign
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(869, 563)
        Me.Controls.Add(Me.pnlPreview)
        Me.Name = "TernaryExpressionDesign"
        Me.Text = "TernaryExpressionDesign"
        Me.pnlPreview.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
