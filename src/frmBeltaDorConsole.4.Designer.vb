<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBeltaDorConsole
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
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBeltaDorConsole))
        Me.tmrUpdateStatusBar = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuUpdateDS = New BeltadorComponents.MenuButton()
        Me.mnuExitApplication = New BeltadorComponents.MenuButton()
        Me.lblEquipIP = New BeltadorComponents.ThemedLabel()
        Me.BeltadorLogo = New System.Windows.Forms.PictureBox()
        Me.lblApplicationInfo = New BeltadorComponents.ThemedLabel()
        Me.lblManagementInfo = New BeltadorComponents.ThemedLabel()
        Me.SelectUpdateFile = New System.Windows.Forms.OpenFileDialog()
        Me.btnStartUpdateProcess = New BeltadorComponents.MenuButton()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.BeltadorLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tmrUpdateStatusBar
        '
        Me.tmrUpdateStatusBar.Interval = 500
        '
        'MenuStrip1
        '
        Me.MenuStrip1.AutoSize = False
        Me.MenuStrip1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUpdateDS, Me.mnuExitApplication})
        Me.MenuStrip1.Location = New System.Drawing.Point(1007, -2)
        Me.MenuStrip1.Margin = New System.Windows.Forms.Padding(0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(289, 122)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuUpdateDS
        '
        Me.mnuUpdateDS.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.mnuUpdateDS.CheckedColor = System.Drawing.Color.FromArgb(CType(CType(102, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.mnuUpdateDS.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.mnuUpdateDS.Image = Global.AlveZa.My.Resources.Resources.Update
        Me.mnuUpdateDS.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuUpdateDS.Margin = New System.Windows.Forms.Padding(1, 1, 0, 1)
        Me.mnuUpdateDS.MouseOverColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.mnuUpdateDS.MouseOverForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.mnuUpdateDS.Name = "mnuUpdateDS"
        Me.mnuUpdateDS.Size = New System.Drawing.Size(220, 120)
        Me.mnuUpdateDS.ToolTip = ""
        '
        'mnuExitApplication
        '
        Me.mnuExitApplication.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.mnuExitApplication.CheckedColor = System.Drawing.Color.FromArgb(CType(CType(102, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.mnuExitApplication.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.mnuExitApplication.Image = Global.AlveZa.My.Resources.Resources.Cancel_2x
        Me.mnuExitApplication.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuExitApplication.Margin = New System.Windows.Forms.Padding(0)
        Me.mnuExitApplication.MouseOverColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.mnuExitApplication.MouseOverForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.mnuExitApplication.Name = "mnuExitApplication"
        Me.mnuExitApplication.Size = New System.Drawing.Size(66, 120)
        Me.mnuExitApplication.ToolTip = ""
        '
        'lblEquipIP
        '
        Me.lblEquipIP.AutoSize = True
        Me.lblEquipIP.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.lblEquipIP.Font = New System.Drawing.Font("Angsana New", 15.0!)
        Me.lblEquipIP.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblEquipIP.Location = New System.Drawing.Point(129, 135)
        Me.lblEquipIP.Name = "lblEquipIP"
        Me.lblEquipIP.Size = New System.Drawing.Size(0, 20)
        Me.lblEquipIP.TabIndex = 66
        '
        'BeltadorLogo
        '
        Me.BeltadorLogo.Image = Global.AlveZa.My.Resources.Resources.Beltador_FullLogo_RGB
        Me.BeltadorLogo.Location = New System.Drawing.Point(8, 120)
        Me.BeltadorLogo.Name = "BeltadorLogo"
        Me.BeltadorLogo.Size = New System.Drawing.Size(101, 25)
        Me.BeltadorLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BeltadorLogo.TabIndex = 65
        Me.BeltadorLogo.TabStop = False
        '
        'lblApplicationInfo
        '
        Me.lblApplicationInfo.AutoSize = True
        Me.lblApplicationInfo.Font = New System.Drawing.Font("Arial", 20.0!, System.Drawing.FontStyle.Bold)
        Me.lblApplicationInfo.Location = New System.Drawing.Point(2, 22)
        Me.lblApplicationInfo.Name = "lblApplicationInfo"
        Me.lblApplicationInfo.Size = New System.Drawing.Size(227, 41)
        Me.lblApplicationInfo.TabIndex = 63
        Me.lblApplicationInfo.Text = "Management Console"
        '
        'lblManagementInfo
        '
        Me.lblManagementInfo.AutoSize = True
        Me.lblManagementInfo.Location = New System.Drawing.Point(20, 80)
        Me.lblManagementInfo.Name = "lblManagementInfo"
        Me.lblManagementInfo.Size = New System.Drawing.Size(0, 17)
        Me.lblManagementInfo.TabIndex = 64
        '
        'SelectUpdateFile
        '
        '
        'btnStartUpdateProcess
        '
        Me.btnStartUpdateProcess.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnStartUpdateProcess.CheckedColor = System.Drawing.Color.FromArgb(CType(CType(102, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.btnStartUpdateProcess.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnStartUpdateProcess.Image = Global.AlveZa.My.Resources.Resources.Update_Software_2x
        Me.btnStartUpdateProcess.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnStartUpdateProcess.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnStartUpdateProcess.Location = New System.Drawing.Point(739, -2)
        Me.btnStartUpdateProcess.Margin = New System.Windows.Forms.Padding(1, 1, 1, 0)
        Me.btnStartUpdateProcess.MouseOverColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.btnStartUpdateProcess.MouseOverForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnStartUpdateProcess.Name = "btnStartUpdateProcess"
        Me.btnStartUpdateProcess.Size = New System.Drawing.Size(194, 120)
        Me.btnStartUpdateProcess.SquareImage = True
        Me.btnStartUpdateProcess.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnStartUpdateProcess.Theme = BeltadorMessaging.Theme.Themes.Recommended
        '
        'frmBeltaDorConsole
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Snow
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(937, 458)
        Me.Controls.Add(Me.btnStartUpdateProcess)
        Me.Controls.Add(Me.lblEquipIP)
        Me.Controls.Add(Me.BeltadorLogo)
        Me.Controls.Add(Me.lblApplicationInfo)
        Me.Controls.Add(Me.lblManagementInfo)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmBeltaDorConsole"
        Me.Text = "Management Console"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.BeltadorLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tmrUpdateStatusBar As System.Windows.Forms.Timer
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuUpdateDS As BeltadorComponents.MenuButton
    Friend WithEvents mnuExitApplication As BeltadorComponents.MenuButton
    Friend WithEvents lblEquipIP As BeltadorComponents.ThemedLabel
    Friend WithEvents BeltadorLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblApplicationInfo As BeltadorComponents.ThemedLabel
    Friend WithEvents lblManagementInfo As BeltadorComponents.ThemedLabel
    Friend WithEvents SelectUpdateFile As OpenFileDialog
    Friend WithEvents btnStartUpdateProcess As BeltadorComponents.MenuButton
End Class
