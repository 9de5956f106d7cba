' Modal dialog that gathers an ordered list of existing PDF paths and hands a copy back through
' Files after an OK result. The constructor filters the initial paths, builds the whole layout in
' code, then fills the list box. Each later edit (add, remove, move) changes _files first and then
' calls RefreshList, which rebuilds the list box from _files and reselects a clamped index.
' UpdateButtons runs after each rebuild and on each selection change, so button states follow the
' current selection and count. All sizes derive from the form font, so Font must be set before
' BuildLayout runs.
Imports System.IO

Public Class CombinePdfForm

    ' Ergebnis: eine frei editierbare Liste von PDFs, in der gewünschten
    ' Reihenfolge. Hinzugefügt wird über Add..., umsortiert über die Move-
    ' Buttons; "Combine..." übernimmt die Liste und bestätigt das Dialog-
    ' Ergebnis.
    Private ReadOnly _files As New List(Of String)

    ''' <summary>
    ''' Returns a new list, so callers that modify the result do not change the dialog's own order.
    ''' </summary>
    Public ReadOnly Property Files As List(Of String)
        Get
            Return New List(Of String)(_files)
        End Get
    End Property

    Public Sub New(initialFiles As IEnumerable(Of String),
                   Optional baseFont As Font = Nothing)
        ' Assigned before BuildLayout because every width and height there is measured from Font.
        If baseFont IsNot Nothing Then
            Font = baseFont
        End If
        Text = Localization.Tr("Combine PDFs")

        ' A Nothing argument yields an empty list; blank paths and paths that do not exist are
        ' skipped without notice, and the remaining order is kept.
        If initialFiles IsNot Nothing Then
            For Each fn As String In initialFiles
                If Not String.IsNullOrWhiteSpace(fn) _
                    AndAlso File.Exists(fn) Then

                    _files.Add(fn)
                End If
            Next
        End If

        BuildLayout()
        ' Selects the first entry if there is one; with fewer than two files Combine starts
        ' disabled.
        RefreshList(0)
    End Sub

    Private Sub BuildLayout()
        ' Base spacing step, e.g. Font.Height 15 gives 15 \ 3 = 5; small fonts are floored at 4.
        Dim unit As Integer = Math.Max(4, Font.Height \ 3)

        SuspendLayout()
        SetupDialogWindow()

        ' Without IntegralHeight the box keeps exactly 12 font lines; the width fits about 60
        ' characters, and longer entries scroll horizontally.
        lstFiles.IntegralHeight = False
        lstFiles.HorizontalScrollbar = True
        lstFiles.Width = TextRenderer.MeasureText(
            New String("x"c, 60), Font).Width
        lstFiles.Height = Font.Height * 12
        lstFiles.Margin = New Padding(0, 0, unit * 2, 0)

        ' Schaltflächen in einer Spalte rechts von der Liste; alle auf
        ' die Breite der Beschriftung "Move Down" vereinheitlicht.
        Dim moveButtonWidth As Integer =
            TextRenderer.MeasureText(Localization.Tr("Move Down"), Font).Width + (unit * 8)
        ' With unit 5 each side button is the "Move Down" text width plus 40 wide and Font.Height
        ' plus 15 high; all four share this size.
        Dim moveButtonHeight As Integer = Font.Height + (unit * 3)

        btnAdd.Text = Localization.Tr("Add...")
        btnRemove.Text = Localization.Tr("Remove")
        btnUp.Text = Localization.Tr("Move Up")
        btnDown.Text = Localization.Tr("Move Down")

        Dim moveButtons As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .Margin = Padding.Empty
        }

        For Each button As Button In {btnAdd, btnRemove, btnUp, btnDown}
            button.AutoSize = False
            button.Size = New Size(moveButtonWidth, moveButtonHeight)
            button.Margin = New Padding(0, 0, 0, unit)
            button.FlatStyle = FlatStyle.Flat
            button.UseVisualStyleBackColor = False
            button.BackColor = Color.White
            button.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
            button.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
            button.Cursor = Cursors.Hand
            moveButtons.Controls.Add(button)
        Next

        AddHandler btnAdd.Click, AddressOf btnAdd_Click
        ' The lambdas ignore sender and arguments; -1 moves the entry up, +1 down.
        AddHandler btnRemove.Click, Sub() RemoveSelected()
        AddHandler btnUp.Click, Sub() MoveSelected(-1)
        AddHandler btnDown.Click, Sub() MoveSelected(1)

        ' Also fires when RefreshList sets SelectedIndex, which is how button states follow each
        ' rebuild.
        AddHandler lstFiles.SelectedIndexChanged,
            Sub() UpdateButtons()

        lblHint.Text = Localization.Tr("The files are combined in this order into " &
            "one new PDF.") & Environment.NewLine &
            Localization.Tr("Unsaved changes in the open document are not included.")
        lblHint.AutoSize = True
        lblHint.ForeColor = Color.FromArgb(120, 120, 120)
        lblHint.Margin = New Padding(0, unit * 2, 0, 0)

        Dim content As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(unit * 3, unit * 3, unit * 3, unit * 2),
            .Margin = Padding.Empty,
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }
        content.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.Controls.Add(lstFiles, 0, 0)
        content.Controls.Add(moveButtons, 1, 0)
        content.Controls.Add(lblHint, 0, 1)
        ' The hint spans both columns so it sits under the list and the button column.
        content.SetColumnSpan(lblHint, 2)

        btnAction.Text = Localization.Tr("Combine...")
        AddHandler btnAction.Click, AddressOf btnAction_Click

        Controls.Add(CreateRoot(content, CreateFooter(btnAction, btnCancel, unit)))

        ' Enter runs btnAction_Click with its count check; Escape triggers Cancel.
        AcceptButton = btnAction
        CancelButton = btnCancel
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Rebuilds every row from _files, e.g. "2.  b.pdf   (C:\Docs)", so the list box never holds
    ''' its own order; selectIndex is clamped, e.g. 5 with three files selects index 2.
    ''' </summary>
    Private Sub RefreshList(selectIndex As Integer)
        lstFiles.BeginUpdate()
        lstFiles.Items.Clear()
        For i As Integer = 0 To _files.Count - 1
            lstFiles.Items.Add((i + 1).ToString() & ".  " &
                Path.GetFileName(_files(i)) &
                "   (" & Path.GetDirectoryName(_files(i)) & ")")
        Next
        lstFiles.EndUpdate()

        ' With an empty list nothing is selected and Items.Clear leaves SelectedIndex at -1
        ' without an event, so UpdateButtons is called directly.
        If _files.Count > 0 Then
            lstFiles.SelectedIndex = Math.Max(0,
                Math.Min(selectIndex, _files.Count - 1))
        End If
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Remove needs a selection, Up needs index &gt; 0, Down needs a row below it; Combine needs at
    ''' least two files regardless of selection.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim idx As Integer = lstFiles.SelectedIndex
        btnRemove.Enabled = idx >= 0
        btnUp.Enabled = idx > 0
        btnDown.Enabled = idx >= 0 AndAlso idx < _files.Count - 1
        btnAction.Enabled = _files.Count >= 2
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = Localization.Tr("Add PDF files")
            dlg.Filter = Localization.Tr("PDF Files (*.pdf)|*.pdf")
            dlg.Multiselect = True

            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Mehrfachauswahl wird hinter dem markierten Eintrag eingefügt,
            ' ohne Markierung am Ende.
            Dim insertAt As Integer =
                If(lstFiles.SelectedIndex >= 0,
                   lstFiles.SelectedIndex + 1, _files.Count)
            ' Example: with index 1 selected and two files chosen, they go to 2 and 3 in dialog
            ' order and insertAt ends at 4. Paths are inserted as returned, so a file already
            ' listed is added again.
            For Each fn As String In dlg.FileNames
                _files.Insert(insertAt, fn)
                insertAt += 1
            Next
            ' Selects the last inserted file (index 3 in the example).
            RefreshList(insertAt - 1)
        End Using
    End Sub

    ''' <summary>
    ''' After removing, the same index is reselected, which points at the next file; removing the
    ''' last of three (index 2) clamps to index 1.
    ''' </summary>
    Private Sub RemoveSelected()
        Dim idx As Integer = lstFiles.SelectedIndex
        If idx < 0 Then
            Return
        End If
        _files.RemoveAt(idx)
        RefreshList(idx)
    End Sub

    ''' <summary>
    ''' Example: index 0 moving down gives target 1; removing at 0 then inserting at 1 swaps the two
    ''' entries. Moves past either end return without change.
    ''' </summary>
    Private Sub MoveSelected(direction As Integer)
        Dim idx As Integer = lstFiles.SelectedIndex
        Dim target As Integer = idx + direction
        If idx < 0 OrElse target < 0 OrElse
            target >= _files.Count Then

            Return
        End If

        Dim fn As String = _files(idx)
        _files.RemoveAt(idx)
        _files.Insert(target, fn)
        RefreshList(target)
    End Sub

    Private Sub btnAction_Click(sender As Object, e As EventArgs)
        ' Checked again here so an OK result never leaves with fewer than two files.
        If _files.Count < 2 Then
            MessageBox.Show(Me, Localization.Tr("Add at least two PDF files."),
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Setting DialogResult before Close is what the caller sees as confirmation.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Action and Cancel share one size, the wider of the two captions plus unit * 8, so they line
    ''' up.
    ''' </summary>
    Private Function CreateFooter(actionButton As Button,
                                  cancelButton As Button,
                                  unit As Integer) As FlowLayoutPanel

        Dim buttonWidth As Integer = Math.Max(
            TextRenderer.MeasureText(Localization.Tr("Cancel"), Font).Width,
            TextRenderer.MeasureText(actionButton.Text, Font).Width
        ) + (unit * 8)
        Dim buttonHeight As Integer = Font.Height + (unit * 3)

        For Each button As Button In {actionButton, cancelButton}
            button.AutoSize = False
            button.Size = New Size(buttonWidth, buttonHeight)
            button.Margin = New Padding(unit * 2, 0, 0, 0)
            button.FlatStyle = FlatStyle.Flat
            button.UseVisualStyleBackColor = False
            button.Cursor = Cursors.Hand
        Next

        actionButton.BackColor = Color.FromArgb(0, 103, 192)
        actionButton.ForeColor = Color.White
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.FlatAppearance.MouseOverBackColor =
            Color.FromArgb(0, 90, 170)
        actionButton.FlatAppearance.MouseDownBackColor =
            Color.FromArgb(0, 75, 145)
        cancelButton.Text = Localization.Tr("Cancel")
        cancelButton.BackColor = Color.White
        cancelButton.ForeColor = Color.Black
        cancelButton.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        cancelButton.FlatAppearance.BorderSize = 1
        cancelButton.FlatAppearance.MouseOverBackColor =
            Color.FromArgb(235, 235, 235)
        ' Gives the modal form its Cancel result when clicked, without a Click handler.
        cancelButton.DialogResult = DialogResult.Cancel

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
        ' With RightToLeft flow the first control added sits rightmost, so Cancel ends up right of
        ' the action button.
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
        ' The window sizes itself to the root panel, which in turn grows with its content.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    ''' <summary>
    ''' Stacks the content grid above the footer in a single auto-sized column at the form's
    ''' top-left corner.
    ''' </summary>
    Private Function CreateRoot(content As Control,
                                footer As Control) As TableLayoutPanel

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
End Class
