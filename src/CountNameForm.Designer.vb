Imports System.Windows.Forms

Partial Public Class CountNameForm
    Inherits Form

    Private ReadOnly cboName As New ComboBox
    Private ReadOnly chkMerge As New CheckBox
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button
End Class
