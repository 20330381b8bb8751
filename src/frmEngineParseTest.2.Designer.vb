<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEngineParseTest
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
        Me.ParseTestButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ParseTestResultTB = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ParseTestStatementTB = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ParseTestButton
        '
        Me.ParseTestButton.Location = New System.Drawing.Point(282, 166)
        Me.ParseTestButton.Name = "ParseTestButton"
        Me.ParseTestButton.Size = New System.Drawing.Size(75, 23)
        Me.ParseTestButton.TabIndex = 9
        Me.ParseTestButton.Text = "Test"
        Me.ParseTestButton.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(364, 67)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Parse Result:"
        '
        'ParseTestResultTB
        '
        Me.ParseTestResultTB.Location = New System.Drawing.Point(367, 83)
        Me.ParseTestResultTB.Name = "ParseTestResultTB"
        Me.ParseTestResultTB.Size = New System.Drawing.Size(221, 20)
        Me.ParseTestResultTB.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Parse Statement:"
        '
        'ParseTestStatementTB
        '
        Me.ParseTestStatementTB.Location = New System.Drawing.Point(11, 28)
        Me.ParseTestStatementTB.Multiline = True
        Me.ParseTestStatementTB.Name = "ParseTestStatementTB"
        Me.ParseTestStatementTB.Size = New System.Drawing.Size(347, 131)
        Me.ParseTestStatementTB.TabIndex = 5
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(513, 166)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(125, 23)
        Me.Button1.TabIndex = 10
        Me.Button1.Text = "Expression Designer"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmEngineParseTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(650, 201)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ParseTestButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ParseTestResultTB)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ParseTestStatementTB)
        Me.Name = "frmEngineParseTest"
        Me.Text = "frmEngineParseTest"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
