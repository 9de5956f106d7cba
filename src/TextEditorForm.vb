' Rebuilds the text editor dialog in code when it loads, replacing the designer controls with a
' padded text box above a grey button footer, all sized from the form font. OnLoad calls the base
' first, which raises Load, so the layout is built before the whole control tree is translated.
' Callers pass text in and read it back through EditorText. The dialog ends with OK from the OK
' button or Ctrl+Enter, and with Cancel from the Cancel button or Escape.
#If WINDOWS Then
Public Class TextEditorForm
    ' Ensures the layout is applied only once.
    Private _modernLayoutApplied As Boolean = False

    Private Sub TextEditorForm_Load_Layout(ByVal sender As Object, ByVal e As EventArgs) _
    Handles MyBase.Load
        ApplyModernLayout()
    End Sub

    ' Replaces the designer-created appearance with a code-driven, modern look.
    ' Button size, padding and window size are derived from the form Font.
    Private Sub ApplyModernLayout()
        If _modernLayoutApplied Then Return
        _modernLayoutApplied = True

        ' With a font 15 pixels high, p is 5. Fonts under 12 pixels high fall back to the minimum
        ' of 4.
        Dim p As Integer = Math.Max(4, Font.Height \ 3)
        Dim whiteBack = Color.White
        Dim footerColor = Color.FromArgb(243, 243, 243)
        ' Both buttons get the width of the translated Cancel text plus 8p. For example, text 45
        ' pixels wide with p = 5 gives 85.
        Dim btnWidth As Integer = TextRenderer.MeasureText(Localization.Tr("Cancel"), Font).Width + p * 8
        Dim btnHeight As Integer = Font.Height + p * 3

        SuspendLayout()
        ' The existing txtText, btnOK and btnCancel are reused and re-added below inside new
        ' containers.
        Controls.Clear()

        ' Form chrome.
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = whiteBack
        Padding = System.Windows.Forms.Padding.Empty

        AcceptButton = Nothing
        ' Escape triggers Cancel. AcceptButton is cleared so that Enter still inserts a line break
        ' in the multiline text box.
        CancelButton = btnCancel

        ' Text box fills a padded "Text" GroupBox.
        txtText.Multiline = True
        txtText.AcceptsReturn = True
        txtText.AcceptsTab = True
        txtText.WordWrap = True
        txtText.ScrollBars = ScrollBars.Vertical
        txtText.BorderStyle = BorderStyle.FixedSingle
        txtText.Dock = DockStyle.Fill
        txtText.Margin = System.Windows.Forms.Padding.Empty

        Dim groupBox As New GroupBox() With {
            .Text = Localization.Tr("Text"),
            .Dock = DockStyle.Fill,
            .Padding = New System.Windows.Forms.Padding(p * 2)
        }
        groupBox.Controls.Add(txtText)

        Dim textPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = whiteBack,
            .Padding = New System.Windows.Forms.Padding(p * 3, p * 3, p * 3, p * 2)
        }
        textPanel.Controls.Add(groupBox)

        ' Buttons: sizes based on the Font, modern colours and flat style.
        btnOK.Text = "OK"
        btnCancel.Text = Localization.Tr("Cancel")
        btnOK.DialogResult = DialogResult.OK
        btnCancel.DialogResult = DialogResult.Cancel

        For Each b In New Button() {btnOK, btnCancel}
            b.AutoSize = False
            b.Size = New Size(btnWidth, btnHeight)
            b.Margin = New System.Windows.Forms.Padding(p * 2, 0, 0, 0)
            b.FlatStyle = FlatStyle.Flat
            b.UseVisualStyleBackColor = False
            b.Cursor = Cursors.Hand
            b.Anchor = AnchorStyles.None
        Next

        ' OK button: blue, white text. Cancel: neutral white with grey border.
        btnOK.BackColor = Color.FromArgb(0, 103, 192)
        btnOK.ForeColor = Color.White
        btnOK.FlatAppearance.BorderSize = 0
        btnOK.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        btnOK.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)
        btnCancel.BackColor = Color.White
        btnCancel.ForeColor = Color.Black
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        btnCancel.FlatAppearance.BorderSize = 1
        btnCancel.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)

        ' Button footer.
        Dim footer As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Bottom,
            .Height = btnHeight + p * 6,
            .BackColor = footerColor,
            .Padding = New System.Windows.Forms.Padding(p * 3, p * 3, p * 3, p * 3),
            .WrapContents = False
        }
        ' With right-to-left flow, the first control added sits at the right edge. Cancel ends up
        ' rightmost, OK to its left, and the hint left of OK.
        footer.Controls.Add(btnCancel)
        footer.Controls.Add(btnOK)

        ' The top margin centres the one-line hint beside the buttons. With p = 5 and a 15-pixel
        ' font, btnHeight is 30 and the margin is 7.
        Dim hint As New Label() With {
            .Text = Localization.Tr("Ctrl+Enter = OK"),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(120, 120, 120),
            .Margin = New System.Windows.Forms.Padding(0, (btnHeight - Font.Height) \ 2, p * 4, 0)
        }
        footer.Controls.Add(hint)

        ' The Fill panel is added before the Bottom footer, so the footer is docked first and the
        ' panel fills only the space above it.
        Controls.Add(textPanel)
        Controls.Add(footer)

        ' Wide window so that lines of about 60 characters fit without horizontal scrolling.
        Dim w As Integer = TextRenderer.MeasureText(New String("x"c, 60), Font).Width
        Dim h As Integer = Font.Height * 8
        ' With p = 5 and a 15-pixel font, h is 120 and the footer is 60 high, so the client height
        ' is 120 + 60 + 70 = 250.
        ClientSize = New Size(w + p * 12, h + footer.Height + p * 14)
        ' Height is read after ClientSize is set. The minimum keeps the footer and chrome but
        ' shrinks the text area to three lines.
        MinimumSize = New Size(btnWidth * 3 + p * 20, Height - h + Font.Height * 3)

        ' Tab indexes are relative to each container: text first, then the footer with OK before
        ' Cancel.
        textPanel.TabIndex = 0
        footer.TabIndex = 1
        txtText.TabIndex = 0
        btnOK.TabIndex = 0
        btnCancel.TabIndex = 1
        ActiveControl = txtText

        ResumeLayout(True)
    End Sub

    ' Ctrl+Enter shortcut in the text box.
    Private Sub txtText_KeyDown_Layout(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtText.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            e.Handled = True
            ' On a modal dialog, setting DialogResult already ends it. Close also covers a
            ' non-modal Show.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ' Translate the (code-built) dialog to the active language.
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Localization.TranslateControlTree(Me)
    End Sub

    ' Gets or sets the text being edited.
    Public Property EditorText As String
        Get
            Return txtText.Text
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, so the getter never returns Nothing.
            txtText.Text = If(value, String.Empty)
        End Set
    End Property

    Private Sub TextEditorForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        txtText.Focus()
        ' The caret goes after the last character only once the form is visible, so typing
        ' continues at the end of the existing text.
        txtText.SelectionStart = txtText.TextLength
        txtText.SelectionLength = 0
    End Sub
End Class
#End If
