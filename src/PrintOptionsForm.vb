' Collects the user's print choices and exposes them through read-only properties: the page mode,
' the custom page text and the number of copies. The constructor clamps the page numbers and seeds
' the controls. On Load, ApplyModernLayout rebuilds the control tree into nested auto-sizing
' tables, and OnLoad then translates that tree. Preview and Print both run ValidateSelection
' first: Preview raises PreviewRequested and leaves the dialog open, while Print and Cancel set
' DialogResult and close it. _selectedAction records which action is in effect at each point.
Public Partial Class PrintOptionsForm

    Public Event PreviewRequested As EventHandler
    ''' <summary>
    ''' Guards ApplyModernLayout so the tree is rebuilt only once; a second run would clear and
    ''' re-nest the controls and attach another CheckedChanged handler.
    ''' </summary>
    Private _modernLayoutApplied As Boolean = False

    Public Enum PrintAction
        None = 0
        Preview = 1
        Print = 2
    End Enum

    ''' <summary>
    ''' Print stays set after the dialog closes, but Preview is set only while PreviewRequested
    ''' subscribers run.
    ''' </summary>
    Private _selectedAction As PrintAction = PrintAction.None
    Private _pageCount As Integer = 0
    Private _currentPage As Integer = 1

    Public ReadOnly Property SelectedAction As PrintAction
        Get
            Return _selectedAction
        End Get
    End Property

    Public ReadOnly Property Copies As Integer
        Get
            ' The constructor limits the spinner to 1–999, so the value read here stays in that
            ' range.
            Return Convert.ToInt32(nudCopies.Value)
        End Get
    End Property

    Public ReadOnly Property PrintCurrentPage As Boolean
        Get
            Return rbCurrentPage.Checked
        End Get
    End Property

    Public ReadOnly Property PrintAllPages As Boolean
        Get
            Return rbAllPages.Checked
        End Get
    End Property

    Public ReadOnly Property PrintCustomPages As Boolean
        Get
            Return rbPages.Checked
        End Get
    End Property

    Public ReadOnly Property PageSelectionText As String
        Get
            ' When custom pages is chosen, ValidateSelection has already rejected blank text;
            ' nothing here parses the range.
            Return txtPages.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property CurrentPage As Integer
        Get
            Return _currentPage
        End Get
    End Property

    Public ReadOnly Property PageCount As Integer
        Get
            Return _pageCount
        End Get
    End Property

    Public Sub New(totalPages As Integer, startPage As Integer)

        InitializeComponent()

        ' A zero or negative total still counts as one page, so the captions and the clamp below
        ' always have a valid upper bound.
        _pageCount = Math.Max(1, totalPages)
        ' Keeps the start page within 1.._pageCount; for example, 10 pages with startPage 12 gives
        ' 10, and startPage 0 gives 1.
        _currentPage = Math.Max(1, Math.Min(startPage, _pageCount))

        ' On Load, ApplyModernLayout replaces these captions with the wording that includes "page"
        ' and "pages".
        rbCurrentPage.Text = Localization.Tr("Current page (") & _currentPage.ToString() & ")"
        rbAllPages.Text = Localization.Tr("All pages (") & _pageCount.ToString() & ")"

        rbCurrentPage.Checked = True
        ' Seeds the custom range with the clamped current page, so switching to custom pages
        ' starts from a usable entry.
        txtPages.Text = _currentPage.ToString()

        ' Minimum and Maximum are set before Value, so the value 1 always falls inside the bounds.
        nudCopies.Minimum = 1
        nudCopies.Maximum = 999
        nudCopies.Value = 1

        UpdatePageControls()
    End Sub

    ''' <summary>
    ''' A single handler serves all three radios; it fires for both the radio being unchecked and
    ''' the one being checked, which is harmless because the update is idempotent.
    ''' </summary>
    Private Sub PageMode_CheckedChanged(sender As Object, e As EventArgs) Handles rbCurrentPage.CheckedChanged, rbAllPages.CheckedChanged, rbPages.CheckedChanged
        UpdatePageControls()
    End Sub

    Private Sub UpdatePageControls()
        ' The text box is editable only in custom-pages mode; ApplyModernLayout ties the hint
        ' label's Enabled state to the same radio.
        txtPages.Enabled = rbPages.Checked
    End Sub

    Private Sub txtPages_Enter(sender As Object, e As EventArgs) Handles txtPages.Enter
        ' Entering the box makes custom pages the selected mode, and through CheckedChanged that
        ' refreshes the enabled state.
        rbPages.Checked = True
    End Sub

    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        ' Subscribers can branch on SelectedAction and read Copies and the page choices during the
        ' event; afterwards the action returns to None and the dialog stays open.
        If ValidateSelection() Then
            _selectedAction = PrintAction.Preview
            RaiseEvent PreviewRequested(Me, EventArgs.Empty)
            ' This reset keeps a later Cancel or Escape from being read as a preview.
            _selectedAction = PrintAction.None
        End If
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        If ValidateSelection() Then
            _selectedAction = PrintAction.Print
            ' Setting DialogResult lets ShowDialog return OK, and the caller then finds
            ' SelectedAction equal to Print.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel skips validation, so the dialog can be dismissed even while the custom text is
        ' blank.
        _selectedAction = PrintAction.None
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Function ValidateSelection() As Boolean
        ' Only blank custom text is rejected: "   " fails, while "2-6" or any other non-blank text
        ' passes without being parsed.
        If rbPages.Checked AndAlso String.IsNullOrWhiteSpace(txtPages.Text) Then
            MessageBox.Show(Me, Localization.Tr("Enter the pages you want to print.") & Environment.NewLine & Environment.NewLine & Localization.Tr("Examples: 2, 1,3,5 or 2-6"), Localization.Tr("Pages"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Focus returns to the box so the user can type a range straight away.
            txtPages.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub PrintOptionsForm_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' KeyPreview, set in PrintOptionsForm_Load, lets the form see Escape even when a child
        ' control has focus; the result matches the Cancel button.
        If e.KeyCode = Keys.Escape Then
            _selectedAction = PrintAction.None
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    ' New handler bound to the actual form Load event
    Private Sub PrintOptionsForm_Load_Layout(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyModernLayout()
    End Sub

    Private Sub ApplyModernLayout()
        ' The flag is set before any work, so a re-entrant call during the rebuild returns at
        ' once.
        If _modernLayoutApplied Then Return

        _modernLayoutApplied = True

        ' ── 1. Escala em função da fonte do sistema ──────────────────────────────
        Dim spacing As Integer = Math.Max(4, Me.Font.Height \ 3)

        ' Tamanho fixo da caixa de texto: proporcional à fonte
        Dim pagesBoxWidth As Integer = TextRenderer.MeasureText(New String("x"c, 18), Me.Font).Width
        ' NumericUpDown proporcional: número + dois botões de incremento/decremento
        Dim copiesBoxWidth As Integer = TextRenderer.MeasureText("0000", Me.Font).Width + (spacing * 10)

        ' ── 2. Cores (tema claro — boas práticas modernas) ───────────────────────
        Dim textColor As Color = Color.FromArgb(64, 64, 64)
        Dim hintColor As Color = Color.FromArgb(120, 120, 120)
        Dim pageBackColor As Color = Color.White
        Dim footerBackColor As Color = Color.FromArgb(243, 243, 243)

        ' ── 3. Suspende o layout para evitar reflows durante a construção ────────
        SuspendLayout()
        ' The designer's controls are removed from the form, but the same instances are
        ' re-parented into new tables below, so their Handles-wired events keep working.
        Controls.Clear()

        ' Both group boxes are emptied so that each ends up holding exactly one table.
        grpPages.Controls.Clear()
        grpCopies.Controls.Clear()

        ' ── 4. Form ──────────────────────────────────────────────────────────────
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = pageBackColor
        MinimumSize = Size.Empty
        ' With AutoSize, GrowAndShrink and an empty MinimumSize, the form fits itself exactly to
        ' mainLayout.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = Padding.Empty   ' Padding do form a zero para não criar borda
        ' ── 5. Textos ────────────────────────────────────────────────────────────
        rbCurrentPage.Text = Localization.Tr("Current page (page ") & CurrentPage.ToString() & ")"
        ' Picks the singular form for one page, so PageCount 1 gives "All pages (1 page)" and
        ' PageCount 5 gives "All pages (5 pages)".
        rbAllPages.Text = Localization.Tr("All pages (") & PageCount.ToString() & If(PageCount = 1, Localization.Tr(" page)"), Localization.Tr(" pages)"))
        rbPages.Text = Localization.Tr("Pages:")
        lblCopies.Text = Localization.Tr("Number of copies:")
        btnPreview.Text = Localization.Tr("Preview...")
        btnPrint.Text = Localization.Tr("Print")
        btnCancel.Text = Localization.Tr("Cancel")

        ' ── 6. Controles: usar AutoSize ──────────────────────────────────────────
        For Each radio In New RadioButton() {rbCurrentPage, rbAllPages, rbPages}
            radio.AutoSize = True
            radio.Anchor = AnchorStyles.Left
            ' With a font height of 15, spacing is 15\3 = 5, so each radio gets 5 above and below
            ' and 15 to its right; with a font height of 9, the 3 is raised to 4.
            radio.Margin = New Padding(0, spacing, spacing * 3, spacing)
        Next

        lblCopies.AutoSize = True
        lblCopies.ForeColor = textColor
        lblCopies.Anchor = AnchorStyles.Left
        lblCopies.Margin = New Padding(0, spacing, spacing * 3, spacing)

        ' txtPages: largura fixa proporcional
        txtPages.Width = pagesBoxWidth
        txtPages.Anchor = AnchorStyles.Left
        ' There is no bottom margin, so the hint label in row 3 sits close below the box.
        txtPages.Margin = New Padding(0, spacing, 0, 0)

        ' nudCopies: largura fixa proporcional
        nudCopies.Width = copiesBoxWidth
        nudCopies.TextAlign = HorizontalAlignment.Right
        nudCopies.Anchor = AnchorStyles.Left
        ' The copies box width is the width of "0000" plus ten spacings for the spin buttons,
        ' which is 50 pixels more when spacing is 5.
        nudCopies.Margin = New Padding(0, spacing, 0, spacing)

        ' Label de dica vazia, habilitada apenas quando rbPages está marcado.
        Dim lblPagesHost As New Label() With {
            .Text = Localization.Tr(""),
            .AutoSize = True,
            .ForeColor = hintColor,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, spacing \ 2, 0, spacing)
        }

        ' ── 7. TableLayoutPanel "Pages" ──────────────────────────────────────────
        ' Coluna 0 = rádio, Coluna 1 = workspace (txtPages ou label de dica).
        ' Placed in the group box rather than docked: Mono sizes an AutoSize GroupBox from a
        ' filling child's own bounds, and the two then grow each other off the screen.
        Dim pagesTable As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 4,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        pagesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        pagesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i As Integer = 1 To 4
            pagesTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        pagesTable.Controls.Add(rbCurrentPage, 0, 0)
        ' Spanning both columns keeps these longer captions from setting column 0's width, so
        ' txtPages sits right after the "Pages:" radio.
        pagesTable.SetColumnSpan(rbCurrentPage, 2)
        pagesTable.Controls.Add(rbAllPages, 0, 1)
        pagesTable.SetColumnSpan(rbAllPages, 2)
        ' Linha 2: rbPages + txtPages
        pagesTable.Controls.Add(rbPages, 0, 2)
        pagesTable.Controls.Add(txtPages, 1, 2)
        ' Linha 3: label de dica
        pagesTable.Controls.Add(lblPagesHost, 1, 3)

        ' Habilita a label de dica conforme o rádio "Pages:"
        AddHandler rbPages.CheckedChanged, Sub()
                                               ' The lambda captures the local label, so the hint
                                               ' follows the radio for the life of the form.
                                               lblPagesHost.Enabled = rbPages.Checked
                                           End Sub
        ' Estado inicial da dica
        lblPagesHost.Enabled = rbPages.Checked

        grpPages.Text = Localization.Tr("Pages")
        grpPages.AutoSize = True
        grpPages.AutoSizeMode = AutoSizeMode.GrowAndShrink
        grpPages.Padding = New Padding(spacing * 2)
        grpPages.Margin = New Padding(spacing)
        ' Fill inside contentArea's auto-sized column stretches both group boxes to the width of
        ' the wider one.
        grpPages.Dock = DockStyle.Fill
        ' pagesTable is not docked, so it is placed at the origin of the group box's
        ' DisplayRectangle, which lies inside the caption and the padding set above.
        pagesTable.Location = grpPages.DisplayRectangle.Location
        grpPages.Controls.Add(pagesTable)

        ' ── 8. TableLayoutPanel "Copies" ─────────────────────────────────────────
        Dim copiesTable As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        copiesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        copiesTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        copiesTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        copiesTable.Controls.Add(lblCopies, 0, 0)
        copiesTable.Controls.Add(nudCopies, 1, 0)

        grpCopies.Text = Localization.Tr("Copies")
        grpCopies.AutoSize = True
        grpCopies.AutoSizeMode = AutoSizeMode.GrowAndShrink
        grpCopies.Padding = New Padding(spacing * 2)
        grpCopies.Margin = New Padding(spacing)
        grpCopies.Dock = DockStyle.Fill
        ' Positioned the same way as pagesTable, inside the group box's caption and padding.
        copiesTable.Location = grpCopies.DisplayRectangle.Location
        grpCopies.Controls.Add(copiesTable)

        ' ── 9. Área de conteúdo ──────────────────────────────────────────────────
        Dim contentArea As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(spacing * 3, spacing * 3, spacing * 3, spacing * 2),
            .Margin = Padding.Empty,
            .Dock = DockStyle.Fill,
            .BackColor = pageBackColor
        }
        contentArea.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        contentArea.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        contentArea.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Row 0 holds the page choices and row 1 the copies, stacked in a single column.
        contentArea.Controls.Add(grpPages, 0, 0)
        contentArea.Controls.Add(grpCopies, 0, 1)

        ' ── 10. Botões ───────────────────────────────────────────────────────────
        ' Largura uniforme: proporcional ao texto mais longo ("Preview..."), sem stretch.
        Dim btnWidth As Integer = TextRenderer.MeasureText(Localization.Tr("Preview..."), Me.Font).Width + (spacing * 6)
        ' The width comes only from the translated Preview caption plus six spacings; the height
        ' for a font height of 15 with spacing 5 is 15 + 15 = 30.
        Dim btnHeight As Integer = Me.Font.Height + (spacing * 3)

        For Each btn In New Button() {btnPreview, btnPrint, btnCancel}
            ' AutoSize is turned off so the fixed size below is applied to all three buttons
            ' alike.
            btn.AutoSize = False
            btn.Size = New Size(btnWidth, btnHeight)
            btn.FlatStyle = FlatStyle.Flat
            btn.UseVisualStyleBackColor = False
            btn.Cursor = Cursors.Hand
            ' Anchor None centers each button in its table cell.
            btn.Anchor = AnchorStyles.None
        Next

        ' The larger right margin after Preview separates it from the Print and Cancel pair.
        btnPreview.Margin = New Padding(0, 0, spacing * 4, 0)
        btnPrint.Margin = New Padding(0, 0, spacing * 2, 0)
        btnCancel.Margin = Padding.Empty

        ' Botão Print — estilo primário (azul)
        btnPrint.BackColor = Color.FromArgb(0, 103, 192)
        btnPrint.ForeColor = Color.White
        btnPrint.FlatAppearance.BorderSize = 0
        btnPrint.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        btnPrint.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)

        ' Botões Preview e Cancel — estilo secundário
        For Each btn In New Button() {btnPreview, btnCancel}
            btn.BackColor = Color.White
            btn.ForeColor = Color.Black
            btn.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
        Next

        ' ── 11. Footer: 4 colunas ────────────────────────────────────────────────
        ' Coluna 0 = btnPreview, Coluna 1 = espaço elástico (100 %)
        ' Colunas 2-3 = AutoSize — btnPrint e btnCancel alinhados à direita
        Dim footerLayout As New TableLayoutPanel() With {
            .ColumnCount = 4,
            .RowCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .BackColor = footerBackColor,
            .Padding = New Padding(spacing * 3),
            .Margin = Padding.Empty
        }
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))    ' 0: btnPreview
        ' This percent column takes all the spare footer width, so Print and Cancel are pushed to
        ' the right edge while Preview stays on the left.
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))  ' 1: espaço elástico
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))    ' 2: btnPrint
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))    ' 3: btnCancel
        footerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        footerLayout.Controls.Add(btnPreview, 0, 0)
        footerLayout.Controls.Add(btnPrint, 2, 0)
        footerLayout.Controls.Add(btnCancel, 3, 0)

        ' ── 12. Monta o diálogo: content + footer ────────────────────────────────
        Dim mainLayout As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0),
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = pageBackColor
        }
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.Controls.Add(contentArea, 0, 0)
        ' The footer shares mainLayout's single column, so its Fill dock stretches it to the
        ' content width and its background spans the dialog.
        mainLayout.Controls.Add(footerLayout, 0, 1)

        ' mainLayout becomes the form's only child, and the form's auto-sizing follows it.
        Controls.Add(mainLayout)

        ' ── 13. Ordem de tabulação ───────────────────────────────────────────────
        rbCurrentPage.TabIndex = 0
        ' Tab order is resolved per parent container, so the numbers restart at 0 inside each
        ' table and group box.
        rbAllPages.TabIndex = 1
        rbPages.TabIndex = 2
        txtPages.TabIndex = 3
        lblPagesHost.TabIndex = 4
        lblCopies.TabIndex = 0
        nudCopies.TabIndex = 1
        grpPages.TabIndex = 0
        grpCopies.TabIndex = 1
        contentArea.TabIndex = 0
        footerLayout.TabIndex = 1
        btnPreview.TabIndex = 0
        btnPrint.TabIndex = 1
        btnCancel.TabIndex = 2

        ' ── 14. AcceptButton / CancelButton (Form-level) ─────────────────────────
        AcceptButton = btnPrint
        ' Enter triggers Print, which still runs validation, and Escape triggers Cancel.
        CancelButton = btnCancel
        ' Print gets initial focus, so pressing Enter right away prints with the defaults.
        ActiveControl = btnPrint

        ' ── 15. Retoma o layout ──────────────────────────────────────────────────
        ResumeLayout(True)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' MyBase.OnLoad raises Load, so both Load handlers, including the layout rebuild, have run
        ' before TranslateControlTree is called.
        MyBase.OnLoad(e)
        ' Traduz todos os controles da árvore após o layout moderno ter sido aplicado,
        ' evitando que TranslateControlTree sobrescreva o dimensionamento proporcional.
        Localization.TranslateControlTree(Me)
    End Sub


    Private Sub PrintOptionsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Lets the form's KeyDown handler receive Escape before the focused control does.
        Me.KeyPreview = True
        Me.AcceptButton = Me.btnPrint
        Me.CancelButton = Me.btnCancel
    End Sub

End Class
