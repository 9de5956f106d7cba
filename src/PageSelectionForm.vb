' Shows a modal dialog that asks which pages an action applies to: the current page, all pages, or
' a typed page list. It returns that choice as a page-range string. Three shared entry points
' build the form with different optional sections and show it. After OK they read the range
' through SelectionText, plus the chosen image format and resolution or the index of an extra
' radio choice where asked; any other result yields an empty string. The constructor clamps the
' page numbers and creates the choice buttons, then BuildLayout builds the whole layout in code as
' auto-sizing tables and group boxes above a button footer.
Partial Public Class PageSelectionForm

    ''' <summary>
    ''' Clamped by the constructor to at least 1; _currentPage is further kept within 1.._pageCount,
    ''' so SelectionText never reports page 0 or a page past the end.
    ''' </summary>
    Private ReadOnly _pageCount As Integer
    Private ReadOnly _currentPage As Integer

    Private ReadOnly _showImageOptions As Boolean = False
    ''' <summary>
    ''' The DPI combo lists these values in this order, so a combo index maps directly to an entry
    ''' here; BuildLayout preselects 150 and AskImageExport reads the value back by index.
    ''' </summary>
    Private Shared ReadOnly ImageDpiValues As Integer() = New Integer() {72, 96, 150, 200, 300, 600}
    Private ReadOnly _choices As String() = Nothing
    Private ReadOnly _choiceTitle As String = ""
    ''' <summary>
    ''' Filled in the constructor, added to a flow panel by BuildLayout, and read back by position
    ''' in AskWithChoice, so list order equals the order of the choices array.
    ''' </summary>
    Private ReadOnly _choiceButtons As New List(Of RadioButton)()

    Public Shared Function Ask(owner As Form, title As String, actionText As String, pageCount As Integer, currentPage As Integer) As String
        Using dlg As New PageSelectionForm(title, actionText, pageCount, currentPage, owner?.Font)
            ' Cancel, Escape and closing the window all give a result other than OK, so an empty
            ' string is what marks a cancelled dialog.
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return String.Empty
            Return dlg.SelectionText
        End Using
    End Function

    Public Shared Function AskWithChoice(owner As Form,
                                         title As String, actionText As String,
                                         pageCount As Integer, currentPage As Integer,
                                         choiceTitle As String, choices As String(),
                                         ByRef choiceIndex As Integer) As String
        Using dlg As New PageSelectionForm(title, actionText, pageCount, currentPage, owner?.Font,
                                           False, choiceTitle, choices, choiceIndex)
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return String.Empty
            ' Takes the index of the checked button; if none is checked, because defaultChoice was
            ' outside the array, choiceIndex keeps the value the caller passed in.
            For i As Integer = 0 To dlg._choiceButtons.Count - 1
                If dlg._choiceButtons(i).Checked Then choiceIndex = i
            Next
            Return dlg.SelectionText
        End Using
    End Function

    Public Shared Function AskImageExport(owner As Form, pageCount As Integer, currentPage As Integer,
                                           ByRef imageFormat As String, ByRef dpi As Integer) As String
        Using dlg As New PageSelectionForm(Tr("Export Pages as Images"), Tr("Export..."),
                                           pageCount, currentPage, owner?.Font, True)
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return String.Empty
            ' Only index 1, the JPG item, gives "jpg"; index 0 and any other index give "png".
            imageFormat = If(dlg.cboImageFormat.SelectedIndex = 1, "jpg", "png")
            ' Math.Max turns a missing selection (-1) into index 0, which falls back to 72 dpi
            ' instead of throwing.
            dpi = ImageDpiValues(Math.Max(0, dlg.cboImageDpi.SelectedIndex))
            Return dlg.SelectionText
        End Using
    End Function

    Public ReadOnly Property SelectionText As String
        Get
            ' Current-page mode returns a single number, e.g. "3".
            If rbCurrentPage.Checked Then Return _currentPage.ToString()
            If rbAllPages.Checked Then
                ' With 12 pages this gives "1-12"; a one-page document gives "1" rather than
                ' "1-1".
                Return If(_pageCount <= 1, "1", "1-" & _pageCount.ToString())
            End If
            ' The typed list is returned trimmed but not parsed; the only check is the non-blank
            ' test in btnAction_Click.
            Return txtPages.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' The fields are assigned and Font is applied before BuildLayout, because BuildLayout reads
    ''' the page numbers and choices and measures every gap and width from Me.Font.
    ''' </summary>
    Public Sub New(title As String, actionText As String, pageCount As Integer, currentPage As Integer,
                   Optional baseFont As Font = Nothing,
                   Optional showImageOptions As Boolean = False,
                   Optional choiceTitle As String = "", Optional choices As String() = Nothing,
                   Optional defaultChoice As Integer = 0)
        _showImageOptions = showImageOptions
        _choiceTitle = choiceTitle
        _choices = choices
        If choices IsNot Nothing Then
            For i As Integer = 0 To choices.Length - 1
                ' Only the button whose index equals defaultChoice starts checked; radio buttons
                ' sharing one container later uncheck each other automatically.
                _choiceButtons.Add(New RadioButton() With {.Text = choices(i), .AutoSize = True, .Checked = (i = defaultChoice)})
            Next
        End If
        ' Example: pageCount 0 becomes 1; currentPage 9 with 5 pages becomes 5, and currentPage 0
        ' becomes 1.
        _pageCount = Math.Max(1, pageCount)
        _currentPage = Math.Max(1, Math.Min(currentPage, _pageCount))
        If baseFont IsNot Nothing Then Font = baseFont
        Me.Text = title
        BuildLayout(actionText)
    End Sub

    Private Sub BuildLayout(actionText As String)
        ' The spacing unit scales with the font. A font height of 15 gives 5, while a height of 9
        ' gives 3, which is raised to the floor of 4.
        Dim gap As Integer = Math.Max(4, Me.Font.Height \ 3)
        ' The text box is as wide as eighteen "x" characters in the current font, so it scales
        ' with font size.
        Dim txtW As Integer = TextRenderer.MeasureText(New String("x"c, 18), Me.Font).Width

        ' -- Palette -------------------------------------------------------------
        Dim cWhite As Color = Color.White
        Dim cFooter As Color = Color.FromArgb(243, 243, 243)
        Dim cHint As Color = Color.FromArgb(120, 120, 120)

        ' Layout stays suspended until ResumeLayout(True) at the end, so the nested auto-size
        ' panels are arranged once, after every control is configured.
        me.SuspendLayout()

        ' -- Form: niente bordo a rilievo ---------------------------------------
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = cWhite
        ' GrowAndShrink lets the form size itself to the outer table, so its size follows the font
        ' and the optional sections.
        me.autosize = true
        me.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' -- Opzioni radio ------------------------------------------------------
        rbCurrentPage.Text = Tr("Current page (page ") & _currentPage.ToString() & ")"
        rbAllPages.Text = Tr("All pages (") & _pageCount.ToString() &
                          If(_pageCount = 1, Tr(" page)"), Tr(" pages)"))
        rbPages.Text = Tr("Pages:")
        For Each rb As RadioButton In {rbCurrentPage, rbAllPages, rbPages}
            rb.AutoSize = True
            rb.Anchor = AnchorStyles.Left
            ' The large right margin separates rbPages from the text box that shares its table
            ' row.
            rb.Margin = New Padding(0, gap, gap * 3, gap)
        Next

        txtPages.Width = txtW
        txtPages.Anchor = AnchorStyles.Left
        txtPages.Margin = New Padding(0, gap, 0, 0)

        ' Prefilled with the current page, so switching to typed mode starts from a usable value.
        txtPages.Text = _currentPage.ToString()

        lblHint.Text = Tr("")
        lblHint.AutoSize = True
        lblHint.ForeColor = cHint
        lblHint.Anchor = AnchorStyles.Left
        lblHint.Margin = New Padding(0, gap \ 2, 0, gap)

        ' This is set before the handlers are attached, so UpdatePageControls is called directly
        ' to bring the hint into step.
        rbCurrentPage.Checked = True
        UpdatePageControls()

        AddHandler rbCurrentPage.CheckedChanged, AddressOf PageMode_CheckedChanged
        AddHandler rbAllPages.CheckedChanged, AddressOf PageMode_CheckedChanged
        AddHandler rbPages.CheckedChanged, AddressOf PageMode_CheckedChanged
        ' Entering the box switches to typed mode so the text is what SelectionText returns;
        ' SelectAll lets new typing replace the prefilled value.
        AddHandler txtPages.Enter, Sub()
                                       rbPages.Checked = True
                                       txtPages.SelectAll()
                                   End Sub

        ' The group boxes' contents are placed, not docked: filling, Mono grows box and table without end.
        Dim pagesTable As New TableLayoutPanel() With {
            .ColumnCount = 2, .RowCount = 4, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty, .Padding = Padding.Empty
        }
        pagesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        pagesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i As Integer = 1 To 4
            pagesTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        ' Spanning both columns keeps these longer labels from widening column 0 and pushing the
        ' text box to the right.
        pagesTable.Controls.Add(rbCurrentPage, 0, 0) : pagesTable.SetColumnSpan(rbCurrentPage, 2)
        pagesTable.Controls.Add(rbAllPages, 0, 1) : pagesTable.SetColumnSpan(rbAllPages, 2)
        pagesTable.Controls.Add(rbPages, 0, 2)
        pagesTable.Controls.Add(txtPages, 1, 2)
        ' The hint sits in column 1 of the next row, directly under the text box.
        pagesTable.Controls.Add(lblHint, 1, 3)

        Dim pagesGroup As New GroupBox() With {
            .Text = Tr("Pages"),
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(gap * 2),
            .Margin = New Padding(gap),
            .Dock = DockStyle.Fill
        }
        ' Offsetting the table to DisplayRectangle keeps it inside the group box's border, caption
        ' and padding.
        pagesTable.Location = pagesGroup.DisplayRectangle.Location
        pagesGroup.Controls.Add(pagesTable)

        ' A second row is needed only when the image section or the choice section will be added.
        Dim settingsPanel As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = If(_showImageOptions OrElse _choices IsNot Nothing, 2, 1),
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(gap * 3, gap * 3, gap * 3, gap * 2),
            .Margin = Padding.Empty,
            .Dock = DockStyle.Fill,
            .BackColor = cWhite
        }
        settingsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        settingsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        settingsPanel.Controls.Add(pagesGroup, 0, 0)

        If _showImageOptions Then
            settingsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            cboImageFormat.DropDownStyle = ComboBoxStyle.DropDownList
            cboImageFormat.Items.AddRange(New Object() {Tr("PNG (best quality)"), Tr("JPG (smaller files)")})
            cboImageFormat.SelectedIndex = 0

            cboImageDpi.DropDownStyle = ComboBoxStyle.DropDownList
            For Each dpi As Integer In ImageDpiValues
                cboImageDpi.Items.Add(dpi.ToString() & " dpi" &
                    If(dpi = 300, Tr(" (print)"), If(dpi = 150, Tr(" (screen / e-mail)"), "")))
            Next
            ' This selects 150 dpi, index 2, as the default.
            cboImageDpi.SelectedIndex = Array.IndexOf(ImageDpiValues, 150)

            ' Both combos take the width of the longest DPI label plus room for the drop-down
            ' arrow, so they line up.
            Dim imgComboW As Integer = TextRenderer.MeasureText(Tr("150 dpi (screen / e-mail)"), Me.Font).Width + gap * 10
            For Each imgCombo As Control In New Control() {cboImageFormat, cboImageDpi}
                imgCombo.Width = imgComboW
                imgCombo.Anchor = AnchorStyles.Left
                imgCombo.Margin = New Padding(0, gap, 0, gap)
            Next

            Dim lblFmt As New Label() With {
                .Text = Tr("Format:"), .AutoSize = True,
                .Anchor = AnchorStyles.Left, .Margin = New Padding(0, gap, gap * 3, gap)
            }
            Dim lblDpi As New Label() With {
                .Text = Tr("Resolution:"), .AutoSize = True,
                .Anchor = AnchorStyles.Left, .Margin = New Padding(0, gap, gap * 3, gap)
            }
            Dim imgTable As New TableLayoutPanel() With {
                .ColumnCount = 2, .RowCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Margin = Padding.Empty, .Padding = Padding.Empty
            }
            imgTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            imgTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            imgTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            imgTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            imgTable.Controls.Add(lblFmt, 0, 0) : imgTable.Controls.Add(cboImageFormat, 1, 0)
            imgTable.Controls.Add(lblDpi, 0, 1) : imgTable.Controls.Add(cboImageDpi, 1, 1)

            Dim imgGroup As New GroupBox() With {
                .Text = Tr("Image"),
                .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Padding = New Padding(gap * 2),
                .Margin = New Padding(gap),
                .Dock = DockStyle.Fill
            }
            imgTable.Location = imgGroup.DisplayRectangle.Location
            imgGroup.Controls.Add(imgTable)
            settingsPanel.Controls.Add(imgGroup, 0, 1)
        End If

        ' A null or empty choices array adds no group, and the dialog then shows only the page
        ' section.
        If _choices IsNot Nothing AndAlso _choiceButtons.Count > 0 Then
            settingsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Dim cbFlow As New FlowLayoutPanel() With {
                .FlowDirection = FlowDirection.TopDown,
                .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .WrapContents = False,
                .Margin = Padding.Empty
            }
            For Each rbc As RadioButton In _choiceButtons
                rbc.Margin = New Padding(0, gap, 0, gap)
                cbFlow.Controls.Add(rbc)
            Next
            Dim choiceGroup As New GroupBox() With {
                .Text = _choiceTitle,
                .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Padding = New Padding(gap * 2),
                .Margin = New Padding(gap),
                .Dock = DockStyle.Fill
            }
            cbFlow.Location = choiceGroup.DisplayRectangle.Location
            choiceGroup.Controls.Add(cbFlow)
            ' This uses the second row reserved by RowCount above.
            settingsPanel.Controls.Add(choiceGroup, 0, 1)
        End If

        btnAction.Text = actionText
        btnCancel.Text = Tr("Cancel")
        ' Both buttons share the width of the wider label plus padding; with gap 5 that is 40 px
        ' extra, and the height is one line plus 15 px.
        Dim maxTextW As Integer = Math.Max(TextRenderer.MeasureText(Tr("Cancel"), Me.Font).Width,
                                           TextRenderer.MeasureText(actionText, Me.Font).Width)
        Dim btnW As Integer = maxTextW + gap * 8
        Dim btnH As Integer = Me.Font.Height + gap * 3
        For Each btnFix As Button In New Button() {btnAction, btnCancel}
            btnFix.AutoSize = False
            btnFix.Size = New Size(btnW, btnH)
            btnFix.Margin = New Padding(gap * 2, 0, 0, 0)
            btnFix.FlatStyle = FlatStyle.Flat
            btnFix.UseVisualStyleBackColor = False
            btnFix.Cursor = Cursors.Hand
        Next
        btnAction.BackColor = Color.FromArgb(0, 103, 192)
        btnAction.ForeColor = Color.White
        btnAction.FlatAppearance.BorderSize = 0
        btnAction.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        btnAction.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)
        btnCancel.BackColor = Color.White
        btnCancel.ForeColor = Color.Black
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        btnCancel.FlatAppearance.BorderSize = 1
        btnCancel.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
        ' Cancel closes the dialog through DialogResult alone. The action button has no
        ' DialogResult, so its Click handler decides whether the dialog closes.
        btnCancel.DialogResult = DialogResult.Cancel

        AddHandler btnAction.Click, AddressOf btnAction_Click

        ' With RightToLeft flow the first control added sits rightmost, so Cancel ends up at the
        ' right edge and the action button to its left.
        Dim footer As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .BackColor = cFooter,
            .Padding = New Padding(gap * 3),
            .Margin = Padding.Empty,
            .WrapContents = False
        }
        footer.Controls.Add(btnCancel)
        footer.Controls.Add(btnAction)

        Dim outer As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 2,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0),
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = cWhite
        }
        outer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        outer.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        outer.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        outer.Controls.Add(settingsPanel, 0, 0)
        outer.Controls.Add(footer, 0, 1)

        Me.Controls.Add(outer)

        ' Tab indexes are relative within each parent: the radios and text box are ordered within
        ' their table, the settings panel comes before the footer, and action comes before Cancel.
        rbCurrentPage.TabIndex = 0
        rbAllPages.TabIndex = 1
        rbPages.TabIndex = 2
        txtPages.TabIndex = 3
        settingsPanel.TabIndex = 0
        footer.TabIndex = 1
        btnAction.TabIndex = 0
        btnCancel.TabIndex = 1

        ' Enter goes through btnAction_Click and its blank-list check rather than closing
        ' directly; Escape maps to Cancel.
        Me.AcceptButton = btnAction
        Me.CancelButton = btnCancel
        ' Giving first focus to the action button keeps it off txtPages, whose Enter handler would
        ' otherwise switch the mode to typed pages.
        Me.ActiveControl = btnAction
        me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Shared by all three page radios, so any mode change refreshes the hint.
    ''' </summary>
    Private Sub PageMode_CheckedChanged(sender As Object, e As EventArgs)
        UpdatePageControls()
    End Sub

    Private Sub UpdatePageControls()
        ' The hint is greyed out except in typed-pages mode.
        lblHint.Enabled = rbPages.Checked
    End Sub

    Private Sub btnAction_Click(sender As Object, e As EventArgs)
        ' Only an empty or whitespace-only list is rejected, and only in typed mode; text such as
        ' "abc" passes and is returned as typed.
        If rbPages.Checked AndAlso String.IsNullOrWhiteSpace(txtPages.Text) Then
            MessageBox.Show(Me, Tr("Enter the pages.") & Environment.NewLine &
                            Environment.NewLine &
                            Tr("Examples: 2, 1,3,5, 2-6 or 1,3,5-8"), Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtPages.Focus()
            Return
        End If
        ' Setting OK before Close lets ShowDialog return OK; the static helpers then read the
        ' controls while the form is still inside their Using block.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
