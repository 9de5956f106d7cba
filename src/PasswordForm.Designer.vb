Partial Class PasswordForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblMessage As New System.Windows.Forms.Label()
    Private ReadOnly lblError As New System.Windows.Forms.Label()
    Private ReadOnly txtPassword As New System.Windows.Forms.TextBox()
    Private ReadOnly txtConfirm As New System.Windows.Forms.TextBox()
    Private ReadOnly chkShow As New System.Windows.Forms.CheckBox()
    Private ReadOnly btnAction As New System.Windows.Forms.Button()
    Private ReadOnly btnCancel As New System.Windows.Forms.Button()

End Class
