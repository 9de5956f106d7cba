' Dialog that asks whether to insert pages from another PDF or a blank page, and where to put them
' in a document whose page count and current page the caller passes in. The constructor clamps
' those two numbers and sets the defaults. On Load, the designer layout is replaced once by nested
' table panels built in code, and then the whole control tree is passed to
' Localization.TranslateControlTree. Radio changes enable or disable the inputs that depend on
' them. Insert closes with OK only after validation passes, and the caller then reads the four
' read-only properties.
Imports TorteNix.Localization

Public Class InsertPagesForm
    ''' <summary>
    ''' Page count after clamping to at least 1; it sets the upper limit of the page spinner.
    ''' </summary>
    Private ReadOnly _documentPageCount As Integer
    ''' <summary>
    ''' Current page, one-based, clamped into 1.._documentPageCount by the constructor; the position
    ''' labels and InsertPageIndex are built from it.
    ''' </summary>
    Private ReadOnly _currentPageNumber As Integer
    ''' <summary>
    ''' Guard so the layout is built only once, even if Load is raised again for the same instance.
    ''' </summary>
    Private _modernLayoutApplied As Boolean = False

    ''' <summary>
    ''' Load handler that builds the code-driven layout. It runs inside MyBase.OnLoad, so it
    ''' finishes before OnLoad passes the rebuilt tree to TranslateControlTree.
    ''' </summary>
    Private Sub InsertPagesForm_Load_Layout(sender As Object, e As EventArgs) Handles Me.Load
        ApplyModernLayout()
    End Sub

    ''' <summary>
    ''' Takes the designer's controls out of their containers and re-parents them into auto-sized
    ''' TableLayoutPanels and a FlowLayoutPanel. All spacing is scaled from the font through a
    ''' single unit, m. The two radio groups end up in different parent panels, and that separation
    ''' is what keeps source and position choices independent.
    ''' </summary>
    Private Sub ApplyModernLayout()
        If _modernLayoutApplied Then Return
        _modernLayoutApplied = True

        ' Integer division with a floor of 4: a font height of 15 gives 5 and a label margin of
        ' 40, while a height of 9 gives 3, which is raised to 4.
        Dim m As Integer = Math.Max(4, Me.Font.Height \ 3) ''adding this one just to try a bit more spacing
        Dim labelMargin As Integer = m * 8
        ' The path box is as wide as forty "x" characters in the form font, so its width follows
        ' the font rather than fixed pixels.
        Dim inputWidth As Integer = TextRenderer.MeasureText(New String("x"c, 40), Me.Font).Width
        ' If "0000" measures 30 px and m is 5, this is 80; the page spinner gets 80 and the page
        ' list box gets twice that, 160.
        Dim pageNumberWidth As Integer = TextRenderer.MeasureText("0000", Me.Font).Width + m * 10

        Dim textColor As Color = Color.FromArgb(64, 64, 64)
        Dim mutedTextColor As Color = Color.FromArgb(120, 120, 120)
        Dim panelBackColor As Color = Color.White

        ' Suspending layout lets the many property changes below settle in one layout pass at
        ' ResumeLayout(True).
        Me.SuspendLayout()
        ' Clearing detaches the designer placements; every control used below is added back into a
        ' new panel, and any control not added back stays off the form.
        Me.Controls.Clear()
        grpSource.Controls.Clear()
        grpPosition.Controls.Clear()
        ' an application-modal top-level window, not a docked child
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = panelBackColor
        ' size the window from its content
        Me.MinimumSize = Nothing
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Padding = Padding.Empty

        rbFromPdf.Text = Tr("Pages from another PDF")
        rbBlankPage.Text = Tr("Blank page")
        lblPdfFile.Text = Tr("PDF file:")
        lblSourcePages.Text = Tr("Pages:")
        btnBrowse.Text = Tr("Browse...")
        ' The page number is appended after the string from Tr, so the number itself never goes
        ' through Tr.
        rbBeforeCurrent.Text = Tr("Before the current page (page ") & _currentPageNumber.ToString() & ")"
        rbAfterCurrent.Text = Tr("After the current page (page ") & _currentPageNumber.ToString() & ")"
        rbBeforePage.Text = Tr("Before page:")
        btnInsert.Text = Tr("Insert")
        btnCancel.Text = Tr("Cancel")

        ' ----- Style controls -----
        For Each lbl As Label In New Label() {lblPdfFile, lblSourcePages}
            lbl.AutoSize = True
            lbl.ForeColor = textColor
            lbl.Anchor = AnchorStyles.Left   ' only Left anchor, so the height stays natural
            lbl.Margin = New Padding(labelMargin, m, m * 3, m)
        Next

        For Each rb As RadioButton In New RadioButton() {rbFromPdf, rbBlankPage, rbBeforeCurrent, rbAfterCurrent, rbBeforePage}
            rb.AutoSize = True
            rb.Anchor = AnchorStyles.Left
            rb.Margin = New Padding(0, m, m * 3, m)
        Next

        txtPdfFile.Width = inputWidth
        txtPdfFile.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtPdfFile.Margin = New Padding(0, m, m * 2, m)

        txtSourcePages.Width = pageNumberWidth * 2
        txtSourcePages.Anchor = AnchorStyles.Left
        txtSourcePages.Margin = New Padding(0, m, m * 2, m)

        nudPageNumber.Width = pageNumberWidth
        nudPageNumber.TextAlign = HorizontalAlignment.Right
        nudPageNumber.Anchor = AnchorStyles.Left
        nudPageNumber.Margin = New Padding(0, m, 0, m)

        ' Browse is a small secondary button. Give it a fixed tuned size and flat style.
        btnBrowse.AutoSize = False
        ' The button is two pixels taller than the path box so the two line up in row 1; its width
        ' is its own caption plus six units of padding.
        btnBrowse.Size = New Size(TextRenderer.MeasureText(Tr("Browse..."), Me.Font).Width + m * 6, txtPdfFile.Height + 2)
        btnBrowse.FlatStyle = FlatStyle.Flat
        btnBrowse.UseVisualStyleBackColor = False
        btnBrowse.BackColor = Color.White
        btnBrowse.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        btnBrowse.FlatAppearance.BorderSize = 1
        btnBrowse.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)

        btnBrowse.Anchor = AnchorStyles.Left
        btnBrowse.Margin = New Padding(0, m, 0, m)
        btnBrowse.Cursor = Cursors.Hand

        ' a muted hint next to the page list, useful but not shouting
        Dim hintLabel As New Label() With {
        .Text = Tr(""),
        .AutoSize = True,
        .ForeColor = mutedTextColor,
        .Anchor = AnchorStyles.Left,
        .Margin = New Padding(0, m, 0, m)
    }

        ' ----- Layout of the source group: a grid with label / input / optional button columns -----
        Dim sourceTable As New TableLayoutPanel() With {
        .ColumnCount = 3,
        .RowCount = 4,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Margin = Padding.Empty,
        .Padding = Padding.Empty
    }
        ' Three auto-sized columns and four auto-sized rows; every column and row takes the size
        ' of its widest or tallest control.
        sourceTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        sourceTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        sourceTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i = 1 To 4
            sourceTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        ' Row 0: source type radio spans the whole width
        sourceTable.Controls.Add(rbFromPdf, 0, 0)
        ' Spanning all three columns keeps a long radio caption from widening the label column.
        sourceTable.SetColumnSpan(rbFromPdf, 3)

        ' Row 1: PDF file input and browse button
        sourceTable.Controls.Add(lblPdfFile, 0, 1)
        sourceTable.Controls.Add(txtPdfFile, 1, 1)
        sourceTable.Controls.Add(btnBrowse, 2, 1)

        ' Row 2: pages input and hint
        sourceTable.Controls.Add(lblSourcePages, 0, 2)
        sourceTable.Controls.Add(txtSourcePages, 1, 2)
        sourceTable.Controls.Add(hintLabel, 2, 2)
        hintLabel.Anchor = AnchorStyles.Left
        txtSourcePages.Anchor = AnchorStyles.Left

        ' Row 3: the blank page radio spans the whole width
        sourceTable.Controls.Add(rbBlankPage, 0, 3)
        sourceTable.SetColumnSpan(rbBlankPage, 3)

        ' The lambda keeps a reference to the local hint label, so the label keeps following the
        ' PDF radio after this method returns; the next line sets the label's state once at the
        ' start.
        AddHandler rbFromPdf.CheckedChanged, Sub() hintLabel.Enabled = rbFromPdf.Checked
        hintLabel.Enabled = rbFromPdf.Checked

        ' Put the table inside the source group with a comfortable inset. It is placed, not
        ' docked: filling its AutoSize group box, Mono grows box and table without end.
        grpSource.Text = Tr("Source")
        grpSource.AutoSize = True
        grpSource.AutoSizeMode = AutoSizeMode.GrowAndShrink
        grpSource.Padding = New Padding(m * 2)
        grpSource.Margin = New Padding(m)
        ' Fill docking lets both group boxes take the width of the body's single column, so they
        ' line up with each other.
        grpSource.Dock = DockStyle.Fill
        sourceTable.Location = grpSource.DisplayRectangle.Location
        grpSource.Controls.Add(sourceTable)

        ' ----- Layout of the position group -----
        Dim positionTable As New TableLayoutPanel() With {
        .ColumnCount = 2,
        .RowCount = 3,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Margin = Padding.Empty,
        .Padding = Padding.Empty
    }
        ' Row 2 holds the "before page" radio next to its spinner; rows 0 and 1 span both columns.
        positionTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        positionTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i = 1 To 3
            positionTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        ' These three radios share positionTable and no other radios, so exactly one position
        ' stays checked, separately from the source choice.
        positionTable.Controls.Add(rbBeforeCurrent, 0, 0)
        positionTable.SetColumnSpan(rbBeforeCurrent, 2)
        positionTable.Controls.Add(rbAfterCurrent, 0, 1)
        positionTable.SetColumnSpan(rbAfterCurrent, 2)
        positionTable.Controls.Add(rbBeforePage, 0, 2)
        positionTable.Controls.Add(nudPageNumber, 1, 2)

        grpPosition.Text = Tr("Insert position")
        grpPosition.AutoSize = True
        grpPosition.AutoSizeMode = AutoSizeMode.GrowAndShrink
        grpPosition.Padding = New Padding(m * 2)
        grpPosition.Margin = New Padding(m)
        grpPosition.Dock = DockStyle.Fill
        positionTable.Location = grpPosition.DisplayRectangle.Location
        grpPosition.Controls.Add(positionTable)

        ' ----- Assemble the form: groups stacked, then a flat footer with Insert and Cancel -----
        Dim body As New TableLayoutPanel() With {
        .ColumnCount = 1,
        .RowCount = 2,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Padding = New Padding(m * 3, m * 3, m * 3, m * 2),
        .Margin = Padding.Empty,
        .Dock = DockStyle.Fill,
        .BackColor = panelBackColor
    }
        ' Groups stack top to bottom in one auto-sized column, so the wider group sets the width
        ' of both.
        body.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        body.Controls.Add(grpSource, 0, 0)
        body.Controls.Add(grpPosition, 0, 1)

        ' Equal button sizes, derived from the text width
        Dim cancelWidth As Integer = TextRenderer.MeasureText(Tr("Cancel"), Me.Font).Width + m * 8
        Dim buttonHeight As Integer = Me.Font.Height + m * 3
        For Each btn As Button In New Button() {btnInsert, btnCancel}
            btn.AutoSize = False
            btn.Size = New Size(cancelWidth, buttonHeight)
            btn.Margin = New Padding(m * 2, 0, 0, 0)
            btn.FlatStyle = FlatStyle.Flat
            btn.UseVisualStyleBackColor = False
            btn.Cursor = Cursors.Hand
        Next

        btnInsert.BackColor = Color.FromArgb(0, 103, 192)
        btnInsert.ForeColor = Color.White
        btnInsert.FlatAppearance.BorderSize = 0
        btnInsert.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        btnInsert.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)
        btnCancel.BackColor = Color.White
        btnCancel.ForeColor = Color.Black
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        btnCancel.FlatAppearance.BorderSize = 1
        btnCancel.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)

        ' The footer is not allowed to wrap, so the two buttons stay on one line; RightToLeft flow
        ' keeps them against the right edge.
        Dim footer As New FlowLayoutPanel() With {
        .FlowDirection = FlowDirection.RightToLeft,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Dock = DockStyle.Fill,
        .BackColor = Color.FromArgb(243, 243, 243),
        .Padding = New Padding(m * 3),
        .Margin = Padding.Empty,
        .WrapContents = False
    }
        footer.Controls.Add(btnCancel)   ' right to left, so Cancel, added first, ends up rightmost
        footer.Controls.Add(btnInsert)

        ' ----- Assemble the form: the body and the footer stacked -----
        Dim root As New TableLayoutPanel() With {
        .ColumnCount = 1,
        .RowCount = 2,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Location = New Drawing.Point(0, 0),
        .Margin = Padding.Empty,
        .Padding = Padding.Empty,
        .BackColor = panelBackColor
    }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.Controls.Add(body, 0, 0)
        root.Controls.Add(footer, 0, 1)
        Me.Controls.Add(root)

        ' Tab order within each container: the source controls top to bottom,
        ' then the position controls, the two groups, the body and the footer, Insert before Cancel
        Dim tabOrder As Control() = {
        rbFromPdf, lblPdfFile, txtPdfFile, btnBrowse,
        lblSourcePages, txtSourcePages, hintLabel, rbBlankPage
    }
        ' The array index becomes the TabIndex, so the source controls are numbered 0 to 7 in the
        ' order listed.
        For i = 0 To tabOrder.Length - 1
            tabOrder(i).TabIndex = i
        Next
        ' TabIndex values count only within their own parent, so each container below starts again
        ' at 0.
        rbBeforeCurrent.TabIndex = 0
        rbAfterCurrent.TabIndex = 1
        rbBeforePage.TabIndex = 2
        nudPageNumber.TabIndex = 3
        grpSource.TabIndex = 0
        grpPosition.TabIndex = 1
        body.TabIndex = 0
        footer.TabIndex = 1
        btnInsert.TabIndex = 0
        btnCancel.TabIndex = 1

        ' Enter clicks Insert, which runs validation, and Escape clicks Cancel.
        Me.AcceptButton = btnInsert
        Me.CancelButton = btnCancel
        Me.ActiveControl = btnBrowse
        Me.ResumeLayout(True)
    End Sub


    ''' <summary>
    ''' MyBase.OnLoad raises Load, which builds the layout first, so the translation pass afterwards
    ''' sees the final control tree, including the hint label created in code.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Apply the workspace language to the dialog controls
        Localization.TranslateControlTree(Me)
    End Sub

    ''' <summary>
    ''' Clamping example: a count of 0 becomes 1, and a current page of 9 in a 5-page document
    ''' becomes 5, while 0 becomes 1.
    ''' </summary>
    Public Sub New(documentPageCount As Integer, currentPageNumber As Integer)
        ' This call is required by the designer.
        InitializeComponent()

        _documentPageCount = Math.Max(1, documentPageCount)
        _currentPageNumber = Math.Max(1, Math.Min(currentPageNumber, _documentPageCount))

        ' Minimum and Maximum are set before Value because NumericUpDown rejects a Value outside
        ' its range; with the default maximum of 100, page 150 would throw.
        nudPageNumber.Minimum = 1D
        nudPageNumber.Maximum = CDec(_documentPageCount)
        nudPageNumber.Value = CDec(_currentPageNumber)

        rbFromPdf.Checked = True
        rbAfterCurrent.Checked = True
        ' Default page selection, shown in the box until the user changes it.
        txtSourcePages.Text = Pick("all", "alle")

        ' Explicit calls make the enabled states match the defaults even if the Checked
        ' assignments above raised no change event.
        UpdateSourceControls()
        UpdatePositionControls()

    End Sub

    ''' <summary>
    ''' True when the blank-page radio is chosen; in that case the path and page selection are not
    ''' validated.
    ''' </summary>
    Public ReadOnly Property InsertBlankPage As Boolean
        Get
            Return rbBlankPage.Checked
        End Get
    End Property

    ''' <summary>
    ''' The path is trimmed, the same way ValidateInput trimmed it before checking that the file
    ''' exists.
    ''' </summary>
    Public ReadOnly Property SourcePdfPath As String
        Get
            Return txtPdfFile.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Returns the page text trimmed; ValidateInput only checks that it is not blank, so its format
    ''' is left to the caller.
    ''' </summary>
    Public ReadOnly Property SourcePageSelection As String
        Get
            Return txtSourcePages.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Zero-based insert position. With current page 5, "before current" gives 4, "after current"
    ''' gives 5, and "before page 3" gives 2. The result ranges from 0 to the page count, where the
    ''' page count means after the last page.
    ''' </summary>
    Public ReadOnly Property InsertPageIndex As Integer
        Get
            If rbBeforeCurrent.Checked Then
                Return _currentPageNumber - 1
            ElseIf rbAfterCurrent.Checked Then
                Return _currentPageNumber
            ElseIf rbBeforePage.Checked Then
                Return Convert.ToInt32(nudPageNumber.Value) - 1
            End If
            ' Reached only if no position radio is checked; it behaves like "after current".
            Return _currentPageNumber
        End Get
    End Property

    Private Sub SourceType_CheckedChanged(sender As Object, e As EventArgs) Handles rbFromPdf.CheckedChanged, rbBlankPage.CheckedChanged
        UpdateSourceControls()
    End Sub

    ''' <summary>
    ''' Enables the path, browse and page controls only for a PDF source; the hint label is handled
    ''' by its own lambda.
    ''' </summary>
    Private Sub UpdateSourceControls()
        Dim useExternalPdf As Boolean = rbFromPdf.Checked
        lblPdfFile.Enabled = useExternalPdf
        txtPdfFile.Enabled = useExternalPdf
        btnBrowse.Enabled = useExternalPdf
        lblSourcePages.Enabled = useExternalPdf
        txtSourcePages.Enabled = useExternalPdf
    End Sub

    Private Sub Position_CheckedChanged(sender As Object, e As EventArgs) Handles _
        rbBeforeCurrent.CheckedChanged, rbAfterCurrent.CheckedChanged, rbBeforePage.CheckedChanged
        UpdatePositionControls()
    End Sub

    ''' <summary>
    ''' The spinner is only used by the "before page" option, so it is disabled for the other two.
    ''' </summary>
    Private Sub UpdatePositionControls()
        nudPageNumber.Enabled = rbBeforePage.Checked
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        ' The Using block disposes the dialog whether or not a file was chosen.
        Using dialog As New OpenFileDialog()
            dialog.Title = Tr("Select PDF")
            dialog.Filter = Tr("PDF files (*.pdf)|*.pdf|All files (*.*)|*.*")
            ' FilterIndex is one-based, so 1 selects the PDF filter first.
            dialog.FilterIndex = 1
            dialog.CheckFileExists = True
            dialog.Multiselect = False

            ' The box is changed only on OK, so cancelling keeps any path the user already typed.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                txtPdfFile.Text = dialog.FileName
            End If
        End Using
    End Sub

    Private Sub btnInsert_Click(sender As Object, e As EventArgs) Handles btnInsert.Click
        ' On failure the form stays open, and focus is already on the offending field.
        If ValidateInput() Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' The caller sees Cancel and should ignore the properties.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs its checks only for a PDF source: a non-blank path, an existing file, a non-empty
    ''' result from PdfFileCheck.GetOpenProblem, and a non-blank page list. It stops at the first
    ''' failure.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        If rbFromPdf.Checked Then
            If String.IsNullOrWhiteSpace(txtPdfFile.Text) Then
                MessageBox.Show(Me, Tr("Select a PDF file first."), Tr("Insert Pages"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                txtPdfFile.Focus()
                Return False
            End If
            ' The blank check above ran on the raw text, and this existence check runs on the
            ' trimmed path.
            If Not IO.File.Exists(txtPdfFile.Text.Trim()) Then
                MessageBox.Show(Me, Tr("The selected PDF file does not exist."), Tr("Insert Pages"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtPdfFile.Focus()
                Return False
            End If
            Dim openProblem As String = ""
            Dim problem As String = PdfFileCheck.GetOpenProblem(txtPdfFile.Text.Trim(), openProblem)
            ' Any non-empty text from GetOpenProblem is shown as the message itself, and insertion
            ' is refused.
            If problem <> "" Then
                MessageBox.Show(Me, problem, Tr("Insert Pages"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtPdfFile.Focus()
                Return False
            End If
            If String.IsNullOrWhiteSpace(txtSourcePages.Text) Then
                MessageBox.Show(Me, Tr("Enter the pages to insert.") & Environment.NewLine & Environment.NewLine & Tr("Examples: all, 1, 1,3,5 or 2-6"), Tr("Insert Pages"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                txtSourcePages.Focus()
                Return False
            End If
        End If

        ' The blank-page choice always passes, since it needs no input.
        Return True
    End Function

    ''' <summary>
    ''' Second Load handler; it assigns the same Enter and Escape buttons as ApplyModernLayout, so
    ''' either handler leaves the same result.
    ''' </summary>
    Private Sub InsertPagesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.AcceptButton = btnInsert
        Me.CancelButton = btnCancel
    End Sub
End Class
