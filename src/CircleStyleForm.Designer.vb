Imports System.Windows.Forms

Partial Public Class CircleStyleForm
    Inherits Form

    Private ReadOnly btnLineColor As New Button
    Private ReadOnly nudLineWidth As New NumericUpDown
    Private ReadOnly chkFill As New CheckBox
    Private ReadOnly btnFillColor As New Button
    Private ReadOnly nudOpacity As New NumericUpDown
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button
End Class
