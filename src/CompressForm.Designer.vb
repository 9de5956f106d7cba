Imports System.Windows.Forms

Partial Class CompressForm
    Inherits Form

    Private ReadOnly rbHigh As New RadioButton()
    Private ReadOnly rbMedium As New RadioButton()
    Private ReadOnly rbSmall As New RadioButton()
    Private ReadOnly btnAction As New Button()
    Private ReadOnly btnCancel As New Button()

End Class
