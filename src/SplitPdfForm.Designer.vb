Partial Public Class SplitPdfForm
    Inherits Form

    Private ReadOnly rbEveryPage As New RadioButton()
    Private ReadOnly rbEveryN As New RadioButton()
    Private ReadOnly nudPagesPerFile As New NumericUpDown()
    Private ReadOnly rbRanges As New RadioButton()
    Private ReadOnly txtRanges As New TextBox()
    Private ReadOnly lblHint As New Label()
    Private ReadOnly btnAction As New Button()
    Private ReadOnly btnCancel As New Button()
End Class
