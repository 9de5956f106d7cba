Partial Class CombinePdfForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lstFiles As New ListBox()
    Private ReadOnly btnAdd As New Button()
    Private ReadOnly btnRemove As New Button()
    Private ReadOnly btnUp As New Button()
    Private ReadOnly btnDown As New Button()
    Private ReadOnly lblHint As New Label()
    Private ReadOnly btnAction As New Button()
    Private ReadOnly btnCancel As New Button()
End Class
