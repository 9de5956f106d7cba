Partial Class SignatureForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtName As New TextBox
    Private ReadOnly tabs As New TabControl
    Private ReadOnly tabDraw As New TabPage
    Private ReadOnly tabType As New TabPage
    Private ReadOnly tabImage As New TabPage

    ' Draw tab.
    Private ReadOnly pad As SignaturePad
    Private ReadOnly btnClear As Button
    Private ReadOnly cboInk As ComboBox

    ' Type tab.
    Private ReadOnly txtTyped As TextBox
    Private ReadOnly cboFont As ComboBox
    Private ReadOnly picTyped As PictureBox

    ' Image tab.
    Private ReadOnly btnLoad As Button
    Private ReadOnly trkThreshold As TrackBar
    Private ReadOnly picImage As PictureBox

    Private ReadOnly btnAction As Button
    Private ReadOnly btnCancel As New Button
End Class
