<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ISO_15765_TestForm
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
        Me.SendBtn = New System.Windows.Forms.Button()
        Me.label4 = New System.Windows.Forms.Label()
        Me.DPAMessageTXLabel = New System.Windows.Forms.Label()
        Me.label3 = New System.Windows.Forms.Label()
        Me.DPAStatusLabel = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.lvCommand = New System.Windows.Forms.ListView()
        Me.columnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.columnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.PLCAckLabel = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PLCMessageLabel = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ErrorLabel = New System.Windows.Forms.Label()
        Me.OpenBtn = New System.Windows.Forms.Button()
        Me.LoginBtn = New System.Windows.Forms.Button()
        Me.btnSession = New System.Windows.Forms.Button()
        Me.RawSendBtn = New System.Windows.Forms.Button()
        Me.DPAMessageRXLabel = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmdPurgeCycle = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'SendBtn
        '
        Me.SendBtn.Location = New System.Drawing.Point(216, 431)
        Me.SendBtn.Name = "SendBtn"
        Me.SendBtn.Size = New System.Drawing.Size(75, 23)
        Me.SendBtn.TabIndex = 13
        Me.SendBtn.Text = "Send"
        Me.SendBtn.UseVisualStyleBackColor = True
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(12, 173)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(96, 13)
        Me.label4.TabIndex = 12
        Me.label4.Text = "Stored Commands:"
        '
        'DPAMessageTXLabel
        '
        Me.DPAMessageTXLabel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DPAMessageTXLabel.Location = New System.Drawing.Point(32, 54)
        Me.DPAMessageTXLabel.Name = "DPAMessageTXLabel"
        Me.DPAMessageTXLabel.Size = New System.Drawing.Size(170, 45)
        Me.DPAMessageTXLabel.TabIndex = 11
        Me.DPAMessageTXLabel.Text = "No Message"
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(12, 41)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(22, 13)
        Me.label3.TabIndex = 10
        Me.label3.Text = "Tx:"
        '
        'DPAStatusLabel
        '
        Me.DPAStatusLabel.AutoSize = True
        Me.DPAStatusLabel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DPAStatusLabel.Location = New System.Drawing.Point(32, 22)
        Me.DPAStatusLabel.Name = "DPAStatusLabel"
        Me.DPAStatusLabel.Size = New System.Drawing.Size(129, 19)
        Me.DPAStatusLabel.TabIndex = 9
        Me.DPAStatusLabel.Text = "Not Connected"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(12, 9)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(40, 13)
        Me.label1.TabIndex = 8
        Me.label1.Text = "Status:"
        '
        'lvCommand
        '
        Me.lvCommand.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.columnHeader1, Me.columnHeader2})
        Me.lvCommand.FullRowSelect = True
        Me.lvCommand.HideSelection = False
        Me.lvCommand.Location = New System.Drawing.Point(15, 192)
        Me.lvCommand.MultiSelect = False
        Me.lvCommand.Name = "lvCommand"
        Me.lvCommand.Size = New System.Drawing.Size(277, 235)
        Me.lvCommand.TabIndex = 7
        Me.lvCommand.UseCompatibleStateImageBehavior = False
        Me.lvCommand.View = System.Windows.Forms.View.Details
        '
        'columnHeader1
        '
        Me.columnHeader1.Text = "Index"
        Me.columnHeader1.Width = 39
        '
        'columnHeader2
        '
        Me.columnHeader2.Text = "Command Bytes"
        Me.columnHeader2.Width = 234
        '
        'PLCAckLabel
        '
        Me.PLCAckLabel.AutoSize = True
        Me.PLCAckLabel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PLCAckLabel.Location = New System.Drawing.Point(32, 500)
        Me.PLCAckLabel.Name = "PLCAckLabel"
        Me.PLCAckLabel.Size = New System.Drawing.Size(97, 19)
        Me.PLCAckLabel.TabIndex = 17
        Me.PLCAckLabel.Text = "-unknown-"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 487)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(82, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "PLC Ack Value:"
        '
        'PLCMessageLabel
        '
        Me.PLCMessageLabel.AutoSize = True
        Me.PLCMessageLabel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PLCMessageLabel.Location = New System.Drawing.Point(32, 468)
        Me.PLCMessageLabel.Name = "PLCMessageLabel"
        Me.PLCMessageLabel.Size = New System.Drawing.Size(97, 19)
        Me.PLCMessageLabel.TabIndex = 15
        Me.PLCMessageLabel.Text = "-unknown-"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 455)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(86, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "PLC Message #:"
        '
        'ErrorLabel
        '
        Me.ErrorLabel.AutoSize = True
        Me.ErrorLabel.BackColor = System.Drawing.Color.Red
        Me.ErrorLabel.ForeColor = System.Drawing.Color.Yellow
        Me.ErrorLabel.Location = New System.Drawing.Point(12, 431)
        Me.ErrorLabel.Name = "ErrorLabel"
        Me.ErrorLabel.Size = New System.Drawing.Size(40, 13)
        Me.ErrorLabel.TabIndex = 18
        Me.ErrorLabel.Text = "Status:"
        '
        'OpenBtn
        '
        Me.OpenBtn.Location = New System.Drawing.Point(208, 22)
        Me.OpenBtn.Name = "OpenBtn"
        Me.OpenBtn.Size = New System.Drawing.Size(83, 23)
        Me.OpenBtn.TabIndex = 19
        Me.OpenBtn.Text = "Open"
        Me.OpenBtn.UseVisualStyleBackColor = True
        '
        'LoginBtn
        '
        Me.LoginBtn.Location = New System.Drawing.Point(209, 80)
        Me.LoginBtn.Name = "LoginBtn"
        Me.LoginBtn.Size = New System.Drawing.Size(83, 23)
        Me.LoginBtn.TabIndex = 20
        Me.LoginBtn.Text = "Login"
        Me.LoginBtn.UseVisualStyleBackColor = True
        '
        'btnSession
        '
        Me.btnSession.Location = New System.Drawing.Point(209, 51)
        Me.btnSession.Name = "btnSession"
        Me.btnSession.Size = New System.Drawing.Size(83, 23)
        Me.btnSession.TabIndex = 21
        Me.btnSession.Text = "Start Session"
        Me.btnSession.UseVisualStyleBackColor = True
        '
        'RawSendBtn
        '
        Me.RawSendBtn.Location = New System.Drawing.Point(216, 460)
        Me.RawSendBtn.Name = "RawSendBtn"
        Me.RawSendBtn.Size = New System.Drawing.Size(75, 23)
        Me.RawSendBtn.TabIndex = 22
        Me.RawSendBtn.Text = "Send Raw"
        Me.RawSendBtn.UseVisualStyleBackColor = True
        '
        'DPAMessageRXLabel
        '
        Me.DPAMessageRXLabel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DPAMessageRXLabel.Location = New System.Drawing.Point(32, 113)
        Me.DPAMessageRXLabel.Name = "DPAMessageRXLabel"
        Me.DPAMessageRXLabel.Size = New System.Drawing.Size(170, 45)
        Me.DPAMessageRXLabel.TabIndex = 24
        Me.DPAMessageRXLabel.Text = "No Message"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 100)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(23, 13)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "Rx:"
        '
        'cmdPurgeCycle
        '
        Me.cmdPurgeCycle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPurgeCycle.Location = New System.Drawing.Point(208, 113)
        Me.cmdPurgeCycle.Name = "cmdPurgeCycle"
        Me.cmdPurgeCycle.Size = New System.Drawing.Size(83, 73)
        Me.cmdPurgeCycle.TabIndex = 25
        Me.cmdPurgeCycle.Text = "Perform Purge Cycle"
        Me.cmdPurgeCycle.UseVisualStyleBackColor = True
        '
        'ISO_15765_TestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(303, 528)
        Me.Controls.Add(Me.cmdPurgeCycle)
        Me.Controls.Add(Me.DPAMessageRXLabel)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.RawSendBtn)
        Me.Controls.Add(Me.btnSession)
        Me.Controls.Add(Me.LoginBtn)
        Me.Controls.Add(Me.OpenBtn)
        Me.Controls.Add(Me.ErrorLabel)
        Me.Controls.Add(Me.PLCAckLabel)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.PLCMessageLabel)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.SendBtn)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.DPAMessageTXLabel)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.DPAStatusLabel)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.lvCommand)
        Me.Name = "ISO_15765_TestForm"
        Me.Text = "ISO_15765_TestForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents SendBtn As Button

    Private WithEvents label4 As Label

    Private WithEvents DPAMessageTXLabel As Label

    Private WithEvents label3 As Label

    Private WithEvents DPAStatusLabel As Label

    Private WithEvents label1 As Label

    Private WithEvents lvCommand As ListView

    Private WithEvents columnHeader1 As ColumnHeader

    Private WithEvents columnHeader2 As ColumnHeader

    Private WithEvents PLCAckLabel As Label

    Private WithEvents Label5 As Label

    Private WithEvents PLCMessageLabel As Label

    Private WithEvents Label7 As Label

    Private WithEvents ErrorLabel As Label

    Friend WithEvents OpenBtn As Button

    Friend WithEvents LoginBtn As Button

    Friend WithEvents btnSession As Button

    Private WithEvents RawSendBtn As Button

    Private WithEvents DPAMessageRXLabel As Label

    Private WithEvents Label6 As Label

    Friend WithEvents cmdPurgeCycle As Button
End Class
