Partial Public Class CalibrateForm
    Inherits Form

    Private ReadOnly nudValue As New NumericUpDown
    Private ReadOnly cboUnit As New ComboBox
    Private ReadOnly lblResult As New Label
    Private ReadOnly chkApplyPage As New CheckBox
    Private ReadOnly rbThisPage As New RadioButton
    Private ReadOnly rbAllPages As New RadioButton
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button
End Class
