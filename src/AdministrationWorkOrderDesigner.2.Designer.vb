<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ctxWorkOrders = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuWoNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWoDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWoRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWoDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mainSplit = New System.Windows.Forms.SplitContainer()
        Me.leftPanel = New System.Windows.Forms.Panel()
        Me.leftLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.lblWorkOrders = New System.Windows.Forms.Label()
        Me.lstWorkOrders = New System.Windows.Forms.ListView()
        Me.colWoName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.leftBtnGrid = New System.Windows.Forms.TableLayoutPanel()
        Me.btnNew = New System.Windows.Forms.Button()
        Me.btnDuplicate = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.rightSplit = New System.Windows.Forms.SplitContainer()
        Me.topRight = New System.Windows.Forms.TableLayoutPanel()
        Me.lblDefHeader = New System.Windows.Forms.Label()
        Me.tblDefinitionLeft = New System.Windows.Forms.TableLayoutPanel()
        Me.lblId = New System.Windows.Forms.Label()
        Me.txtWorkOrderId = New System.Windows.Forms.TextBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.lblTrigger = New System.Windows.Forms.Label()
        Me.txtTriggerTag = New System.Windows.Forms.TextBox()
        Me.lblTriggerValue = New System.Windows.Forms.Label()
        Me.txtTriggerValue = New System.Windows.Forms.TextBox()
        Me.tblPagesRight = New System.Windows.Forms.TableLayoutPanel()
        Me.lblPages = New System.Windows.Forms.Label()
        Me.pageRowLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.pageTitleRow = New System.Windows.Forms.TableLayoutPanel()
        Me.lblPageTitle = New System.Windows.Forms.Label()
        Me.txtPageTitle = New System.Windows.Forms.TextBox()
        Me.lstPages = New System.Windows.Forms.ListBox()
        Me.pageButtonsCol = New System.Windows.Forms.TableLayoutPanel()
        Me.btnPageAdd = New System.Windows.Forms.Button()
        Me.btnPageRemove = New System.Windows.Forms.Button()
        Me.btnPageUp = New System.Windows.Forms.Button()
        Me.btnPageDown = New System.Windows.Forms.Button()
        Me.bottomSplit = New System.Windows.Forms.SplitContainer()
        Me.pnlElements = New System.Windows.Forms.TableLayoutPanel()
        Me.lblElements = New System.Windows.Forms.Label()
        Me.lstElements = New System.Windows.Forms.ListBox()
        Me.elemToolsTop = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblElemType = New System.Windows.Forms.Label()
        Me.cboAddElementType = New System.Windows.Forms.ComboBox()
        Me.btnElemAdd = New System.Windows.Forms.Button()
        Me.elemToolsBottom = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnElemUp = New System.Windows.Forms.Button()
        Me.btnElemDown = New System.Windows.Forms.Button()
        Me.btnElemRemove = New System.Windows.Forms.Button()
        Me.pnlProps = New System.Windows.Forms.Panel()
        Me.propsScroll = New System.Windows.Forms.Panel()
        Me.grpElementEditor = New System.Windows.Forms.GroupBox()
        Me.tblElementEditorRoot = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlElementSharedHost = New System.Windows.Forms.Panel()
        Me.rowSharedIdLabel = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSharedId = New System.Windows.Forms.Label()
        Me.txtSharedId = New System.Windows.Forms.TextBox()
        Me.lblSharedLabel = New System.Windows.Forms.Label()
        Me.txtSharedLabel = New System.Windows.Forms.RichTextBox()
        Me.tabElementEditor = New System.Windows.Forms.TabControl()
        Me.tabPageWoText = New System.Windows.Forms.TabPage()
        Me.rowText = New System.Windows.Forms.Panel()
        Me.txtTextContent = New System.Windows.Forms.RichTextBox()
        Me.tabPageWoImage = New System.Windows.Forms.TabPage()
        Me.rowImage = New System.Windows.Forms.Panel()
        Me.tblImage = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlImagePath = New System.Windows.Forms.TableLayoutPanel()
        Me.btnImageBrowse = New System.Windows.Forms.Button()
        Me.txtImageSrc = New System.Windows.Forms.TextBox()
        Me.picImagePreview = New System.Windows.Forms.PictureBox()
        Me.tabPageWoInput = New System.Windows.Forms.TabPage()
        Me.rowInput = New System.Windows.Forms.Panel()
        Me.tblInput = New System.Windows.Forms.TableLayoutPanel()
        Me.lblInType = New System.Windows.Forms.Label()
        Me.cboInType = New System.Windows.Forms.ComboBox()
        Me.lblInMin = New System.Windows.Forms.Label()
        Me.txtInMin = New System.Windows.Forms.TextBox()
        Me.lblInMax = New System.Windows.Forms.Label()
        Me.txtInMax = New System.Windows.Forms.TextBox()
        Me.chkInRequired = New System.Windows.Forms.CheckBox()
        Me.tabPageWoCheckbox = New System.Windows.Forms.TabPage()
        Me.rowCheckboxExtra = New System.Windows.Forms.Panel()
        Me.chkCbRequireAck = New System.Windows.Forms.CheckBox()
        Me.tabPageWoSelect = New System.Windows.Forms.TabPage()
        Me.rowSelectExtra = New System.Windows.Forms.Panel()
        Me.tblSelectExtra = New System.Windows.Forms.TableLayoutPanel()
        Me.chkSelRequired = New System.Windows.Forms.CheckBox()
        Me.lblSelLookupList = New System.Windows.Forms.Label()
        Me.cboSelLookupList = New System.Windows.Forms.ComboBox()
        Me.lblSelOpts = New System.Windows.Forms.Label()
        Me.txtSelOptions = New System.Windows.Forms.TextBox()
        Me.tabPageWoButton = New System.Windows.Forms.TabPage()
        Me.rowButtonExtra = New System.Windows.Forms.Panel()
        Me.tblButtonExtra = New System.Windows.Forms.TableLayoutPanel()
        Me.lblBtAction = New System.Windows.Forms.Label()
        Me.txtBtAction = New System.Windows.Forms.TextBox()
        Me.pnlNoElementSelected = New System.Windows.Forms.Panel()
        Me.lblNoElement = New System.Windows.Forms.Label()
        Me.lblPropsTitle = New System.Windows.Forms.Label()
        Me.toolbar = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnPreview = New System.Windows.Forms.Button()
        Me.lblValidation = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.ctxWorkOrders.SuspendLayout()
        CType(Me.mainSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mainSplit.Panel1.SuspendLayout()
        Me.mainSplit.Panel2.SuspendLayout()
        Me.mainSplit.SuspendLayout()
        Me.leftPanel.SuspendLayout()
        Me.leftLayout.SuspendLayout()
        Me.leftBtnGrid.SuspendLayout()
        CType(Me.rightSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.rightSplit.Panel1.SuspendLayout()
        Me.rightSplit.Panel2.SuspendLayout()
        Me.rightSplit.SuspendLayout()
        Me.topRight.SuspendLayout()
        Me.tblDefinitionLeft.SuspendLayout()
        Me.tblPagesRight.SuspendLayout()
        Me.pageRowLayout.SuspendLayout()
        Me.pageTitleRow.SuspendLayout()
        Me.pageButtonsCol.SuspendLayout()
        CType(Me.bottomSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.bottomSplit.Panel1.SuspendLayout()
        Me.bottomSplit.Panel2.SuspendLayout()
        Me.bottomSplit.SuspendLayout()
        Me.pnlElements.SuspendLayout()
        Me.elemToolsTop.SuspendLayout()
        Me.elemToolsBottom.SuspendLayout()
        Me.pnlProps.SuspendLayout()
        Me.propsScroll.SuspendLayout()
        Me.grpElementEditor.SuspendLayout()
        Me.tblElementEditorRoot.SuspendLayout()
        Me.pnlElementSharedHost.SuspendLayout()
        Me.rowSharedIdLabel.SuspendLayout()
        Me.tabElementEditor.SuspendLayout()
        Me.tabPageWoText.SuspendLayout()
        Me.rowText.SuspendLayout()
        Me.tabPageWoImage.SuspendLayout()
        Me.rowImage.SuspendLayout()
        Me.tblImage.SuspendLayout()
        Me.pnlImagePath.SuspendLayout()
        CType(Me.picImagePreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabPageWoInput.SuspendLayout()
        Me.rowInput.SuspendLayout()
        Me.tblInput.SuspendLayout()
        Me.tabPageWoCheckbox.SuspendLayout()
        Me.rowCheckboxExtra.SuspendLayout()
        Me.tabPageWoSelect.SuspendLayout()
        Me.rowSelectExtra.SuspendLayout()
        Me.tblSelectExtra.SuspendLayout()
        Me.tabPageWoButton.SuspendLayout()
        Me.rowButtonExtra.SuspendLayout()
        Me.tblButtonExtra.SuspendLayout()
        Me.pnlNoElementSelected.SuspendLayout()
        Me.toolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'ctxWorkOrders
        '
        Me.ctxWorkOrders.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ctxWorkOrders.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWoNew, Me.mnuWoDuplicate, Me.mnuWoRefresh, Me.mnuWoDelete})
        Me.ctxWorkOrders.Name = "ctxWorkOrders"
        Me.ctxWorkOrders.Size = New System.Drawing.Size(134, 92)
        '
        'mnuWoNew
        '
        Me.mnuWoNew.Name = "mnuWoNew"
        Me.mnuWoNew.Size = New System.Drawing.Size(133, 22)
        Me.mnuWoNew.Text = "New..."
        '
        'mnuWoDuplicate
        '
        Me.mnuWoDuplicate.Name = "mnuWoDuplicate"
        Me.mnuWoDuplicate.Size = New System.Drawing.Size(133, 22)
        Me.mnuWoDuplicate.Text = "Duplicate..."
        '
        'mnuWoRefresh
        '
        Me.mnuWoRefresh.Name = "mnuWoRefresh"
        Me.mnuWoRefresh.Size = New System.Drawing.Size(133, 22)
        Me.mnuWoRefresh.Text = "Refresh list"
        '
        'mnuWoDelete
        '
        Me.mnuWoDelete.Name = "mnuWoDelete"
        Me.mnuWoDelete.Size = New System.Drawing.Size(133, 22)
        Me.mnuWoDelete.Text = "Delete"
        '
        'mainSplit
        '
        Me.mainSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mainSplit.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.mainSplit.Location = New System.Drawing.Point(0, 42)
        Me.mainSplit.Name = "mainSplit"
        '
        'mainSplit.Panel1
        '
        Me.mainSplit.Panel1.Controls.Add(Me.leftPanel)
        '
        'mainSplit.Panel2
        '
        Me.mainSplit.Panel2.Controls.Add(Me.rightSplit)
        Me.mainSplit.Size = New System.Drawing.Size(1027, 515)
        Me.mainSplit.SplitterDistance = 236
        Me.mainSplit.TabIndex = 0
        '
        'leftPanel
        '
        Me.leftPanel.Controls.Add(Me.leftLayout)
        Me.leftPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.leftPanel.Location = New System.Drawing.Point(0, 0)
        Me.leftPanel.Name = "leftPanel"
        Me.leftPanel.Padding = New System.Windows.Forms.Padding(6)
        Me.leftPanel.Size = New System.Drawing.Size(236, 515)
        Me.leftPanel.TabIndex = 0
        '
        'leftLayout
        '
        Me.leftLayout.ColumnCount = 1
        Me.leftLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.leftLayout.Controls.Add(Me.lblWorkOrders, 0, 0)
        Me.leftLayout.Controls.Add(Me.lstWorkOrders, 0, 1)
        Me.leftLayout.Controls.Add(Me.leftBtnGrid, 0, 2)
        Me.leftLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.leftLayout.Location = New System.Drawing.Point(6, 6)
        Me.leftLayout.Name = "leftLayout"
        Me.leftLayout.RowCount = 3
        Me.leftLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.leftLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.leftLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 72.0!))
        Me.leftLayout.Size = New System.Drawing.Size(224, 503)
        Me.leftLayout.TabIndex = 0
        '
        'lblWorkOrders
        '
        Me.lblWorkOrders.AutoSize = True
        Me.lblWorkOrders.Location = New System.Drawing.Point(0, 0)
        Me.lblWorkOrders.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.lblWorkOrders.Name = "lblWorkOrders"
        Me.lblWorkOrders.Size = New System.Drawing.Size(65, 13)
        Me.lblWorkOrders.TabIndex = 0
        Me.lblWorkOrders.Text = "Work orders"
        '
        'lstWorkOrders
        '
        Me.lstWorkOrders.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colWoName})
        Me.lstWorkOrders.ContextMenuStrip = Me.ctxWorkOrders
        Me.lstWorkOrders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstWorkOrders.FullRowSelect = True
        Me.lstWorkOrders.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstWorkOrders.HideSelection = False
        Me.lstWorkOrders.Location = New System.Drawing.Point(0, 17)
        Me.lstWorkOrders.Margin = New System.Windows.Forms.Padding(0, 0, 0, 6)
        Me.lstWorkOrders.MultiSelect = False
        Me.lstWorkOrders.Name = "lstWorkOrders"
        Me.lstWorkOrders.Size = New System.Drawing.Size(224, 408)
        Me.lstWorkOrders.TabIndex = 1
        Me.lstWorkOrders.UseCompatibleStateImageBehavior = False
        Me.lstWorkOrders.View = System.Windows.Forms.View.Details
        '
        'colWoName
        '
        Me.colWoName.Text = "Name"
        Me.colWoName.Width = 200
        '
        'leftBtnGrid
        '
        Me.leftBtnGrid.ColumnCount = 2
        Me.leftBtnGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.leftBtnGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.leftBtnGrid.Controls.Add(Me.btnNew, 0, 0)
        Me.leftBtnGrid.Controls.Add(Me.btnDuplicate, 1, 0)
        Me.leftBtnGrid.Controls.Add(Me.btnRefresh, 0, 1)
        Me.leftBtnGrid.Controls.Add(Me.btnDelete, 1, 1)
        Me.leftBtnGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.leftBtnGrid.Location = New System.Drawing.Point(0, 431)
        Me.leftBtnGrid.Margin = New System.Windows.Forms.Padding(0)
        Me.leftBtnGrid.Name = "leftBtnGrid"
        Me.leftBtnGrid.RowCount = 2
        Me.leftBtnGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.leftBtnGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.leftBtnGrid.Size = New System.Drawing.Size(224, 72)
        Me.leftBtnGrid.TabIndex = 2
        '
        'btnNew
        '
        Me.btnNew.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnNew.Location = New System.Drawing.Point(0, 0)
        Me.btnNew.Margin = New System.Windows.Forms.Padding(0, 0, 3, 3)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(109, 33)
        Me.btnNew.TabIndex = 0
        Me.btnNew.Text = "New..."
        Me.btnNew.UseVisualStyleBackColor = True
        '
        'btnDuplicate
        '
        Me.btnDuplicate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnDuplicate.Location = New System.Drawing.Point(115, 0)
        Me.btnDuplicate.Margin = New System.Windows.Forms.Padding(3, 0, 0, 3)
        Me.btnDuplicate.Name = "btnDuplicate"
        Me.btnDuplicate.Size = New System.Drawing.Size(109, 33)
        Me.btnDuplicate.TabIndex = 1
        Me.btnDuplicate.Text = "Copy"
        Me.btnDuplicate.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnRefresh.Location = New System.Drawing.Point(0, 36)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(109, 36)
        Me.btnRefresh.TabIndex = 2
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnDelete.Location = New System.Drawing.Point(115, 36)
        Me.btnDelete.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(109, 36)
        Me.btnDelete.TabIndex = 3
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'rightSplit
        '
        Me.rightSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rightSplit.Location = New System.Drawing.Point(0, 0)
        Me.rightSplit.Name = "rightSplit"
        Me.rightSplit.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'rightSplit.Panel1
        '
        Me.rightSplit.Panel1.Controls.Add(Me.topRight)
        Me.rightSplit.Panel1MinSize = 260
        '
        'rightSplit.Panel2
        '
        Me.rightSplit.Panel2.Controls.Add(Me.bottomSplit)
        Me.rightSplit.Size = New System.Drawing.Size(787, 515)
        Me.rightSplit.SplitterDistance = 260
        Me.rightSplit.TabIndex = 0
        '
        'topRight
        '
        Me.topRight.ColumnCount = 2
        Me.topRight.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.topRight.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.topRight.Controls.Add(Me.lblDefHeader, 0, 0)
        Me.topRight.Controls.Add(Me.tblDefinitionLeft, 0, 1)
        Me.topRight.Controls.Add(Me.tblPagesRight, 1, 1)
        Me.topRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.topRight.Location = New System.Drawing.Point(0, 0)
        Me.topRight.Name = "topRight"
        Me.topRight.RowCount = 2
        Me.topRight.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.topRight.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.topRight.Size = New System.Drawing.Size(787, 260)
        Me.topRight.TabIndex = 0
        '
        'lblDefHeader
        '
        Me.lblDefHeader.AutoSize = True
        Me.topRight.SetColumnSpan(Me.lblDefHeader, 2)
        Me.lblDefHeader.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblDefHeader.Location = New System.Drawing.Point(0, 0)
        Me.lblDefHeader.Margin = New System.Windows.Forms.Padding(0, 0, 0, 6)
        Me.lblDefHeader.Name = "lblDefHeader"
        Me.lblDefHeader.Size = New System.Drawing.Size(63, 15)
        Me.lblDefHeader.TabIndex = 0
        Me.lblDefHeader.Text = "Definition"
        '
        'tblDefinitionLeft
        '
        Me.tblDefinitionLeft.ColumnCount = 1
        Me.tblDefinitionLeft.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblDefinitionLeft.Controls.Add(Me.lblId, 0, 0)
        Me.tblDefinitionLeft.Controls.Add(Me.txtWorkOrderId, 0, 1)
        Me.tblDefinitionLeft.Controls.Add(Me.lblTitle, 0, 2)
        Me.tblDefinitionLeft.Controls.Add(Me.txtTitle, 0, 3)
        Me.tblDefinitionLeft.Controls.Add(Me.lblTrigger, 0, 4)
        Me.tblDefinitionLeft.Controls.Add(Me.txtTriggerTag, 0, 5)
        Me.tblDefinitionLeft.Controls.Add(Me.lblTriggerValue, 0, 6)
        Me.tblDefinitionLeft.Controls.Add(Me.txtTriggerValue, 0, 7)
        Me.tblDefinitionLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblDefinitionLeft.Location = New System.Drawing.Point(0, 21)
        Me.tblDefinitionLeft.Margin = New System.Windows.Forms.Padding(0, 0, 9, 0)
        Me.tblDefinitionLeft.Name = "tblDefinitionLeft"
        Me.tblDefinitionLeft.RowCount = 8
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblDefinitionLeft.Size = New System.Drawing.Size(384, 239)
        Me.tblDefinitionLeft.TabIndex = 12
        '
        'lblId
        '
        Me.lblId.AutoSize = True
        Me.lblId.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblId.Location = New System.Drawing.Point(0, 0)
        Me.lblId.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.lblId.Name = "lblId"
        Me.lblId.Size = New System.Drawing.Size(384, 13)
        Me.lblId.TabIndex = 1
        Me.lblId.Text = "Id (file name)"
        '
        'txtWorkOrderId
        '
        Me.txtWorkOrderId.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWorkOrderId.Location = New System.Drawing.Point(0, 15)
        Me.txtWorkOrderId.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.txtWorkOrderId.Name = "txtWorkOrderId"
        Me.txtWorkOrderId.Size = New System.Drawing.Size(384, 20)
        Me.txtWorkOrderId.TabIndex = 1
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTitle.Location = New System.Drawing.Point(0, 43)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(384, 13)
        Me.lblTitle.TabIndex = 2
        Me.lblTitle.Text = "Title"
        '
        'txtTitle
        '
        Me.txtTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTitle.Location = New System.Drawing.Point(0, 58)
        Me.txtTitle.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(384, 20)
        Me.txtTitle.TabIndex = 2
        '
        'lblTrigger
        '
        Me.lblTrigger.AutoSize = True
        Me.lblTrigger.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTrigger.Location = New System.Drawing.Point(0, 86)
        Me.lblTrigger.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.lblTrigger.Name = "lblTrigger"
        Me.lblTrigger.Size = New System.Drawing.Size(384, 13)
        Me.lblTrigger.TabIndex = 3
        Me.lblTrigger.Text = "Trigger tag"
        '
        'txtTriggerTag
        '
        Me.txtTriggerTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTriggerTag.Location = New System.Drawing.Point(0, 101)
        Me.txtTriggerTag.Margin = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.txtTriggerTag.Name = "txtTriggerTag"
        Me.txtTriggerTag.Size = New System.Drawing.Size(384, 20)
        Me.txtTriggerTag.TabIndex = 3
        '
        'lblTriggerValue
        '
        Me.lblTriggerValue.AutoSize = True
        Me.lblTriggerValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTriggerValue.Location = New System.Drawing.Point(0, 124)
        Me.lblTriggerValue.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.lblTriggerValue.Name = "lblTriggerValue"
        Me.lblTriggerValue.Size = New System.Drawing.Size(384, 13)
        Me.lblTriggerValue.TabIndex = 5
        Me.lblTriggerValue.Text = "Trigger value"
        '
        'txtTriggerValue
        '
        Me.txtTriggerValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTriggerValue.Location = New System.Drawing.Point(0, 139)
        Me.txtTriggerValue.Margin = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.txtTriggerValue.Name = "txtTriggerValue"
        Me.txtTriggerValue.Size = New System.Drawing.Size(384, 20)
        Me.txtTriggerValue.TabIndex = 4
        '
        'tblPagesRight
        '
        Me.tblPagesRight.ColumnCount = 1
        Me.tblPagesRight.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblPagesRight.Controls.Add(Me.lblPages, 0, 0)
        Me.tblPagesRight.Controls.Add(Me.pageRowLayout, 0, 1)
        Me.tblPagesRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblPagesRight.Location = New System.Drawing.Point(402, 21)
        Me.tblPagesRight.Margin = New System.Windows.Forms.Padding(9, 0, 0, 0)
        Me.tblPagesRight.Name = "tblPagesRight"
        Me.tblPagesRight.RowCount = 2
        Me.tblPagesRight.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblPagesRight.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblPagesRight.Size = New System.Drawing.Size(385, 239)
        Me.tblPagesRight.TabIndex = WM_SETREDRAW
        '
        'lblPages
        '
        Me.lblPages.AutoSize = True
        Me.lblPages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPages.Location = New System.Drawing.Point(0, 0)
        Me.lblPages.Margin = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.lblPages.Name = "lblPages"
        Me.lblPages.Size = New System.Drawing.Size(385, 13)
        Me.lblPages.TabIndex = 4
        Me.lblPages.Text = "Pages"
        '
        'pageRowLayout
        '
        Me.pageRowLayout.ColumnCount = 2
        Me.pageRowLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pageRowLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 94.0!))
        Me.pageRowLayout.Controls.Add(Me.pageTitleRow, 0, 0)
        Me.pageRowLayout.Controls.Add(Me.lstPages, 0, 1)
        Me.pageRowLayout.Controls.Add(Me.pageButtonsCol, 1, 0)
        Me.pageRowLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pageRowLayout.Location = New System.Drawing.Point(0, 18)
        Me.pageRowLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.pageRowLayout.Name = "pageRowLayout"
        Me.pageRowLayout.RowCount = 2
        Me.pageRowLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pageRowLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pageRowLayout.Size = New System.Drawing.Size(385, 221)
        Me.pageRowLayout.TabIndex = 10
        '
        'pageTitleRow
        '
        Me.pageTitleRow.ColumnCount = 2
        Me.pageTitleRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.pageTitleRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pageTitleRow.Controls.Add(Me.lblPageTitle, 0, 0)
        Me.pageTitleRow.Controls.Add(Me.txtPageTitle, 1, 0)
        Me.pageTitleRow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pageTitleRow.Location = New System.Drawing.Point(0, 0)
        Me.pageTitleRow.Margin = New System.Windows.Forms.Padding(0, 0, 6, 4)
        Me.pageTitleRow.Name = "pageTitleRow"
        Me.pageTitleRow.RowCount = 1
        Me.pageTitleRow.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pageTitleRow.Size = New System.Drawing.Size(285, 26)
        Me.pageTitleRow.TabIndex = 2
        '
        'lblPageTitle
        '
        Me.lblPageTitle.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblPageTitle.AutoSize = True
        Me.lblPageTitle.Location = New System.Drawing.Point(0, 6)
        Me.lblPageTitle.Margin = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.lblPageTitle.Name = "lblPageTitle"
        Me.lblPageTitle.Size = New System.Drawing.Size(51, 13)
        Me.lblPageTitle.TabIndex = 0
        Me.lblPageTitle.Text = "Page title"
        Me.lblPageTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPageTitle
        '
        Me.txtPageTitle.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPageTitle.Location = New System.Drawing.Point(57, 0)
        Me.txtPageTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.txtPageTitle.Name = "txtPageTitle"
        Me.txtPageTitle.Size = New System.Drawing.Size(228, 20)
        Me.txtPageTitle.TabIndex = 1
        '
        'lstPages
        '
        Me.lstPages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstPages.FormattingEnabled = True
        Me.lstPages.Location = New System.Drawing.Point(0, 30)
        Me.lstPages.Margin = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.lstPages.Name = "lstPages"
        Me.lstPages.Size = New System.Drawing.Size(285, 191)
        Me.lstPages.TabIndex = 0
        '
        'pageButtonsCol
        '
        Me.pageButtonsCol.ColumnCount = 1
        Me.pageButtonsCol.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pageButtonsCol.Controls.Add(Me.btnPageAdd, 0, 0)
        Me.pageButtonsCol.Controls.Add(Me.btnPageRemove, 0, 1)
        Me.pageButtonsCol.Controls.Add(Me.btnPageUp, 0, 2)
        Me.pageButtonsCol.Controls.Add(Me.btnPageDown, 0, 3)
        Me.pageButtonsCol.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pageButtonsCol.Location = New System.Drawing.Point(291, 0)
        Me.pageButtonsCol.Margin = New System.Windows.Forms.Padding(0)
        Me.pageButtonsCol.Name = "pageButtonsCol"
        Me.pageButtonsCol.RowCount = 5
        Me.pageRowLayout.SetRowSpan(Me.pageButtonsCol, 2)
        Me.pageButtonsCol.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.pageButtonsCol.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.pageButtonsCol.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.pageButtonsCol.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.pageButtonsCol.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pageButtonsCol.Size = New System.Drawing.Size(94, 221)
        Me.pageButtonsCol.TabIndex = 1
        '
        'btnPageAdd
        '
        Me.btnPageAdd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnPageAdd.Location = New System.Drawing.Point(0, 0)
        Me.btnPageAdd.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.btnPageAdd.Name = "btnPageAdd"
        Me.btnPageAdd.Size = New System.Drawing.Size(94, 26)
        Me.btnPageAdd.TabIndex = 0
        Me.btnPageAdd.Text = "Add page"
        '
        'btnPageRemove
        '
        Me.btnPageRemove.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnPageRemove.Location = New System.Drawing.Point(0, 28)
        Me.btnPageRemove.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.btnPageRemove.Name = "btnPageRemove"
        Me.btnPageRemove.Size = New System.Drawing.Size(94, 26)
        Me.btnPageRemove.TabIndex = 1
        Me.btnPageRemove.Text = "Remove"
        '
        'btnPageUp
        '
        Me.btnPageUp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnPageUp.Location = New System.Drawing.Point(0, 56)
        Me.btnPageUp.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.btnPageUp.Name = "btnPageUp"
        Me.btnPageUp.Size = New System.Drawing.Size(94, 26)
        Me.btnPageUp.TabIndex = 2
        Me.btnPageUp.Text = "Move up"
        '
        'btnPageDown
        '
        Me.btnPageDown.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnPageDown.Location = New System.Drawing.Point(0, 84)
        Me.btnPageDown.Margin = New System.Windows.Forms.Padding(0)
        Me.btnPageDown.Name = "btnPageDown"
        Me.btnPageDown.Size = New System.Drawing.Size(94, 28)
        Me.btnPageDown.TabIndex = 3
        Me.btnPageDown.Text = "Move down"
        '
        'bottomSplit
        '
        Me.bottomSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bottomSplit.Location = New System.Drawing.Point(0, 0)
        Me.bottomSplit.Name = "bottomSplit"
        '
        'bottomSplit.Panel1
        '
        Me.bottomSplit.Panel1.Controls.Add(Me.pnlElements)
        Me.bottomSplit.Panel1MinSize = 300
        '
        'bottomSplit.Panel2
        '
        Me.bottomSplit.Panel2.Controls.Add(Me.pnlProps)
        Me.bottomSplit.Panel2MinSize = 280
        Me.bottomSplit.Size = New System.Drawing.Size(787, 251)
        Me.bottomSplit.SplitterDistance = 300
        Me.bottomSplit.TabIndex = 0
        '
        'pnlElements
        '
        Me.pnlElements.ColumnCount = 1
        Me.pnlElements.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlElements.Controls.Add(Me.lblElements, 0, 0)
        Me.pnlElements.Controls.Add(Me.lstElements, 0, 1)
        Me.pnlElements.Controls.Add(Me.elemToolsTop, 0, 2)
        Me.pnlElements.Controls.Add(Me.elemToolsBottom, 0, 3)
        Me.pnlElements.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlElements.Location = New System.Drawing.Point(0, 0)
        Me.pnlElements.Name = "pnlElements"
        Me.pnlElements.RowCount = 4
        Me.pnlElements.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlElements.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlElements.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlElements.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlElements.Size = New System.Drawing.Size(300, 251)
        Me.pnlElements.TabIndex = 0
        '
        'lblElements
        '
        Me.lblElements.AutoSize = True
        Me.lblElements.Location = New System.Drawing.Point(0, 0)
        Me.lblElements.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.lblElements.Name = "lblElements"
        Me.lblElements.Size = New System.Drawing.Size(126, 13)
        Me.lblElements.TabIndex = 0
        Me.lblElements.Text = "Elements (selected page)"
        '
        'lstElements
        '
        Me.lstElements.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstElements.FormattingEnabled = True
        Me.lstElements.IntegralHeight = False
        Me.lstElements.Location = New System.Drawing.Point(0, 17)
        Me.lstElements.Margin = New System.Windows.Forms.Padding(0, 0, 0, 6)
        Me.lstElements.Name = "lstElements"
        Me.lstElements.Size = New System.Drawing.Size(300, 164)
        Me.lstElements.TabIndex = 1
        '
        'elemToolsTop
        '
        Me.elemToolsTop.AutoSize = True
        Me.elemToolsTop.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.elemToolsTop.Controls.Add(Me.lblElemType)
        Me.elemToolsTop.Controls.Add(Me.cboAddElementType)
        Me.elemToolsTop.Controls.Add(Me.btnElemAdd)
        Me.elemToolsTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.elemToolsTop.Location = New System.Drawing.Point(0, 187)
        Me.elemToolsTop.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.elemToolsTop.Name = "elemToolsTop"
        Me.elemToolsTop.Padding = New System.Windows.Forms.Padding(8, 0, 4, 0)
        Me.elemToolsTop.Size = New System.Drawing.Size(300, 30)
        Me.elemToolsTop.TabIndex = 2
        Me.elemToolsTop.WrapContents = False
        '
        'lblElemType
        '
        Me.lblElemType.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblElemType.AutoSize = True
        Me.lblElemType.Location = New System.Drawing.Point(8, 8)
        Me.lblElemType.Margin = New System.Windows.Forms.Padding(0, 6, 6, 6)
        Me.lblElemType.Name = "lblElemType"
        Me.lblElemType.Size = New System.Drawing.Size(49, 13)
        Me.lblElemType.TabIndex = 0
        Me.lblElemType.Text = "Add type"
        '
        'cboAddElementType
        '
        Me.cboAddElementType.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.cboAddElementType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAddElementType.Location = New System.Drawing.Point(63, 4)
        Me.cboAddElementType.Margin = New System.Windows.Forms.Padding(0, 4, 8, 4)
        Me.cboAddElementType.Name = "cboAddElementType"
        Me.cboAddElementType.Size = New System.Drawing.Size(120, 21)
        Me.cboAddElementType.TabIndex = 1
        '
        'btnElemAdd
        '
        Me.btnElemAdd.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.btnElemAdd.AutoSize = True
        Me.btnElemAdd.Location = New System.Drawing.Point(191, 2)
        Me.btnElemAdd.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.btnElemAdd.Name = "btnElemAdd"
        Me.btnElemAdd.Size = New System.Drawing.Size(75, 26)
        Me.btnElemAdd.TabIndex = 2
        Me.btnElemAdd.Text = "Add"
        Me.btnElemAdd.UseVisualStyleBackColor = True
        '
        'elemToolsBottom
        '
        Me.elemToolsBottom.AutoSize = True
        Me.elemToolsBottom.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.elemToolsBottom.Controls.Add(Me.btnElemUp)
        Me.elemToolsBottom.Controls.Add(Me.btnElemDown)
        Me.elemToolsBottom.Controls.Add(Me.btnElemRemove)
        Me.elemToolsBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.elemToolsBottom.Location = New System.Drawing.Point(0, 221)
        Me.elemToolsBottom.Margin = New System.Windows.Forms.Padding(0)
        Me.elemToolsBottom.Name = "elemToolsBottom"
        Me.elemToolsBottom.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.elemToolsBottom.Size = New System.Drawing.Size(300, 30)
        Me.elemToolsBottom.TabIndex = 3
        Me.elemToolsBottom.WrapContents = False
        '
        'btnElemUp
        '
        Me.btnElemUp.AutoSize = True
        Me.btnElemUp.Location = New System.Drawing.Point(8, 2)
        Me.btnElemUp.Margin = New System.Windows.Forms.Padding(0, 2, 6, 2)
        Me.btnElemUp.Name = "btnElemUp"
        Me.btnElemUp.Size = New System.Drawing.Size(75, 26)
        Me.btnElemUp.TabIndex = 0
        Me.btnElemUp.Text = "Up"
        Me.btnElemUp.UseVisualStyleBackColor = True
        '
        'btnElemDown
        '
        Me.btnElemDown.AutoSize = True
        Me.btnElemDown.Location = New System.Drawing.Point(89, 2)
        Me.btnElemDown.Margin = New System.Windows.Forms.Padding(0, 2, 6, 2)
        Me.btnElemDown.Name = "btnElemDown"
        Me.btnElemDown.Size = New System.Drawing.Size(75, 26)
        Me.btnElemDown.TabIndex = 1
        Me.btnElemDown.Text = "Down"
        Me.btnElemDown.UseVisualStyleBackColor = True
        '
        'btnElemRemove
        '
        Me.btnElemRemove.AutoSize = True
        Me.btnElemRemove.Location = New System.Drawing.Point(170, 2)
        Me.btnElemRemove.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.btnElemRemove.Name = "btnElemRemove"
        Me.btnElemRemove.Size = New System.Drawing.Size(75, 26)
        Me.btnElemRemove.TabIndex = 2
        Me.btnElemRemove.Text = "Remove"
        Me.btnElemRemove.UseVisualStyleBackColor = True
        '
        'pnlProps
        '
        Me.pnlProps.Controls.Add(Me.propsScroll)
        Me.pnlProps.Controls.Add(Me.lblPropsTitle)
        Me.pnlProps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlProps.Location = New System.Drawing.Point(0, 0)
        Me.pnlProps.Name = "pnlProps"
        Me.pnlProps.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.pnlProps.Size = New System.Drawing.Size(483, 251)
        Me.pnlProps.TabIndex = 0
        '
        'propsScroll
        '
        Me.propsScroll.AutoScroll = True
        Me.propsScroll.Controls.Add(Me.grpElementEditor)
        Me.propsScroll.Controls.Add(Me.pnlNoElementSelected)
        Me.propsScroll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.propsScroll.Location = New System.Drawing.Point(0, 19)
        Me.propsScroll.Name = "propsScroll"
        Me.propsScroll.Padding = New System.Windows.Forms.Padding(8, 5, 8, 8)
        Me.propsScroll.Size = New System.Drawing.Size(483, 227)
        Me.propsScroll.TabIndex = 1
        '
        'grpElementEditor
        '
        Me.grpElementEditor.Controls.Add(Me.tblElementEditorRoot)
        Me.grpElementEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpElementEditor.Location = New System.Drawing.Point(8, 5)
        Me.grpElementEditor.Margin = New System.Windows.Forms.Padding(2)
        Me.grpElementEditor.Name = "grpElementEditor"
        Me.grpElementEditor.Padding = New System.Windows.Forms.Padding(9, 8, 9, 10)
        Me.grpElementEditor.Size = New System.Drawing.Size(467, 214)
        Me.grpElementEditor.TabIndex = 1
        Me.grpElementEditor.TabStop = False
        Me.grpElementEditor.Text = "Element"
        Me.grpElementEditor.Visible = False
        '
        'tblElementEditorRoot
        '
        Me.tblElementEditorRoot.ColumnCount = 1
        Me.tblElementEditorRoot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblElementEditorRoot.Controls.Add(Me.pnlElementSharedHost, 0, 0)
        Me.tblElementEditorRoot.Controls.Add(Me.tabElementEditor, 0, 1)
        Me.tblElementEditorRoot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblElementEditorRoot.Location = New System.Drawing.Point(9, 21)
        Me.tblElementEditorRoot.Margin = New System.Windows.Forms.Padding(0)
        Me.tblElementEditorRoot.Name = "tblElementEditorRoot"
        Me.tblElementEditorRoot.RowCount = 2
        Me.tblElementEditorRoot.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblElementEditorRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblElementEditorRoot.Size = New System.Drawing.Size(449, 183)
        Me.tblElementEditorRoot.TabIndex = 0
        '
        'pnlElementSharedHost
        '
        Me.pnlElementSharedHost.AutoSize = True
        Me.pnlElementSharedHost.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pnlElementSharedHost.Controls.Add(Me.rowSharedIdLabel)
        Me.pnlElementSharedHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlElementSharedHost.Location = New System.Drawing.Point(0, 0)
        Me.pnlElementSharedHost.Margin = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.pnlElementSharedHost.Name = "pnlElementSharedHost"
        Me.pnlElementSharedHost.Size = New System.Drawing.Size(449, 59)
        Me.pnlElementSharedHost.TabIndex = 0
        '
        'rowSharedIdLabel
        '
        Me.rowSharedIdLabel.AutoSize = True
        Me.rowSharedIdLabel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.rowSharedIdLabel.ColumnCount = 2
        Me.rowSharedIdLabel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.rowSharedIdLabel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.rowSharedIdLabel.Controls.Add(Me.lblSharedId, 0, 0)
        Me.rowSharedIdLabel.Controls.Add(Me.txtSharedId, 1, 0)
        Me.rowSharedIdLabel.Controls.Add(Me.lblSharedLabel, 0, 1)
        Me.rowSharedIdLabel.Controls.Add(Me.txtSharedLabel, 1, 1)
        Me.rowSharedIdLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.rowSharedIdLabel.Location = New System.Drawing.Point(0, 0)
        Me.rowSharedIdLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.rowSharedIdLabel.Name = "rowSharedIdLabel"
        Me.rowSharedIdLabel.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.rowSharedIdLabel.RowCount = 2
        Me.rowSharedIdLabel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.rowSharedIdLabel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.rowSharedIdLabel.Size = New System.Drawing.Size(449, 59)
        Me.rowSharedIdLabel.TabIndex = 0
        '
        'lblSharedId
        '
        Me.lblSharedId.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblSharedId.AutoSize = True
        Me.lblSharedId.Location = New System.Drawing.Point(2, 7)
        Me.lblSharedId.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSharedId.Name = "lblSharedId"
        Me.lblSharedId.Size = New System.Drawing.Size(16, 13)
        Me.lblSharedId.TabIndex = 0
        Me.lblSharedId.Text = "Id"
        Me.lblSharedId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSharedId
        '
        Me.txtSharedId.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSharedId.Location = New System.Drawing.Point(77, 2)
        Me.txtSharedId.Margin = New System.Windows.Forms.Padding(2, 2, 2, 4)
        Me.txtSharedId.Name = "txtSharedId"
        Me.txtSharedId.Size = New System.Drawing.Size(370, 20)
        Me.txtSharedId.TabIndex = 1
        '
        'lblSharedLabel
        '
        Me.lblSharedLabel.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblSharedLabel.AutoSize = True
        Me.lblSharedLabel.Location = New System.Drawing.Point(2, 35)
        Me.lblSharedLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSharedLabel.Name = "lblSharedLabel"
        Me.lblSharedLabel.Size = New System.Drawing.Size(33, 13)
        Me.lblSharedLabel.TabIndex = 2
        Me.lblSharedLabel.Text = "Label"
        Me.lblSharedLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSharedLabel
        '
        Me.txtSharedLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSharedLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSharedLabel.DetectUrls = False
        Me.txtSharedLabel.Location = New System.Drawing.Point(77, 30)
        Me.txtSharedLabel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 0)
        Me.txtSharedLabel.Multiline = False
        Me.txtSharedLabel.Name = "txtSharedLabel"
        Me.txtSharedLabel.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtSharedLabel.Size = New System.Drawing.Size(370, 26)
        Me.txtSharedLabel.TabIndex = 3
        Me.txtSharedLabel.Text = ""
        '
        'tabElementEditor
        '
        Me.tabElementEditor.Controls.Add(Me.tabPageWoText)
        Me.tabElementEditor.Controls.Add(Me.tabPageWoImage)
        Me.tabElementEditor.Controls.Add(Me.tabPageWoInput)
        Me.tabElementEditor.Controls.Add(Me.tabPageWoCheckbox)
        Me.tabElementEditor.Controls.Add(Me.tabPageWoSelect)
        Me.tabElementEditor.Controls.Add(Me.tabPageWoButton)
        Me.tabElementEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabElementEditor.Location = New System.Drawing.Point(0, 64)
        Me.tabElementEditor.Margin = New System.Windows.Forms.Padding(0)
        Me.tabElementEditor.Multiline = True
        Me.tabElementEditor.Name = "tabElementEditor"
        Me.tabElementEditor.SelectedIndex = 0
        Me.tabElementEditor.Size = New System.Drawing.Size(449, 119)
        Me.tabElementEditor.TabIndex = 1
        '
        'tabPageWoText
        '
        Me.tabPageWoText.Controls.Add(Me.rowText)
        Me.tabPageWoText.Location = New System.Drawing.Point(4, 22)
        Me.tabPageWoText.Margin = New System.Windows.Forms.Padding(2)
        Me.tabPageWoText.Name = "tabPageWoText"
        Me.tabPageWoText.Padding = New System.Windows.Forms.Padding(2)
        Me.tabPageWoText.Size = New System.Drawing.Size(441, 93)
        Me.tabPageWoText.TabIndex = 0
        Me.tabPageWoText.Text = "Text"
        Me.tabPageWoText.UseVisualStyleBackColor = True
        '
        'rowText
        '
        Me.rowText.Controls.Add(Me.txtTextContent)
        Me.rowText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rowText.Location = New System.Drawing.Point(2, 2)
        Me.rowText.Margin = New System.Windows.Forms.Padding(0)
        Me.rowText.MinimumSize = New System.Drawing.Size(150, 98)
        Me.rowText.Name = "rowText"
        Me.rowText.Size = New System.Drawing.Size(437, 98)
        Me.rowText.TabIndex = 0
        '
        'txtTextContent
        '
        Me.txtTextContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTextContent.DetectUrls = False
        Me.txtTextContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTextContent.Location = New System.Drawing.Point(0, 0)
        Me.txtTextContent.Margin = New System.Windows.Forms.Padding(0)
        Me.txtTextContent.Name = "txtTextContent"
        Me.txtTextContent.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.txtTextContent.Size = New System.Drawing.Size(437, 98)
        Me.txtTextContent.TabIndex = 1
        Me.txtTextContent.Text = ""
        '
        'tabPageWoImage
        '
        Me.tabPageWoImage.Controls.Add(Me.rowImage)
        Me.tabPageWoImage.Location = New System.Drawing.Point(4, 22)
        Me.tabPageWoImage.Margin = New System.Windows.Forms.Padding(2)
        Me.tabPageWoImage.Name = "tabPageWoImage"
        Me.tabPageWoImage.Padding = New System.Windows.Forms.Padding(2)
        Me.tabPageWoImage.Size = New System.Drawing.Size(441, 93)
        Me.tabPageWoImage.TabIndex = 1
        Me.tabPageWoImage.Text = "Image"
        Me.tabPageWoImage.UseVisualStyleBackColor = True
        '
        'rowImage
        '
        Me.rowImage.Controls.Add(Me.tblImage)
        Me.rowImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rowImage.Location = New System.Drawing.Point(2, 2)
        Me.rowImage.Margin = New System.Windows.Forms.Padding(0)
        Me.rowImage.Name = "rowImage"
        Me.rowImage.Size = New System.Drawing.Size(437, 89)
        Me.rowImage.TabIndex = 0
        '
        'tblImage
        '
        Me.tblImage.ColumnCount = 1
        Me.tblImage.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblImage.Controls.Add(Me.pnlImagePath, 0, 0)
        Me.tblImage.Controls.Add(Me.picImagePreview, 0, 1)
        Me.tblImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblImage.Location = New System.Drawing.Point(0, 0)
        Me.tblImage.Margin = New System.Windows.Forms.Padding(2)
        Me.tblImage.Name = "tblImage"
        Me.tblImage.RowCount = 2
        Me.tblImage.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.tblImage.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblImage.Size = New System.Drawing.Size(437, 89)
        Me.tblImage.TabIndex = 0
        '
        'pnlImagePath
        '
        Me.pnlImagePath.ColumnCount = 2
        Me.pnlImagePath.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.pnlImagePath.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlImagePath.Controls.Add(Me.btnImageBrowse, 0, 0)
        Me.pnlImagePath.Controls.Add(Me.txtImageSrc, 1, 0)
        Me.pnlImagePath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlImagePath.Location = New System.Drawing.Point(0, 0)
        Me.pnlImagePath.Margin = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlImagePath.Name = "pnlImagePath"
        Me.pnlImagePath.RowCount = 1
        Me.pnlImagePath.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlImagePath.Size = New System.Drawing.Size(437, 33)
        Me.pnlImagePath.TabIndex = 1
        '
        'btnImageBrowse
        '
        Me.btnImageBrowse.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.btnImageBrowse.AutoSize = True
        Me.btnImageBrowse.Location = New System.Drawing.Point(0, 3)
        Me.btnImageBrowse.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.btnImageBrowse.Name = "btnImageBrowse"
        Me.btnImageBrowse.Size = New System.Drawing.Size(78, 26)
        Me.btnImageBrowse.TabIndex = 0
        Me.btnImageBrowse.Text = "Browse…"
        Me.btnImageBrowse.UseVisualStyleBackColor = True
        '
        'txtImageSrc
        '
        Me.txtImageSrc.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtImageSrc.Location = New System.Drawing.Point(86, 7)
        Me.txtImageSrc.Margin = New System.Windows.Forms.Padding(0, 7, 0, 7)
        Me.txtImageSrc.Name = "txtImageSrc"
        Me.txtImageSrc.Size = New System.Drawing.Size(351, 20)
        Me.txtImageSrc.TabIndex = 1
        '
        'picImagePreview
        '
        Me.picImagePreview.BackColor = System.Drawing.SystemColors.ControlLight
        Me.picImagePreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picImagePreview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picImagePreview.Location = New System.Drawing.Point(0, 36)
        Me.picImagePreview.Margin = New System.Windows.Forms.Padding(0)
        Me.picImagePreview.Name = "picImagePreview"
        Me.picImagePreview.Size = New System.Drawing.Size(437, 53)
        Me.picImagePreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picImagePreview.TabIndex = 0
        Me.picImagePreview.TabStop = False
        '
        'tabPageWoInput
        '
        Me.tabPageWoInput.Controls.Add(Me.rowInput)
        Me.tabPageWoInput.Location = New System.Drawing.Point(4, 22)
        Me.tabPageWoInput.Margin = New System.Windows.Forms.Padding(2)
        Me.tabPageWoInput.Name = "tabPageWoInput"
        Me.tabPageWoInput.Padding = New System.Windows.Forms.Padding(2)
        Me.tabPageWoInput.Size = New System.Drawing.Size(441, 93)
        Me.tabPageWoInput.TabIndex = 2
        Me.tabPageWoInput.Text = "Input"
        Me.tabPageWoInput.UseVisualStyleBackColor = True
        '
        'rowInput
        '
        Me.rowInput.Controls.Add(Me.tblInput)
        Me.rowInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rowInput.Location = New System.Drawing.Point(2, 2)
        Me.rowInput.Margin = New System.Windows.Forms.Padding(0)
        Me.rowInput.Name = "rowInput"
        Me.rowInput.Size = New System.Drawing.Size(437, 89)
        Me.rowInput.TabIndex = 0
        '
        'tblInput
        '
        Me.tblInput.ColumnCount = 6
        Me.tblInput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblInput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 98.0!))
        Me.tblInput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblInput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.tblInput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblInput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 274.0!))
        Me.tblInput.Controls.Add(Me.lblInType, 0, 0)
        Me.tblInput.Controls.Add(Me.cboInType, 1, 0)
        Me.tblInput.Controls.Add(Me.lblInMin, 2, 0)
        Me.tblInput.Controls.Add(Me.txtInMin, 3, 0)
        Me.tblInput.Controls.Add(Me.lblInMax, 4, 0)
        Me.tblInput.Controls.Add(Me.txtInMax, 5, 0)
        Me.tblInput.Controls.Add(Me.chkInRequired, 0, 1)
        Me.tblInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblInput.Location = New System.Drawing.Point(0, 0)
        Me.tblInput.Margin = New System.Windows.Forms.Padding(2)
        Me.tblInput.Name = "tblInput"
        Me.tblInput.RowCount = 2
        Me.tblInput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.tblInput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.tblInput.Size = New System.Drawing.Size(437, 89)
        Me.tblInput.TabIndex = 0
        '
        'lblInType
        '
        Me.lblInType.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblInType.AutoSize = True
        Me.lblInType.Location = New System.Drawing.Point(2, 7)
        Me.lblInType.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInType.Name = "lblInType"
        Me.lblInType.Size = New System.Drawing.Size(31, 13)
        Me.lblInType.TabIndex = 0
        Me.lblInType.Text = "Type"
        '
        'cboInType
        '
        Me.cboInType.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.cboInType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInType.Location = New System.Drawing.Point(37, 3)
        Me.cboInType.Margin = New System.Windows.Forms.Padding(2)
        Me.cboInType.Name = "cboInType"
        Me.cboInType.Size = New System.Drawing.Size(91, 21)
        Me.cboInType.TabIndex = 1
        '
        'lblInMin
        '
        Me.lblInMin.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblInMin.AutoSize = True
        Me.lblInMin.Location = New System.Drawing.Point(135, 7)
        Me.lblInMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInMin.Name = "lblInMin"
        Me.lblInMin.Size = New System.Drawing.Size(24, 13)
        Me.lblInMin.TabIndex = 2
        Me.lblInMin.Text = "Min"
        '
        'txtInMin
        '
        Me.txtInMin.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.txtInMin.Location = New System.Drawing.Point(163, 4)
        Me.txtInMin.Margin = New System.Windows.Forms.Padding(2)
        Me.txtInMin.Name = "txtInMin"
        Me.txtInMin.Size = New System.Drawing.Size(56, 20)
        Me.txtInMin.TabIndex = 3
        '
        'lblInMax
        '
        Me.lblInMax.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblInMax.AutoSize = True
        Me.lblInMax.Location = New System.Drawing.Point(223, 7)
        Me.lblInMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInMax.Name = "lblInMax"
        Me.lblInMax.Size = New System.Drawing.Size(27, 13)
        Me.lblInMax.TabIndex = 4
        Me.lblInMax.Text = "Max"
        '
        'txtInMax
        '
        Me.txtInMax.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.txtInMax.Location = New System.Drawing.Point(254, 4)
        Me.txtInMax.Margin = New System.Windows.Forms.Padding(2)
        Me.txtInMax.Name = "txtInMax"
        Me.txtInMax.Size = New System.Drawing.Size(56, 20)
        Me.txtInMax.TabIndex = 5
        '
        'chkInRequired
        '
        Me.chkInRequired.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkInRequired.AutoSize = True
        Me.tblInput.SetColumnSpan(Me.chkInRequired, 6)
        Me.chkInRequired.Location = New System.Drawing.Point(2, 51)
        Me.chkInRequired.Margin = New System.Windows.Forms.Padding(2, 5, 2, 2)
        Me.chkInRequired.Name = "chkInRequired"
        Me.chkInRequired.Size = New System.Drawing.Size(69, 17)
        Me.chkInRequired.TabIndex = 6
        Me.chkInRequired.Text = "Required"
        Me.chkInRequired.UseVisualStyleBackColor = True
        '
        'tabPageWoCheckbox
        '
        Me.tabPageWoCheckbox.Controls.Add(Me.rowCheckboxExtra)
        Me.tabPageWoCheckbox.Location = New System.Drawing.Point(4, 22)
        Me.tabPageWoCheckbox.Margin = New System.Windows.Forms.Padding(2)
        Me.tabPageWoCheckbox.Name = "tabPageWoCheckbox"
        Me.tabPageWoCheckbox.Padding = New System.Windows.Forms.Padding(2)
        Me.tabPageWoCheckbox.Size = New System.Drawing.Size(441, 93)
        Me.tabPageWoCheckbox.TabIndex = 3
        Me.tabPageWoCheckbox.Text = "Checkbox"
        Me.tabPageWoCheckbox.UseVisualStyleBackColor = True
        '
        'rowCheckboxExtra
        '
        Me.rowCheckboxExtra.Controls.Add(Me.chkCbRequireAck)
        Me.rowCheckboxExtra.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rowCheckboxExtra.Location = New System.Drawing.Point(2, 2)
        Me.rowCheckboxExtra.Margin = New System.Windows.Forms.Padding(0)
        Me.rowCheckboxExtra.Name = "rowCheckboxExtra"
        Me.rowCheckboxExtra.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.rowCheckboxExtra.Size = New System.Drawing.Size(437, 89)
        Me.rowCheckboxExtra.TabIndex = 0
        '
        'chkCbRequireAck
        '
        Me.chkCbRequireAck.AutoSize = True
        Me.chkCbRequireAck.Dock = System.Windows.Forms.DockStyle.Top
        Me.chkCbRequireAck.Location = New System.Drawing.Point(0, 3)
        Me.chkCbRequireAck.Margin = New System.Windows.Forms.Padding(2)
        Me.chkCbRequireAck.Name = "chkCbRequireAck"
        Me.chkCbRequireAck.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.chkCbRequireAck.Size = New System.Drawing.Size(437, 21)
        Me.chkCbRequireAck.TabIndex = 0
        Me.chkCbRequireAck.Text = "Require acknowledgment to proceed"
        Me.chkCbRequireAck.UseVisualStyleBackColor = True
        '
        'tabPageWoSelect
        '
        Me.tabPageWoSelect.Controls.Add(Me.rowSelectExtra)
        Me.tabPageWoSelect.Location = New System.Drawing.Point(4, 22)
        Me.tabPageWoSelect.Margin = New System.Windows.Forms.Padding(2)
        Me.tabPageWoSelect.Name = "tabPageWoSelect"
        Me.tabPageWoSelect.Padding = New System.Windows.Forms.Padding(2)
        Me.tabPageWoSelect.Size = New System.Drawing.Size(441, 93)
        Me.tabPageWoSelect.TabIndex = 4
        Me.tabPageWoSelect.Text = "Select"
        Me.tabPageWoSelect.UseVisualStyleBackColor = True
        '
        'rowSelectExtra
        '
        Me.rowSelectExtra.Controls.Add(Me.tblSelectExtra)
        Me.rowSelectExtra.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rowSelectExtra.Location = New System.Drawing.Point(2, 2)
        Me.rowSelectExtra.Margin = New System.Windows.Forms.Padding(0)
        Me.rowSelectExtra.Name = "rowSelectExtra"
        Me.rowSelectExtra.Size = New System.Drawing.Size(437, 89)
        Me.rowSelectExtra.TabIndex = 0
        '
        'tblSelectExtra
        '
        Me.tblSelectExtra.ColumnCount = 1
        Me.tblSelectExtra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblSelectExtra.Controls.Add(Me.chkSelRequired, 0, 0)
        Me.tblSelectExtra.Controls.Add(Me.lblSelLookupList, 0, 1)
        Me.tblSelectExtra.Controls.Add(Me.cboSelLookupList, 0, 2)
        Me.tblSelectExtra.Controls.Add(Me.lblSelOpts, 0, 3)
        Me.tblSelectExtra.Controls.Add(Me.txtSelOptions, 0, 4)
        Me.tblSelectExtra.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblSelectExtra.Location = New System.Drawing.Point(0, 0)
        Me.tblSelectExtra.Margin = New System.Windows.Forms.Padding(2)
        Me.tblSelectExtra.Name = "tblSelectExtra"
        Me.tblSelectExtra.RowCount = 5
        Me.tblSelectExtra.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblSelectExtra.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblSelectExtra.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblSelectExtra.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblSelectExtra.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblSelectExtra.Size = New System.Drawing.Size(437, 89)
        Me.tblSelectExtra.TabIndex = 0
        '
        'chkSelRequired
        '
        Me.chkSelRequired.AutoSize = True
        Me.chkSelRequired.Location = New System.Drawing.Point(2, 2)
        Me.chkSelRequired.Margin = New System.Windows.Forms.Padding(2)
        Me.chkSelRequired.Name = "chkSelRequired"
        Me.chkSelRequired.Size = New System.Drawing.Size(69, 17)
        Me.chkSelRequired.TabIndex = 0
        Me.chkSelRequired.Text = "Required"
        Me.chkSelRequired.UseVisualStyleBackColor = True
        '
        'lblSelLookupList
        '
        Me.lblSelLookupList.AutoSize = True
        Me.lblSelLookupList.Location = New System.Drawing.Point(2, 21)
        Me.lblSelLookupList.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.lblSelLookupList.Name = "lblSelLookupList"
        Me.lblSelLookupList.Size = New System.Drawing.Size(268, 13)
        Me.lblSelLookupList.TabIndex = 1
        Me.lblSelLookupList.Text = "Lookup list (IdLookups.xml — LOOKUPLIST description)"
        '
        'cboSelLookupList
        '
        Me.cboSelLookupList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSelLookupList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSelLookupList.FormattingEnabled = True
        Me.cboSelLookupList.Location = New System.Drawing.Point(2, 36)
        Me.cboSelLookupList.Margin = New System.Windows.Forms.Padding(2, 0, 2, 5)
        Me.cboSelLookupList.Name = "cboSelLookupList"
        Me.cboSelLookupList.Size = New System.Drawing.Size(433, 21)
        Me.cboSelLookupList.TabIndex = 2
        '
        'lblSelOpts
        '
        Me.lblSelOpts.AutoSize = True
        Me.lblSelOpts.Location = New System.Drawing.Point(2, 62)
        Me.lblSelOpts.Margin = New System.Windows.Forms.Padding(2, 0, 2, 3)
        Me.lblSelOpts.Name = "lblSelOpts"
        Me.lblSelOpts.Size = New System.Drawing.Size(162, 13)
        Me.lblSelOpts.TabIndex = 3
        Me.lblSelOpts.Text = "Inline options (one value per line)"
        '
        'txtSelOptions
        '
        Me.txtSelOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSelOptions.Location = New System.Drawing.Point(2, 78)
        Me.txtSelOptions.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.txtSelOptions.Multiline = True
        Me.txtSelOptions.Name = "txtSelOptions"
        Me.txtSelOptions.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSelOptions.Size = New System.Drawing.Size(433, WM_SETREDRAW)
        Me.txtSelOptions.TabIndex = 4
        '
        'tabPageWoButton
        '
        Me.tabPageWoButton.Controls.Add(Me.rowButtonExtra)
        Me.tabPageWoButton.Location = New System.Drawing.Point(4, 22)
        Me.tabPageWoButton.Margin = New System.Windows.Forms.Padding(2)
        Me.tabPageWoButton.Name = "tabPageWoButton"
        Me.tabPageWoButton.Padding = New System.Windows.Forms.Padding(2)
        Me.tabPageWoButton.Size = New System.Drawing.Size(441, 93)
        Me.tabPageWoButton.TabIndex = 5
        Me.tabPageWoButton.Text = "Button"
        Me.tabPageWoButton.UseVisualStyleBackColor = True
        '
        'rowButtonExtra
        '
        Me.rowButtonExtra.Controls.Add(Me.tblButtonExtra)
        Me.rowButtonExtra.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rowButtonExtra.Location = New System.Drawing.Point(2, 2)
        Me.rowButtonExtra.Margin = New System.Windows.Forms.Padding(0)
        Me.rowButtonExtra.Name = "rowButtonExtra"
        Me.rowButtonExtra.Size = New System.Drawing.Size(437, 89)
        Me.rowButtonExtra.TabIndex = 0
        '
        'tblButtonExtra
        '
        Me.tblButtonExtra.ColumnCount = 2
        Me.tblButtonExtra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.tblButtonExtra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblButtonExtra.Controls.Add(Me.lblBtAction, 0, 0)
        Me.tblButtonExtra.Controls.Add(Me.txtBtAction, 1, 0)
        Me.tblButtonExtra.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblButtonExtra.Location = New System.Drawing.Point(0, 0)
        Me.tblButtonExtra.Margin = New System.Windows.Forms.Padding(2)
        Me.tblButtonExtra.Name = "tblButtonExtra"
        Me.tblButtonExtra.RowCount = 1
        Me.tblButtonExtra.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblButtonExtra.Size = New System.Drawing.Size(437, 89)
        Me.tblButtonExtra.TabIndex = 0
        '
        'lblBtAction
        '
        Me.lblBtAction.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblBtAction.AutoSize = True
        Me.lblBtAction.Location = New System.Drawing.Point(2, 38)
        Me.lblBtAction.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBtAction.Name = "lblBtAction"
        Me.lblBtAction.Size = New System.Drawing.Size(37, 13)
        Me.lblBtAction.TabIndex = 0
        Me.lblBtAction.Text = "Action"
        '
        'txtBtAction
        '
        Me.txtBtAction.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBtAction.Location = New System.Drawing.Point(77, 7)
        Me.txtBtAction.Margin = New System.Windows.Forms.Padding(2, 7, 2, 7)
        Me.txtBtAction.Name = "txtBtAction"
        Me.txtBtAction.Size = New System.Drawing.Size(358, 20)
        Me.txtBtAction.TabIndex = 1
        '
        'pnlNoElementSelected
        '
        Me.pnlNoElementSelected.Controls.Add(Me.lblNoElement)
        Me.pnlNoElementSelected.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNoElementSelected.Location = New System.Drawing.Point(8, 5)
        Me.pnlNoElementSelected.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlNoElementSelected.Name = "pnlNoElementSelected"
        Me.pnlNoElementSelected.Padding = New System.Windows.Forms.Padding(6, 13, 6, 13)
        Me.pnlNoElementSelected.Size = New System.Drawing.Size(467, 214)
        Me.pnlNoElementSelected.TabIndex = 2
        '
        'lblNoElement
        '
        Me.lblNoElement.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblNoElement.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblNoElement.Location = New System.Drawing.Point(6, 13)
        Me.lblNoElement.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblNoElement.Name = "lblNoElement"
        Me.lblNoElement.Size = New System.Drawing.Size(455, 188)
        Me.lblNoElement.TabIndex = 0
        Me.lblNoElement.Text = "Select an element in the list to edit its properties."
        Me.lblNoElement.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblPropsTitle
        '
        Me.lblPropsTitle.AutoSize = True
        Me.lblPropsTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblPropsTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblPropsTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblPropsTitle.Margin = New System.Windows.Forms.Padding(0, 0, 0, 6)
        Me.lblPropsTitle.Name = "lblPropsTitle"
        Me.lblPropsTitle.Padding = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.lblPropsTitle.Size = New System.Drawing.Size(114, 19)
        Me.lblPropsTitle.TabIndex = 2
        Me.lblPropsTitle.Text = "Element properties"
        Me.lblPropsTitle.Visible = False
        '
        'toolbar
        '
        Me.toolbar.AutoSize = True
        Me.toolbar.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.toolbar.Controls.Add(Me.btnSave)
        Me.toolbar.Controls.Add(Me.btnPreview)
        Me.toolbar.Controls.Add(Me.lblValidation)
        Me.toolbar.Controls.Add(Me.lblStatus)
        Me.toolbar.Dock = System.Windows.Forms.DockStyle.Top
        Me.toolbar.Location = New System.Drawing.Point(0, 0)
        Me.toolbar.Name = "toolbar"
        Me.toolbar.Padding = New System.Windows.Forms.Padding(6)
        Me.toolbar.Size = New System.Drawing.Size(1027, 42)
        Me.toolbar.TabIndex = 1
        Me.toolbar.WrapContents = False
        '
        'btnSave
        '
        Me.btnSave.AutoSize = True
        Me.btnSave.Enabled = False
        Me.btnSave.Location = New System.Drawing.Point(6, 8)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(0, 2, 12, 2)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 26)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnPreview
        '
        Me.btnPreview.AutoSize = True
        Me.btnPreview.Location = New System.Drawing.Point(93, 8)
        Me.btnPreview.Margin = New System.Windows.Forms.Padding(0, 2, 12, 2)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(129, 26)
        Me.btnPreview.TabIndex = 1
        Me.btnPreview.Text = "Preview in browser"
        Me.btnPreview.UseVisualStyleBackColor = True
        '
        'lblValidation
        '
        Me.lblValidation.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblValidation.AutoSize = True
        Me.lblValidation.ForeColor = System.Drawing.Color.DimGray
        Me.lblValidation.Location = New System.Drawing.Point(242, 14)
        Me.lblValidation.Margin = New System.Windows.Forms.Padding(8, 8, 16, 8)
        Me.lblValidation.MaximumSize = New System.Drawing.Size(420, 0)
        Me.lblValidation.Name = "lblValidation"
        Me.lblValidation.Size = New System.Drawing.Size(13, 13)
        Me.lblValidation.TabIndex = 2
        Me.lblValidation.Text = "—"
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblStatus.AutoSize = True
        Me.lblStatus.ForeColor = System.Drawing.Color.DimGray
        Me.lblStatus.Location = New System.Drawing.Point(271, 14)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(0, 8, 3, 8)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 13)
        Me.lblStatus.TabIndex = 3
        '
        'AdministrationWorkOrderDesigner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1027, 557)
        Me.Controls.Add(Me.mainSplit)
        Me.Controls.Add(Me.toolbar)
        Me.MinimumSize = New System.Drawing.Size(819, 558)
        Me.Name = "AdministrationWorkOrderDesigner"
        Me.Text = "Work Order Designer"
        Me.ctxWorkOrders.ResumeLayout(False)
        Me.mainSplit.Panel1.ResumeLayout(False)
        Me.mainSplit.Panel2.ResumeLayout(False)
        CType(Me.mainSplit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mainSplit.ResumeLayout(False)
        Me.leftPanel.ResumeLayout(False)
        Me.leftLayout.ResumeLayout(False)
        Me.leftLayout.PerformLayout()
        Me.leftBtnGrid.ResumeLayout(False)
        Me.rightSplit.Panel1.ResumeLayout(False)
        Me.rightSplit.Panel2.ResumeLayout(False)
        CType(Me.rightSplit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.rightSplit.ResumeLayout(False)
        Me.topRight.ResumeLayout(False)
        Me.topRight.PerformLayout()
        Me.tblDefinitionLeft.ResumeLayout(False)
        Me.tblDefinitionLeft.PerformLayout()
        Me.tblPagesRight.ResumeLayout(False)
        Me.tblPagesRight.PerformLayout()
        Me.pageRowLayout.ResumeLayout(False)
        Me.pageTitleRow.ResumeLayout(False)
        Me.pageTitleRow.PerformLayout()
        Me.pageButtonsCol.ResumeLayout(False)
        Me.bottomSplit.Panel1.ResumeLayout(False)
        Me.bottomSplit.Panel2.ResumeLayout(False)
        CType(Me.bottomSplit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.bottomSplit.ResumeLayout(False)
        Me.pnlElements.ResumeLayout(False)
        Me.pnlElements.PerformLayout()
        Me.elemToolsTop.ResumeLayout(False)
        Me.elemToolsTop.PerformLayout()
        Me.elemToolsBottom.ResumeLayout(False)
        Me.elemToolsBottom.PerformLayout()
        Me.pnlProps.ResumeLayout(False)
        Me.pnlProps.PerformLayout()
        Me.propsScroll.ResumeLayout(False)
        Me.grpElementEditor.ResumeLayout(False)
        Me.tblElementEditorRoot.ResumeLayout(False)
        Me.tblElementEditorRoot.PerformLayout()
        Me.pnlElementSharedHost.ResumeLayout(False)
        Me.pnlElementSharedHost.PerformLayout()
        Me.rowSharedIdLabel.ResumeLayout(False)
        Me.rowSharedIdLabel.PerformLayout()
        Me.tabElementEditor.ResumeLayout(False)
        Me.tabPageWoText.ResumeLayout(False)
        Me.rowText.ResumeLayout(False)
        Me.tabPageWoImage.ResumeLayout(False)
        Me.rowImage.ResumeLayout(False)
        Me.tblImage.ResumeLayout(False)
        Me.pnlImagePath.ResumeLayout(False)
        Me.pnlImagePath.PerformLayout()
        CType(Me.picImagePreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabPageWoInput.ResumeLayout(False)
        Me.rowInput.ResumeLayout(False)
        Me.tblInput.ResumeLayout(False)
        Me.tblInput.PerformLayout()
        Me.tabPageWoCheckbox.ResumeLayout(False)
        Me.rowCheckboxExtra.ResumeLayout(False)
        Me.rowCheckboxExtra.PerformLayout()
        Me.tabPageWoSelect.ResumeLayout(False)
        Me.rowSelectExtra.ResumeLayout(False)
        Me.tblSelectExtra.ResumeLayout(False)
        Me.tblSelectExtra.PerformLayout()
        Me.tabPageWoButton.ResumeLayout(False)
        Me.rowButtonExtra.ResumeLayout(False)
        Me.tblButtonExtra.ResumeLayout(False)
        Me.tblButtonExtra.PerformLayout()
        Me.pnlNoElementSelected.ResumeLayout(False)
        Me.toolbar.ResumeLayout(False)
        Me.toolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
