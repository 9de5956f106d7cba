Partial Public Class PageSelectionForm
    Inherits Form

    Private ReadOnly rbCurrentPage As New RadioButton()
    Private ReadOnly rbAllPages As New RadioButton()
    Private ReadOnly rbPages As New RadioButton()
    Private ReadOnly txtPages As New TextBox()
    Private ReadOnly lblHint As New Label()
    Private ReadOnly btnAction As New Button()
    Private ReadOnly btnCancel As New Button()
    Private ReadOnly cboImageFormat As New ComboBox()
    Private ReadOnly cboImageDpi As New ComboBox()
End Class
