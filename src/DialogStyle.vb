''' <summary>
''' Assembles small fixed-size tool dialogs from a shared spacing unit. A caller prepares the form
''' with SetupDialogWindow, then builds a field grid with CreateFieldTable, filling it with
''' FieldLabel captions and input controls initialised by SetupNumber. ApplyFieldMargins runs once
''' those controls are in the grid. CreateContent pads the grid, CreateFooter styles and lays out
''' the two buttons, and CreateRoot stacks content above footer. Every panel auto-sizes with
''' GrowAndShrink, so the form's final size comes from its contents rather than from a fixed size.
''' The action button's text must be set before CreateFooter, because the footer measures it to size
''' both buttons.
''' </summary>
Friend Module DialogStyle
    ' Shared layout helpers for the small tool dialogs. Every dialog is built
    ' the same way from a single "unit" spacing value, so spacing stays
    ' consistent.

    Public Sub SetupNumber(nud As NumericUpDown, minimum As Decimal, maximum As Decimal, increment As Decimal, decimalPlaces As Integer, value As Single)
        ' Minimum and Maximum are assigned before Value because NumericUpDown throws when Value
        ' falls outside its current range.
        nud.Minimum = minimum
        nud.Maximum = maximum
        nud.Increment = increment
        nud.DecimalPlaces = decimalPlaces
        ' The value is clamped into the range instead of failing, e.g. 150 with maximum 100
        ' becomes 100 and -5 with minimum 0 becomes 0.
        nud.Value = Math.Max(minimum, Math.Min(maximum, CDec(value)))
    End Sub

    ''' <summary>
    ''' The right margin of two units separates the caption from its field, and the bottom margin of
    ''' one unit spaces the rows, e.g. unit 4 gives right 8 and bottom 4.
    ''' </summary>
    Public Function FieldLabel(caption As String, unit As Integer) As Label
        Return New Label With {
            .Text = caption,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 0, unit * 2, unit)
        }
    End Function

    Public Function CreateFieldTable(columns As Integer) As TableLayoutPanel
        Dim table As New TableLayoutPanel With {
            .ColumnCount = columns,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        ' Adds one AutoSize column per requested column, so each column is as wide as its widest
        ' control; rows are not styled here.
        For i As Integer = 1 To columns
            table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Next
        Return table
    End Function

    Public Sub ApplyFieldMargins(table As TableLayoutPanel, unit As Integer)
        ' Only direct children of the table are visited; controls nested inside other containers
        ' keep their margins.
        For Each ctrl As Control In table.Controls
            ' Input controls always receive the field margin, while any other control gets it only
            ' when its margin is still empty, so a caption from FieldLabel keeps its own margin.
            If TypeOf ctrl Is NumericUpDown OrElse TypeOf ctrl Is ComboBox OrElse TypeOf ctrl Is TextBox _
               OrElse TypeOf ctrl Is Button OrElse TypeOf ctrl Is CheckBox OrElse ctrl.Margin = Padding.Empty Then
                ' The right gap of three units is wider than the label gap of two, e.g. unit 4
                ' gives 12 after a field and 8 after a caption.
                ctrl.Margin = New Padding(0, 0, unit * 3, unit)
            End If
        Next
    End Sub

    Public Sub SetupDialogWindow(dialog As Form)
        dialog.FormBorderStyle = FormBorderStyle.FixedDialog
        dialog.MaximizeBox = False
        dialog.MinimizeBox = False
        dialog.ShowInTaskbar = False
        dialog.ShowIcon = False
        dialog.StartPosition = FormStartPosition.CenterParent
        dialog.BackColor = Color.White
        ' With AutoSize and GrowAndShrink the form fits itself to the root panel, and FixedDialog
        ' stops the user from resizing it.
        dialog.AutoSize = True
        dialog.AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Public Function CreateContent(inner As Control, unit As Integer) As TableLayoutPanel
        Dim content As New TableLayoutPanel With {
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
        content.Controls.Add(inner, 0, 0)
        Return content
    End Function

    Public Function CreateFooter(dialog As Form, actionButton As Button, cancelButton As Button, unit As Integer) As FlowLayoutPanel
        ' Both buttons share the wider of the two text widths plus eight units, e.g. text widths
        ' 50 and 70 with unit 4 give 102. The Cancel width is measured from the same localized
        ' string assigned later.
        Dim buttonWidth As Integer = Math.Max(TextRenderer.MeasureText(Localization.Tr("Cancel"), dialog.Font).Width,
                                              TextRenderer.MeasureText(actionButton.Text, dialog.Font).Width) + unit * 8
        ' Height is the font height plus three units, e.g. a font height of 15 with unit 4 gives
        ' 27.
        Dim buttonHeight As Integer = dialog.Font.Height + unit * 3

        For Each dialogButton As Button In {actionButton, cancelButton}
            ' AutoSize is turned off so that the computed Size is kept instead of being
            ' recalculated from the text.
            dialogButton.AutoSize = False
            dialogButton.Size = New Size(buttonWidth, buttonHeight)
            dialogButton.Margin = New Padding(unit * 2, 0, 0, 0)
            dialogButton.FlatStyle = FlatStyle.Flat
            dialogButton.UseVisualStyleBackColor = False
            dialogButton.Cursor = Cursors.Hand
        Next

        ' The action button is drawn flat and borderless, with separate background colors for
        ' hover and press.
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
        ' Because of this DialogResult, clicking Cancel closes a dialog shown with ShowDialog; the
        ' action button gets no DialogResult here, so the caller decides how it closes.
        cancelButton.DialogResult = DialogResult.Cancel

        Dim footer As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(243, 243, 243),
            .Padding = New Padding(unit * 3),
            .Margin = Padding.Empty,
            .WrapContents = False
        }
        ' The order of adds matters: Cancel goes in first so it ends up rightmost, with the action
        ' button to its left.
        footer.Controls.Add(cancelButton)
        footer.Controls.Add(actionButton)
        Return footer
    End Function

    Public Function CreateRoot(content As Control, footer As Control) As TableLayoutPanel
        Dim root As New TableLayoutPanel With {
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
        ' Content takes row 0 and footer row 1, both AutoSize, so the footer always sits directly
        ' below the fields.
        root.Controls.Add(content, 0, 0)
        root.Controls.Add(footer, 0, 1)
        Return root
    End Function

End Module
