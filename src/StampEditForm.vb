''' <summary>
''' スタンプオブジェクトの編集ダイアログ。
''' </summary>
Public Class StampEditForm

    ''' <summary>
    ''' Holds the colour picked in this dialog; it reaches the stamp only when ApplyTo runs, so
    ''' cancelling the colour picker or the dialog leaves the stamp's colour unchanged.
    ''' </summary>
    Private _color As Color

    ''' <summary>
    ''' Writes the dialog's current values back onto the stamp; until this is called the stamp is
    ''' untouched. Both text fields are trimmed, so the stored values never carry leading or
    ''' trailing spaces.
    ''' </summary>
    Public Sub ApplyTo(stamp As StampObject)
        With stamp
            .StampText = txtText.Text.Trim()
            .ShowSubtitle = chkSubtitle.Checked
            .Subtitle = txtSubtitle.Text.Trim()
            .StampColor = _color
            ' The up-down control yields a Decimal, so it is converted to the stamp's Single
            ' rotation.
            .Rotation = Convert.ToSingle(nudRotation.Value)
        End With
    End Sub

    Public Sub New(stamp As StampObject, Optional baseFont As Font = Nothing)
        ' BuildLayout derives every spacing and width from Font.Height and measured text, so the
        ' font must be set before it runs.
        If baseFont IsNot Nothing Then Font = baseFont   ' ロードやレイアウトより先に適用する
        Text = Localization.Tr("Edit Stamp")
        _color = stamp.StampColor

        ' Null text on the stamp becomes an empty box instead of failing.
        txtText.Text = If(stamp.StampText, "")
        chkSubtitle.Checked = stamp.ShowSubtitle
        txtSubtitle.Text = If(stamp.Subtitle, "")
        ' Minimum and Maximum are set before Value because assigning a Value outside the current
        ' range throws.
        nudRotation.Minimum = 0D
        nudRotation.Maximum = 359D
        ' CInt rounds the angle, and Mod keeps the sign, so the clamp is still needed. For
        ' example, 370 becomes 10, -30 becomes 0, and 359.6 rounds to 360 and becomes 0.
        nudRotation.Value = Math.Max(0, Math.Min(359, CInt(stamp.Rotation) Mod 360))

        BuildLayout()
    End Sub

    Private Sub BuildLayout()
        ' This is the base spacing step for the whole dialog. A font height of 15 gives 5, while 9
        ' gives 3 and is raised to the floor of 4.
        Dim unit As Integer = Math.Max(4, Font.Height \ 3)
        ' Gives the text boxes room for about 36 average characters in the current font.
        Dim fieldWidth As Integer = TextRenderer.MeasureText(New String("x"c, 36), Font).Width
        SuspendLayout()

        SetupDialogWindow()

        For Each box As TextBox In {txtText, txtSubtitle}
            box.Width = fieldWidth
            box.Anchor = AnchorStyles.Left
            box.Margin = New Padding(0, 0, 0, unit)
        Next

        chkSubtitle.Text = Localization.Tr("Show name and date under the text")
        chkSubtitle.AutoSize = True
        chkSubtitle.Margin = New Padding(0, 0, 0, unit)
        ' Keeps the subtitle box usable only while the checkbox is ticked. The next line sets the
        ' starting state because the event fires only on a change.
        AddHandler chkSubtitle.CheckedChanged,
            Sub() txtSubtitle.Enabled = chkSubtitle.Checked
        txtSubtitle.Enabled = chkSubtitle.Checked

        ' The colour swatch scales with the font: a height of 15 and a unit of 5 give 45 by 25
        ' pixels.
        btnColor.Size = New Size(Font.Height * 3, Font.Height + unit * 2)
        btnColor.FlatStyle = FlatStyle.Flat
        btnColor.BackColor = _color
        btnColor.Margin = New Padding(0, 0, 0, unit)
        AddHandler btnColor.Click, AddressOf OnPickColor

        ' 数値入力(0..359度)。
        nudRotation.Width = TextRenderer.MeasureText("0000", Font).Width + unit * 8
        nudRotation.Margin = New Padding(0, 0, 0, unit)

        Dim fieldTable As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        fieldTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        fieldTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' The grid rows are text, the checkbox (which has no label), subtitle, colour and
        ' rotation. Labels go in column 0 and inputs in column 1.
        fieldTable.Controls.Add(FieldLabel(Localization.Tr("Text:"), unit), 0, 0)
        fieldTable.Controls.Add(txtText, 1, 0)
        fieldTable.Controls.Add(chkSubtitle, 1, 1)
        fieldTable.Controls.Add(FieldLabel(Localization.Tr("Name / date:"), unit), 0, 2)
        fieldTable.Controls.Add(txtSubtitle, 1, 2)
        fieldTable.Controls.Add(FieldLabel(Localization.Tr("Color:"), unit), 0, 3)
        fieldTable.Controls.Add(btnColor, 1, 3)

        Dim rotPanel As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .Margin = Padding.Empty
        }
        rotPanel.Controls.Add(nudRotation)
        rotPanel.Controls.Add(New Label() With {
            .Text = Localization.Tr("degrees (clockwise)"),
            .AutoSize = True,
            .Margin = New Padding(unit, unit, 0, 0)
        })
        fieldTable.Controls.Add(FieldLabel(Localization.Tr("Rotation:"), unit), 0, 4)
        fieldTable.Controls.Add(rotPanel, 1, 4)

        ' Wraps the field grid in a white, padded area that sits above the grey footer.
        Dim content As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(unit * 4, unit * 4, unit * 4, unit * 3),
            .Margin = Padding.Empty,
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }
        content.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.Controls.Add(fieldTable, 0, 0)

        ' The caption is set before CreateFooter runs because the footer measures this text to
        ' size both buttons.
        btnAction.Text = "OK"
        AddHandler btnAction.Click, AddressOf OnAction

        Controls.Add(CreateRoot(content, CreateFooter(btnAction, btnCancel, unit)))
        ' Enter goes through OnAction's validation. Esc and the Cancel button close the dialog
        ' through Cancel's own DialogResult.
        AcceptButton = btnAction
        CancelButton = btnCancel

        ' Puts the caret in the main text box when the dialog opens.
        ActiveControl = txtText
        ResumeLayout(True)
    End Sub

    Private Function FieldLabel(caption As String, unit As Integer) As Label
        Return New Label() With {
            .Text = caption,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 0, unit * 2, unit)
        }
    End Function

    ''' <summary>
    ''' Builds the button bar. Both buttons get one shared size: the wider caption plus eight units.
    ''' For example, with a unit of 5, a 50-pixel "Cancel" caption gives 90-pixel buttons.
    ''' </summary>
    Private Function CreateFooter(actionButton As Button, cancelBtn As Button, unit As Integer) As FlowLayoutPanel
        Dim buttonWidth As Integer = Math.Max(
            TextRenderer.MeasureText(Localization.Tr("Cancel"), Font).Width,
            TextRenderer.MeasureText(actionButton.Text, Font).Width) + unit * 8
        Dim buttonHeight As Integer = Font.Height + unit * 3

        For Each btn As Button In {actionButton, cancelBtn}
            btn.AutoSize = False
            btn.Size = New Size(buttonWidth, buttonHeight)
            btn.Margin = New Padding(unit * 2, 0, 0, 0)
            btn.FlatStyle = FlatStyle.Flat
            btn.UseVisualStyleBackColor = False
            btn.Cursor = Cursors.Hand
        Next
        actionButton.BackColor = Color.FromArgb(0, 103, 192)
        actionButton.ForeColor = Color.White
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        actionButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)
        cancelBtn.Text = Localization.Tr("Cancel")
        cancelBtn.BackColor = Color.White
        cancelBtn.ForeColor = Color.Black
        cancelBtn.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        cancelBtn.FlatAppearance.BorderSize = 1
        cancelBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
        cancelBtn.DialogResult = DialogResult.Cancel

        ' With right-to-left flow, the first control added sits at the far right. Cancel is
        ' therefore rightmost, with the action button to its left.
        Dim footer As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(243, 243, 243),
            .Padding = New Padding(unit * 3),
            .Margin = Padding.Empty,
            .WrapContents = False
        }
        footer.Controls.Add(cancelBtn)
        footer.Controls.Add(actionButton)
        Return footer
    End Function

    ''' <summary>
    ''' The fixed, auto-sizing dialog frame lets the form grow or shrink to fit the root panel built
    ''' later.
    ''' </summary>
    Private Sub SetupDialogWindow()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.White
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    ''' <summary>
    ''' Stacks the content above the footer in two auto-sized rows, so the form's height follows the
    ''' fields.
    ''' </summary>
    Private Function CreateRoot(content As Control, footer As Control) As TableLayoutPanel
        Dim root As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0),
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = Color.White
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.Controls.Add(content, 0, 0)
        root.Controls.Add(footer, 0, 1)
        Return root
    End Function

    ''' <summary>
    ''' Opens the full colour picker preset to the current colour. The colour and swatch change only
    ''' when the user confirms with OK.
    ''' </summary>
    Private Sub OnPickColor(sender As Object, e As EventArgs)
        Using dlg As New ColorDialog()
            dlg.FullOpen = True
            dlg.Color = _color
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _color = dlg.Color
                btnColor.BackColor = _color
            End If
        End Using
    End Sub

    Private Sub OnAction(sender As Object, e As EventArgs)
        ' Blank or whitespace-only text is rejected, and the dialog stays open with focus back on
        ' the field.
        If txtText.Text.Trim().Length = 0 Then
            MessageBox.Show(Me, Localization.Tr("Please enter the text of the stamp."),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtText.Focus()
            Return
        End If
        ' The result is set only after validation passes, so the caller sees OK only with
        ' non-empty text.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
