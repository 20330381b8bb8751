<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FendenoOracleTests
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
        Me.Button1 = New Button
        Me.Label1 = New Label
        Me.txtOperator = New TextBox
        Me.lblResult = New Label
        Me.cmdTestOutputData = New Button
        Me.Label2 = New Label
        Me.lblInsertResult = New Label
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New Point(12, 56)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New Size(89, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Get Security"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New Point(12, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New Size(101, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Operator Login Test"
        '
        'txtOperator
        '
        Me.txtOperator.Location = New Point(12, 30)
        Me.txtOperator.Name = "txtOperator"
        Me.txtOperator.Size = New Size(259, 20)
        Me.txtOperator.TabIndex = 2
        '
        'lblResult
        '
        Me.lblResult.BackColor = SystemColors.ActiveCaptionText
        Me.lblResult.ForeColor = SystemColors.ButtonHighlight
        Me.lblResult.Location = New Point(107, 56)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New Size(100, 23)
        Me.lblResult.TabIndex = 3
        '
        'cmdTestOutputData
        '
        Me.cmdTestOutputData.Location = New Point(12, 123)
        Me.cmdTestOutputData.Name = "cmdTestOutputData"
        Me.cmdTestOutputData.Size = New Size(89, 23)
        Me.cmdTestOutputData.TabIndex = 4
        Me.cmdTestOutputData.Text = "Insert Record"
        Me.cmdTestOutputData.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New Point(12, 107)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New Size(89, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Output Data Test"
        '
        'lblInsertResult
        '
        Me.lblInsertResult.BackColor = SystemColors.ActiveCaptionText
        Me.lblInsertResult.ForeColor = SystemColors.ButtonHighlight
        Me.lblInsertResult.Location = New Point(107, 123)
        Me.lblInsertResult.Name = "lblInsertResult"
        Me.lblInsertResult.Size = New Size(590, 280)
        Me.lblInsertResult.TabIndex = 5
        '
        'FendenoOracleTests
        '
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(742, 460)
        Me.Controls.Add(Me.lblInsertResult)
        Me.Controls.Add(Me.cmdTestOutputData)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.txtOperator)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Name = "FendenoOracleTests"
        Me.Text = "FendenoOracleTests"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
