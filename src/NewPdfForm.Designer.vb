Partial Public Class NewPdfForm
    Inherits Form

    Private ReadOnly rbBlank As New RadioButton()
    Private ReadOnly rbImages As New RadioButton()
    Private ReadOnly cboSize As New ComboBox()
    Private ReadOnly cboOrientation As New ComboBox()
    Private ReadOnly nudPages As New NumericUpDown()
    Private ReadOnly lstImages As New ListBox()
    Private ReadOnly btnAdd As New Button()
    Private ReadOnly btnRemove As New Button()
    Private ReadOnly btnUp As New Button()
    Private ReadOnly btnDown As New Button()
    Private ReadOnly chkA4 As New CheckBox()
    Private ReadOnly blankPanel As New TableLayoutPanel()
    Private ReadOnly imagePanel As New TableLayoutPanel()
    Private ReadOnly btnAction As New Button()
    Private ReadOnly btnCancel As New Button()

End Class
