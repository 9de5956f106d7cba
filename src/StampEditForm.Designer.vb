Partial Class StampEditForm
    Inherits Form

    Private ReadOnly txtText As New TextBox()
    Private ReadOnly chkSubtitle As New CheckBox()
    Private ReadOnly txtSubtitle As New TextBox()
    Private ReadOnly btnColor As New Button()
    Private ReadOnly nudRotation As New NumericUpDown()
    Private ReadOnly btnAction As New Button()
    Private ReadOnly btnCancel As New Button()

End Class
