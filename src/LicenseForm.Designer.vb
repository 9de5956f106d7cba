Partial Class LicenseForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblStatus As New Label()
    Private ReadOnly pnlStatus As New Panel()
    Private ReadOnly txtName As New TextBox()
    Private ReadOnly txtEmail As New TextBox()
    Private ReadOnly txtKey As New TextBox()
    Private ReadOnly btnBuy As New Button()
    Private ReadOnly btnActivate As New Button()
    Private ReadOnly btnClose As New Button()
End Class
