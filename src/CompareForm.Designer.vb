Partial Class CompareForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly toolbar As New FlowLayoutPanel()
    Private ReadOnly nudNewPage As New NumericUpDown()
    Private ReadOnly nudOldPage As New NumericUpDown()
    Private ReadOnly cboQuality As New ComboBox()
    Private ReadOnly chkTolerance As New CheckBox()
    Private ReadOnly chkFaint As New CheckBox()
    Private ReadOnly cboShow As New ComboBox()
    Private ReadOnly btnSave As New Button()
    Private ReadOnly lblStatus As New Label()

    Private ReadOnly canvas As New CompareCanvas()

End Class
