<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlNoElementSelected As Panel
    Friend WithEvents lblNoElement As Label
    Friend WithEvents grpElementEditor As GroupBox
    Friend WithEvents tblElementEditorRoot As TableLayoutPanel
    Friend WithEvents pnlElementSharedHost As Panel
    Friend WithEvents tabElementEditor As TabControl
    Friend WithEvents tabPageWoText As TabPage
    Friend WithEvents tabPageWoImage As TabPage
    Friend WithEvents tabPageWoInput As TabPage
    Friend WithEvents tabPageWoCheckbox As TabPage
    Friend WithEvents tabPageWoSelect As TabPage
    Friend WithEvents tabPageWoButton As TabPage
    Friend WithEvents rowSharedIdLabel As TableLayoutPanel
    Friend WithEvents lblSharedId As Label
    Friend WithEvents txtSharedId As TextBox
    Friend WithEvents lblSharedLabel As Label
    Friend WithEvents txtSharedLabel As RichTextBox
    Friend WithEvents rowText As Panel
    Friend WithEvents txtTextContent As RichTextBox
    Friend WithEvents rowImage As Panel
    Friend WithEvents tblImage As TableLayoutPanel
    Friend WithEvents pnlImagePath As TableLayoutPanel
    Friend WithEvents btnImageBrowse As Button
    Friend WithEvents txtImageSrc As TextBox
    Friend WithEvents picImagePreview As PictureBox
    Friend WithEvents rowInput As Panel
    Friend WithEvents tblInput As TableLayoutPanel
    Friend WithEvents lblInType As Label
    Friend WithEvents cboInType As ComboBox
    Friend WithEvents lblInMin As Label
    Friend WithEvents txtInMin As TextBox
    Friend WithEvents lblInMax As Label
    Friend WithEvents txtInMax As TextBox
    Friend WithEvents chkInRequired As CheckBox
    Friend WithEvents rowCheckboxExtra As Panel
    Friend WithEvents chkCbRequireAck As CheckBox
    Friend WithEvents rowSelectExtra As Panel
    Friend WithEvents tblSelectExtra As TableLayoutPanel
    Friend WithEvents chkSelRequired As CheckBox
    Friend WithEvents lblSelLookupList As Label
    Friend WithEvents cboSelLookupList As ComboBox
    Friend WithEvents lblSelOpts As Label
    Friend WithEvents txtSelOptions As TextBox
    Friend WithEvents rowButtonExtra As Panel
    Friend WithEvents tblButtonExtra As TableLayoutPanel
    Friend WithEvents lblBtAction As Label
    Friend WithEvents txtBtAction As TextBox
    Friend WithEvents toolbar As FlowLayoutPanel
    Friend WithEvents btnSave As Button
    Friend WithEvents btnPreview As Button
    Friend WithEvents lblValidation As Label
    Friend WithEvents lblStatus As Label
End Class
