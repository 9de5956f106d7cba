' A modal dialog that asks how to split a PDF of a given page count: every page separately, every
' N pages, or user-typed page groups, read back afterwards through Mode, PagesPerFile and
' RangesText. The constructor fixes the page count and font, then BuildLayout sizes every control
' from that font and nests them: grid, group box, content panel, then a root table with the button
' footer. The three radio buttons sit in different containers, so exclusivity and mode switching
' come from handlers wired in BuildLayout. The action button closes with OK; only group mode is
' checked for blank input first.
Partial Public Class SplitPdfForm

    Private ReadOnly _pageCount As Integer

    Public ReadOnly Property Mode As Integer
        Get
            ' 0 = каждая страница отдельно, 1 = по N страниц, 2 = по произвольным диапазонам
            If rbEveryN.Checked Then Return 1
            If rbRanges.Checked Then Return 2
            Return 0
        End Get
    End Property

    Public ReadOnly Property PagesPerFile As Integer
        Get
            Return Convert.ToInt32(nudPagesPerFile.Value)
        End Get
    End Property

    Public ReadOnly Property RangesText As String
        Get
            ' Trimmed but not parsed; the text is returned whatever the mode.
            Return txtRanges.Text.Trim()
        End Get
    End Property

    Public Sub New(pageCount As Integer, Optional baseFont As Font = Nothing)
        ' A zero or negative count becomes 1, so the spinner's Maximum below is never under its
        ' Minimum.
        _pageCount = Math.Max(1, pageCount)
        ' Must come before BuildLayout, because gap, widths and button sizes are all measured from
        ' Font.
        If baseFont IsNot Nothing Then Font = baseFont
        Text = Localization.Tr("Split Document")
        BuildLayout()
    End Sub

    Private Sub BuildLayout()
        ' Spacing unit from the font, e.g. height 15 gives 5, height 9 gives 3 and is raised to 4.
        Dim gap As Integer = Math.Max(4, Font.Height \ 3)

        SuspendLayout()
        SetupDialogWindow()

        rbEveryPage.Text = Localization.Tr("Every page as a separate PDF (") & _pageCount.ToString() & Localization.Tr(" files)")
        rbEveryN.Text = Localization.Tr("Every")
        rbRanges.Text = Localization.Tr("Page groups:")

        Dim radios As RadioButton() = {rbEveryPage, rbEveryN, rbRanges}
        For Each rb As RadioButton In radios
            rb.AutoSize = True
            rb.Anchor = AnchorStyles.Left
            rb.Margin = New Padding(0, gap, gap * 2, gap)
            ' rbEveryN lives in everyNRow while the others live in radioGrid, so automatic
            ' grouping by parent would not make them exclusive; unchecking the others by hand
            ' does, and unchecking fires no further unchecking.
            AddHandler rb.CheckedChanged, Sub()
                                              If rb.Checked Then
                                                  For Each o As RadioButton In radios
                                                      If o IsNot rb Then o.Checked = False
                                                  Next
                                              End If
                                          End Sub
        Next

        nudPagesPerFile.Minimum = 1
        nudPagesPerFile.Maximum = Math.Max(1, _pageCount)
        ' Set after Minimum and Maximum so the value lies in range; a one-page document gets 1
        ' instead of 2.
        nudPagesPerFile.Value = Math.Min(2D, nudPagesPerFile.Maximum)
        ' Room for five digits plus six gap units.
        nudPagesPerFile.Width = TextRenderer.MeasureText("00000", Font).Width + gap * 6
        nudPagesPerFile.Anchor = AnchorStyles.Left
        nudPagesPerFile.Margin = New Padding(0, gap, gap, 0)

        Dim lblPerFile As New Label() With {
            .Text = Localization.Tr("pages per PDF"),
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, gap, 0, gap)
        }

        ' Wide enough for about 24 characters in the current font.
        txtRanges.Width = TextRenderer.MeasureText(New String("x"c, 24), Font).Width
        txtRanges.Anchor = AnchorStyles.Left
        txtRanges.Margin = New Padding(0, gap, 0, 0)

        lblHint.Text = Localization.Tr("e.g. 1-3, 4-10, 11  (each group becomes one PDF;") & Environment.NewLine &
                       Localization.Tr("use ; to combine pages in one group: 1;3;5-7)")
        lblHint.AutoSize = True
        lblHint.ForeColor = Color.FromArgb(120, 120, 120)
        lblHint.Anchor = AnchorStyles.Left
        lblHint.Margin = New Padding(0, gap \ 2, 0, gap)

        ' Строка "каждые N страниц"
        Dim everyNRow As New FlowLayoutPanel() With {
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False, .Margin = Padding.Empty
        }
        everyNRow.Controls.Add(rbEveryN)
        everyNRow.Controls.Add(nudPagesPerFile)
        everyNRow.Controls.Add(lblPerFile)

        ' Placed, not docked: filling its AutoSize group box, Mono grows box and table without end.
        Dim radioGrid As New TableLayoutPanel() With {
            .ColumnCount = 2, .RowCount = 4, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty, .Padding = Padding.Empty
        }
        radioGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        radioGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' One AutoSize row for each of the four grid rows filled below.
        For i As Integer = 1 To 4
            radioGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        radioGrid.Controls.Add(rbEveryPage, 0, 0)
        radioGrid.SetColumnSpan(rbEveryPage, 2)
        radioGrid.Controls.Add(everyNRow, 0, 1)
        radioGrid.SetColumnSpan(everyNRow, 2)
        radioGrid.Controls.Add(rbRanges, 0, 2)
        radioGrid.Controls.Add(txtRanges, 1, 2)
        ' Column 1 puts the hint directly under the ranges text box rather than under its radio
        ' button.
        radioGrid.Controls.Add(lblHint, 1, 3)

        Dim groupPanel As New GroupBox() With {
            .Text = Localization.Tr("Split into"), .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(gap * 2), .Margin = New Padding(gap), .Dock = DockStyle.Fill
        }
        ' DisplayRectangle excludes the caption and the gap * 2 padding, so the grid starts inside
        ' the frame.
        radioGrid.Location = groupPanel.DisplayRectangle.Location
        groupPanel.Controls.Add(radioGrid)

        Dim contentPanel As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 1, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(gap * 3, gap * 3, gap * 3, gap * 2),
            .Margin = Padding.Empty, .Dock = DockStyle.Fill, .BackColor = Color.White
        }
        contentPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        contentPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        contentPanel.Controls.Add(groupPanel, 0, 0)

        ' Set before the handlers below exist, and the initial spinner value was set earlier, so
        ' neither start-up value switches the mode.
        rbEveryPage.Checked = True
        AddHandler nudPagesPerFile.Enter, Sub() rbEveryN.Checked = True
        AddHandler txtRanges.Enter, Sub() rbRanges.Checked = True
        ' Changing the count by arrows or wheel also selects "every N", even without focus
        ' entering the box.
        AddHandler nudPagesPerFile.ValueChanged, Sub() rbEveryN.Checked = True

        btnAction.Text = Localization.Tr("Split...")
        AddHandler btnAction.Click, AddressOf btnAction_Click

        Controls.Add(CreateRoot(contentPanel, CreateFooter(btnAction, btnCancel, gap)))

        AcceptButton = btnAction
        CancelButton = btnCancel
        ' Starting focus on the button keeps the Enter handlers of the spinner and text box from
        ' switching the mode as the dialog opens.
        ActiveControl = btnAction

        ' Passing True runs the pending layout now, so the AutoSize form takes its size before it
        ' is shown.
        ResumeLayout(True)
    End Sub

    Private Sub btnAction_Click(sender As Object, e As EventArgs)
        ' Only emptiness is checked; malformed groups such as "5-2" still close the dialog with
        ' OK.
        If rbRanges.Checked AndAlso String.IsNullOrWhiteSpace(txtRanges.Text) Then
            MessageBox.Show(Me, Localization.Tr("Enter the page groups, for example: 1-3, 4-10, 11"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtRanges.Focus()
            Return
        End If
        DialogResult = DialogResult.OK
        ' Cancel needs no handler: btnCancel carries DialogResult.Cancel and is the CancelButton,
        ' so Esc also cancels.
        Close()
    End Sub

    Private Function CreateFooter(actionButton As Button, cancelButton As Button, unit As Integer) As FlowLayoutPanel
        ' Both buttons share the wider text width plus eight units, e.g. widths 40 and 50 with
        ' unit 5 give 90 pixels.
        Dim minButtonWidth As Integer =
            Math.Max(TextRenderer.MeasureText(Localization.Tr("Cancel"), Font).Width,
                     TextRenderer.MeasureText(actionButton.Text, Font).Width) + unit * 8
        ' E.g. font height 15 and unit 5 give 30 pixels.
        Dim buttonHeight As Integer = Font.Height + unit * 3

        For Each theButton As Button In {actionButton, cancelButton}
            theButton.AutoSize = False
            theButton.Size = New Size(minButtonWidth, buttonHeight)
            ' The left margin alone spaces the buttons, because the footer flows right to left.
            theButton.Margin = New Padding(unit * 2, 0, 0, 0)
            theButton.FlatStyle = FlatStyle.Flat
            theButton.UseVisualStyleBackColor = False
            theButton.Cursor = Cursors.Hand
        Next

        actionButton.BackColor = Color.FromArgb(0, 103, 192)
        actionButton.ForeColor = Color.White
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        actionButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)

        cancelButton.Text = Localization.Tr("Cancel")
        cancelButton.BackColor = Color.White
        cancelButton.ForeColor = Color.Black
        cancelButton.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        cancelButton.FlatAppearance.BorderSize = 1
        cancelButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
        cancelButton.DialogResult = DialogResult.Cancel

        Dim footer As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(243, 243, 243),
            .Padding = New Padding(unit * 3), .Margin = Padding.Empty, .WrapContents = False
        }
        ' Added first, so with RightToLeft flow Cancel sits at the right edge and the action
        ' button to its left.
        footer.Controls.Add(cancelButton)
        footer.Controls.Add(actionButton)
        Return footer
    End Function

    Private Sub SetupDialogWindow()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.White
        AutoSize = True
        ' The window sizes itself to the root table and can shrink as well as grow.
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Private Function CreateRoot(content As Control, footer As Control) As TableLayoutPanel
        Dim root As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0), .Margin = Padding.Empty, .Padding = Padding.Empty, .BackColor = Color.White
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.Controls.Add(content, 0, 0)
        ' The single AutoSize column takes the wider of content and footer, and the footer's Fill
        ' dock stretches it across that width.
        root.Controls.Add(footer, 0, 1)
        Return root
    End Function
End Class
