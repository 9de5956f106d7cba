' Runs a modal editor for a note and its arrow. PrepareNewNote fills blank defaults, and LoadNote
' copies values out of existing NoteObject and ArrowObject instances. The chosen colors and
' arrowhead style live in private fields, and the sizes live in the NumericUpDown controls. On the
' first Load, the designer layout is torn down and rebuilt as nested table and flow panels, and
' the arrowhead combo is created first if no earlier call made it. On OK, values are written back
' into the loaded objects only when both were supplied; otherwise callers read them through the
' read-only properties.
Option Strict On

Public Class FormNoteEditor
    Inherits Form

    ''' <summary>
    ''' Guards the rebuild so it happens once; a second run would clear the form's controls again
    ''' and try to re-nest the same groups.
    ''' </summary>
    Private _modernLayoutApplied As Boolean = False

    ''' <summary>
    ''' Runs from inside MyBase.OnLoad, so the layout is rebuilt before the OnLoad override below
    ''' passes the form to Localization.TranslateControlTree.
    ''' </summary>
    Private Sub FormNoteEditor_Load_Layout(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyModernLayout()
    End Sub

    Private Sub ApplyModernLayout()
        If _modernLayoutApplied Then
            Return
        End If
        _modernLayoutApplied = True

        ' Must come before Controls.Clear so the arrowhead label and combo exist and can be placed
        ' in the arrow table; it does nothing if PrepareNewNote or LoadNote already created them.
        EnsureArrowHeadStyleControls()

        ' Base spacing step is a third of the font height with a floor of 4 px, e.g. Font.Height
        ' 15 gives 5, while 9 would give 3 and is raised to 4.
        Dim unit As Integer = Math.Max(4, Font.Height \ 3)
        ' The value column is sized to fit the "#RRGGBB" text that SetColorButton writes on the
        ' color buttons, plus six units of slack.
        Dim valueWidth As Integer = TextRenderer.MeasureText("#FFFFFF", Font).Width + unit * 6
        Dim controlHeight As Integer = numFontSize.Height
        ' Fixed height for each Appearance and Arrow row, taken from the NumericUpDown height so
        ' numeric, combo and color rows line up.
        Dim fieldRowHeight As Integer = controlHeight + unit * 3

        Dim labelColor As Color = Color.FromArgb(64, 64, 64)
        Dim panelBackColor As Color = Color.White
        Dim dialogBackColor As Color = Color.FromArgb(243, 243, 243)


        SuspendLayout()
        ' Detaches every designer control so each can be re-parented into the new tables;
        ' grpArrow's children are cleared because they move into arrowTable.
        Controls.Clear()
        grpArrow.Controls.Clear()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = panelBackColor
        MinimumSize = Size.Empty
        ' With GrowAndShrink the form takes its size from dialogHost, which is why MinimumSize is
        ' reset to empty first.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = Padding.Empty
        ' Enter triggers btnOK and Esc triggers btnCancel; both handlers set DialogResult and
        ' close.
        AcceptButton = btnOK
        CancelButton = btnCancel

        lblTitle.Text = Localization.Tr("Title:")
        lblText.Text = Localization.Tr("Text:")
        lblFontSize.Text = Localization.Tr("Font size (pt):")
        Label4.Text = Localization.Tr("Background:")
        Label5.Text = Localization.Tr("Text color:")
        Label6.Text = Localization.Tr("Border color:")
        Label7.Text = Localization.Tr("Color:")
        lblArrowHeadStyle.Text = Localization.Tr("Arrowhead:")
        Label1.Text = Localization.Tr("Head length:")
        Label2.Text = Localization.Tr("Head width:")
        Label3.Text = Localization.Tr("Line width:")
        btnOK.Text = "OK"
        btnCancel.Text = Localization.Tr("Cancel")

        ' Shared label styling; the right margin of three units is the gap between the label
        ' column and the field column.
        For Each label_i As Label In {lblTitle, lblText, lblFontSize, Label4, Label5, Label6, Label7, lblArrowHeadStyle, Label1, Label2, Label3}
            label_i.AutoSize = True
            label_i.ForeColor = labelColor
            label_i.Anchor = AnchorStyles.Left
            label_i.Margin = New Padding(0, 0, unit * 3, 0)
        Next

        txtTitle.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtTitle.Margin = New Padding(0, unit, 0, unit)

        txtText.Multiline = True
        txtText.AcceptsReturn = True
        txtText.ScrollBars = ScrollBars.Vertical
        txtText.WordWrap = True
        txtText.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Keeps the text box at least five lines tall and twice the value width, which also sets
        ' the minimum width of the Note group.
        txtText.MinimumSize = New Size(valueWidth * 2, Font.Height * 5)
        txtText.Height = Font.Height * 5
        txtText.Margin = New Padding(0, unit, 0, unit)

        For Each numeric_i As NumericUpDown In {numFontSize, numArrowLength, numArrowWidth, numLineWidth}
            numeric_i.Width = valueWidth
            numeric_i.TextAlign = HorizontalAlignment.Right
            numeric_i.Anchor = AnchorStyles.Left
            numeric_i.Margin = Padding.Empty
        Next

        cboArrowHeadStyle.Width = valueWidth
        cboArrowHeadStyle.Anchor = AnchorStyles.Left
        cboArrowHeadStyle.Margin = Padding.Empty

        For Each button_i As Button In {btnBackgroundColor, btnTextColor, btnBorderColor, btnArrowColor}
            button_i.FlatStyle = FlatStyle.Flat
            button_i.FlatAppearance.BorderColor = Color.FromArgb(160, 160, 160)
            button_i.FlatAppearance.BorderSize = 1
            button_i.Size = New Size(valueWidth, controlHeight)
            button_i.Anchor = AnchorStyles.Left
            button_i.Margin = Padding.Empty
            button_i.Cursor = Cursors.Hand
        Next

        Dim noteGroup As GroupBox = CreateGroup(Localization.Tr("Note"), unit)
        Dim noteTable As TableLayoutPanel = CreateFieldTable()
        ' Makes the field column of the Note table take the remaining width, so the left/right
        ' anchored text boxes stretch across it.
        noteTable.ColumnStyles(1).SizeType = SizeType.Percent
        noteTable.ColumnStyles(1).Width = 100
        AddFieldRow(noteTable, lblTitle, txtTitle)
        AddFieldRow(noteTable, lblText, txtText)
        ' These two margins override the generic label margin set in the loop above, lining each
        ' label up with its text box; lblText is top-anchored so it stays beside the first line of
        ' the multi-line box.
        lblTitle.Margin = New Padding(0, unit, unit * 3, unit)
        lblText.Margin = New Padding(0, unit * 2, unit * 3, unit)
        lblText.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' The table is not docked, so it is placed at the group's display rectangle to sit inside
        ' the caption and padding.
        noteGroup.Controls.Add(noteTable) : noteTable.Location = noteGroup.DisplayRectangle.Location

        Dim rendererGroup As GroupBox = CreateGroup(Localization.Tr("Appearance"), unit)
        Dim rendererTable As TableLayoutPanel = CreateFieldTable()
        AddFieldRow(rendererTable, lblFontSize, numFontSize, fieldRowHeight)
        AddFieldRow(rendererTable, Label4, btnBackgroundColor, fieldRowHeight)
        AddFieldRow(rendererTable, Label5, btnTextColor, fieldRowHeight)
        AddFieldRow(rendererTable, Label6, btnBorderColor, fieldRowHeight)
        ' Two blank labels add a fifth row, so this table matches the five-row Arrow table and
        ' both groups end at the same height.
        AddFieldRow(rendererTable, New Label() With {.AutoSize = True}, New Label() With {.AutoSize = True}, fieldRowHeight)
        rendererGroup.Controls.Add(rendererTable) : rendererTable.Location = rendererGroup.DisplayRectangle.Location

        grpArrow.Text = Localization.Tr("Arrow")
        grpArrow.AutoSize = True
        grpArrow.AutoSizeMode = AutoSizeMode.GrowAndShrink
        grpArrow.Padding = New Padding(unit * 2)
        grpArrow.Margin = New Padding(unit)
        grpArrow.Dock = DockStyle.Fill
        Dim arrowTable As TableLayoutPanel = CreateFieldTable()
        AddFieldRow(arrowTable, Label7, btnArrowColor, fieldRowHeight)
        AddFieldRow(arrowTable, lblArrowHeadStyle, cboArrowHeadStyle, fieldRowHeight)
        AddFieldRow(arrowTable, Label1, numArrowLength, fieldRowHeight)
        AddFieldRow(arrowTable, Label2, numArrowWidth, fieldRowHeight)
        AddFieldRow(arrowTable, Label3, numLineWidth, fieldRowHeight)
        grpArrow.Controls.Add(arrowTable) : arrowTable.Location = grpArrow.DisplayRectangle.Location

        ' A two-by-two grid: the Note group spans both columns in row 0, and Appearance and Arrow
        ' sit side by side in row 1.
        Dim fieldsPanel As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(unit * 3, unit * 3, unit * 3, unit * 2),
            .Dock = DockStyle.Fill,
            .BackColor = panelBackColor
        }
        fieldsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        fieldsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        fieldsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        fieldsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        noteGroup.Dock = DockStyle.Fill
        fieldsPanel.Controls.Add(noteGroup, 0, 0)
        fieldsPanel.SetColumnSpan(noteGroup, 2)
        rendererGroup.Dock = DockStyle.Fill
        fieldsPanel.Controls.Add(rendererGroup, 0, 1)
        fieldsPanel.Controls.Add(grpArrow, 1, 1)

        ' Both buttons share one width measured from the translated "Cancel" text plus eight
        ' units; OK is not measured.
        Dim buttonWidth As Integer = TextRenderer.MeasureText(Localization.Tr("Cancel"), Font).Width + unit * 8
        Dim buttonHeight As Integer = Font.Height + unit * 3
        For Each button_i As Button In {btnOK, btnCancel}
            button_i.AutoSize = False
            button_i.Size = New Size(buttonWidth, buttonHeight)
            button_i.Margin = New Padding(unit * 2, 0, 0, 0)
            button_i.FlatStyle = FlatStyle.Flat
            button_i.Cursor = Cursors.Hand
        Next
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

        ' Right-to-left flow puts the first-added Cancel at the far right with OK to its left.
        Dim buttonsPanel As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .BackColor = dialogBackColor,
            .Padding = New Padding(unit * 3, unit * 3, unit * 3, unit * 3),
            .Margin = Padding.Empty,
            .WrapContents = False
        }
        buttonsPanel.Controls.Add(btnCancel)
        buttonsPanel.Controls.Add(btnOK)

        Dim dialogHost As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0),
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = panelBackColor
        }
        dialogHost.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        dialogHost.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        dialogHost.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        fieldsPanel.Margin = Padding.Empty
        dialogHost.Controls.Add(fieldsPanel, 0, 0)
        dialogHost.Controls.Add(buttonsPanel, 0, 1)
        Controls.Add(dialogHost)

        ' Tab order follows the array position, 0 to 12; the container TabIndex values below order
        ' the groups and panels that hold these controls.
        Dim controlsOrder As Control() = {txtTitle, txtText, numFontSize, btnBackgroundColor, btnTextColor, btnBorderColor, btnArrowColor, cboArrowHeadStyle, numArrowLength, numArrowWidth, numLineWidth, btnOK, btnCancel}
        For i As Integer = 0 To controlsOrder.Length - 1
            controlsOrder(i).TabIndex = i
        Next
        noteGroup.TabIndex = 0
        rendererGroup.TabIndex = 1
        grpArrow.TabIndex = 2
        fieldsPanel.TabIndex = 0
        buttonsPanel.TabIndex = 1

        ActiveControl = txtTitle
        ' Passing True performs the pending layout now, so the auto-size chain from the tables up
        ' to the form settles before the dialog is shown.
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Builds an auto-sizing group box with padding of two units and a margin of one unit; the
    ''' caller adds the content table.
    ''' </summary>
    Private Function CreateGroup(ByVal title As String, ByVal unit As Integer) As GroupBox
        Return New GroupBox() With {
            .Text = title,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(unit * 2),
            .Margin = New Padding(unit)
        }
    End Function

    ''' <summary>
    ''' Creates an empty table with two auto-size columns and zero rows, to be filled by
    ''' AddFieldRow.
    ''' </summary>
    Private Function CreateFieldTable() As TableLayoutPanel
        Dim table As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 0,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Return table
    End Function

    ''' <summary>
    ''' Appends one row at index RowCount and then grows RowCount, e.g. an empty table puts the pair
    ''' in row 0 and ends with RowCount 1. A positive rowHeight gives a fixed-height row; zero or a
    ''' negative value gives an auto-size row.
    ''' </summary>
    Private Sub AddFieldRow(ByVal table As TableLayoutPanel, ByVal label As Control, ByVal field As Control, Optional ByVal rowHeight As Integer = 0)
        Dim rowIndex As Integer = table.RowCount
        table.RowCount += 1
        If rowHeight > 0 Then
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
        Else
            table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        End If
        table.Controls.Add(label, 0, rowIndex)
        table.Controls.Add(field, 1, rowIndex)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' MyBase.OnLoad raises Load first, so the tree passed here is the rebuilt layout.
        Localization.TranslateControlTree(Me)
    End Sub

    ''' <summary>
    ''' Created in code by EnsureArrowHeadStyleControls and Nothing until then; WithEvents lets the
    ''' Handles clause attach once it is assigned.
    ''' </summary>
    Private WithEvents cboArrowHeadStyle As ComboBox = Nothing
    ''' <summary>
    ''' Cached style; it is what the property returns when the combo has no selection.
    ''' </summary>
    Private _arrowHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow
    Private lblArrowHeadStyle As Label = Nothing

    ''' <summary>
    ''' Re-reads the combo on each access so the value reflects the current selection.
    ''' </summary>
    Public ReadOnly Property ArrowHeadStyleValue As ArrowHeadStyle
        Get
            ReadArrowHeadStyleFromCombo()
            Return _arrowHeadStyle
        End Get
    End Property

    Private Sub ReadArrowHeadStyleFromCombo()
        If cboArrowHeadStyle IsNot Nothing AndAlso cboArrowHeadStyle.SelectedIndex >= 0 Then
            ' Index 1 ("Open") maps to OpenArrow and any other selected index to ClosedArrow;
            ' index -1 leaves the cached value unchanged.
            _arrowHeadStyle = CType(IIf(cboArrowHeadStyle.SelectedIndex = 1, ArrowHeadStyle.OpenArrow, ArrowHeadStyle.ClosedArrow), ArrowHeadStyle)
        End If
    End Sub

    ''' <summary>
    ''' Creates the arrowhead label and combo once and positions them one step below the arrow-color
    ''' row. The step is the vertical gap between the border-color and arrow-color buttons, e.g.
    ''' tops of 100 and 130 give a step of 30 and a combo top of 160. These absolute positions apply
    ''' only until ApplyModernLayout moves both controls into the arrow table.
    ''' </summary>
    Private Sub EnsureArrowHeadStyleControls()
        If cboArrowHeadStyle Is Nothing Then
            Dim spacingStep As Integer = btnArrowColor.Top - btnBorderColor.Top
            lblArrowHeadStyle = New Label()
            lblArrowHeadStyle.AutoSize = True
            lblArrowHeadStyle.Text = Localization.Tr("Arrowhead")
            lblArrowHeadStyle.Font = Label7.Font
            lblArrowHeadStyle.Location = New Point(Label7.Left, Label7.Top + spacingStep)
            cboArrowHeadStyle = New ComboBox()
            cboArrowHeadStyle.DropDownStyle = ComboBoxStyle.DropDownList
            cboArrowHeadStyle.Font = numFontSize.Font
            cboArrowHeadStyle.Width = btnArrowColor.Width
            cboArrowHeadStyle.Location = New Point(btnArrowColor.Left, btnArrowColor.Top + spacingStep)
            cboArrowHeadStyle.Items.Add(Localization.Tr("Closed"))
            cboArrowHeadStyle.Items.Add(Localization.Tr("Open"))
            Me.Controls.Add(lblArrowHeadStyle)
            Me.Controls.Add(cboArrowHeadStyle)
            ' Grows the client area to 20 px below the combo when it would otherwise be cut off;
            ' it never shrinks the form.
            Dim newHeight As Integer = cboArrowHeadStyle.Bottom + 20
            If Me.ClientSize.Height < newHeight Then
                Me.ClientSize = New Size(Me.ClientSize.Width, newHeight)
            End If
        End If
    End Sub

    Private Sub SetArrowHeadStyle(ByVal style As ArrowHeadStyle)
        EnsureArrowHeadStyleControls()
        _arrowHeadStyle = style
        ' Any style other than OpenArrow selects "Closed". Setting SelectedIndex raises
        ' SelectedIndexChanged, which stores the same value again.
        cboArrowHeadStyle.SelectedIndex = If(style = ArrowHeadStyle.OpenArrow, 1, 0)
    End Sub

    Private Sub cboArrowHeadStyle_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboArrowHeadStyle.SelectedIndexChanged
        ' Same mapping as ReadArrowHeadStyleFromCombo, but without the no-selection guard.
        _arrowHeadStyle = CType(IIf(cboArrowHeadStyle.SelectedIndex = 1, ArrowHeadStyle.OpenArrow, ArrowHeadStyle.ClosedArrow), ArrowHeadStyle)
    End Sub

    Public ReadOnly Property NoteTitle As String
        Get
            Return txtTitle.Text
        End Get
    End Property

    Public ReadOnly Property NoteText As String
        Get
            Return txtText.Text
        End Get
    End Property

    Public ReadOnly Property FontSizeValue As Single
        Get
            ' NumericUpDown holds a Decimal; it is narrowed to Single for the note and arrow
            ' objects.
            Return Convert.ToSingle(numFontSize.Value)
        End Get
    End Property

    Public ReadOnly Property BackgroundColorValue As Color
        Get
            ' The color properties return the cached fields, which hold the default (empty) Color
            ' until PrepareNewNote or LoadNote sets them.
            Return _backgroundColor
        End Get
    End Property

    Public ReadOnly Property TextColorValue As Color
        Get
            Return _textColor
        End Get
    End Property

    Public ReadOnly Property BorderColorValue As Color
        Get
            Return _borderColor
        End Get
    End Property

    Public ReadOnly Property ArrowColorValue As Color
        Get
            Return _arrowColor
        End Get
    End Property

    Public ReadOnly Property ArrowLength As Single
        Get
            Return Convert.ToSingle(numArrowLength.Value)
        End Get
    End Property

    Public ReadOnly Property ArrowWidth As Single
        Get
            Return Convert.ToSingle(numArrowWidth.Value)
        End Get
    End Property

    Public ReadOnly Property ArrowLineWidth As Single
        Get
            Return Convert.ToSingle(numLineWidth.Value)
        End Get
    End Property

    ''' <summary>
    ''' When both are Nothing the dialog is in new-note mode, and btnOK_Click writes nothing back.
    ''' </summary>
    Private _note As NoteObject = Nothing
    Private _arrow As ArrowObject = Nothing
    Private _backgroundColor As Color
    Private _textColor As Color
    Private _borderColor As Color
    Private _arrowColor As Color

    ''' <summary>
    ''' Resets the dialog for a new note and drops any loaded objects, so a later OK changes nothing
    ''' outside this form.
    ''' </summary>
    Public Sub PrepareNewNote()
        _note = Nothing
        _arrow = Nothing

        Me.Text = Localization.Tr("New note")
        txtTitle.Text = ""
        txtText.Text = ""

        ' Defaults go through ClampValue because NumericUpDown.Value throws when set outside
        ' Minimum..Maximum, e.g. a Minimum of 10 would turn the default 9 into 10.
        numFontSize.Value = ClampValue(9, numFontSize.Minimum, numFontSize.Maximum)
        numArrowLength.Value = ClampValue(10, numArrowLength.Minimum, numArrowLength.Maximum)
        numArrowWidth.Value = ClampValue(5, numArrowWidth.Minimum, numArrowWidth.Maximum)
        numLineWidth.Value = ClampValue(2, numLineWidth.Minimum, numLineWidth.Maximum)

        _backgroundColor = Color.FromArgb(255, 255, 180)
        _textColor = Color.Black
        _borderColor = Color.FromArgb(180, 150, 0)
        _arrowColor = Color.Red

        SetArrowHeadStyle(ArrowHeadStyle.ClosedArrow)
        UpdateColorButtons()
        txtTitle.Select()
    End Sub

    ''' <summary>
    ''' Both objects are required. The same references are kept, and OK edits them in place; Cancel
    ''' leaves them untouched.
    ''' </summary>
    Public Sub LoadNote(ByVal note As NoteObject, ByVal arrow As ArrowObject)
        If note Is Nothing Then
            Throw New ArgumentNullException(NameOf(note))
        End If
        If arrow Is Nothing Then
            Throw New ArgumentNullException(NameOf(arrow))
        End If

        _note = note
        _arrow = arrow

        Me.Text = Localization.Tr("Edit note")
        ' A Nothing title or text is shown as an empty box.
        txtTitle.Text = If(note.Title, "")
        txtText.Text = If(note.Text, "")

        ' Stored sizes outside the controls' ranges are pulled to the nearest bound, so reopening
        ' and pressing OK saves the clamped value.
        numFontSize.Value = ClampValue(note.FontSize, numFontSize.Minimum, numFontSize.Maximum)
        numArrowLength.Value = ClampValue(arrow.HeadLength, numArrowLength.Minimum, numArrowLength.Maximum)
        numArrowWidth.Value = ClampValue(arrow.HeadWidth, numArrowWidth.Minimum, numArrowWidth.Maximum)
        numLineWidth.Value = ClampValue(arrow.LineWidth, numLineWidth.Minimum, numLineWidth.Maximum)

        _backgroundColor = note.BackgroundColor
        _textColor = note.ForeColor
        _borderColor = note.BorderColor
        _arrowColor = arrow.LineColor

        SetArrowHeadStyle(arrow.HeadStyle)
        UpdateColorButtons()
    End Sub

    ''' <summary>
    ''' The dialog starts at the current color, and only an OK result replaces it and repaints the
    ''' buttons; the other three color handlers follow the same pattern for their own field.
    ''' </summary>
    Private Sub btnBackgroundColor_Click(sender As Object, e As EventArgs) Handles btnBackgroundColor.Click
        Using dlg As New ColorDialog()
            dlg.Color = _backgroundColor
            dlg.FullOpen = True
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _backgroundColor = dlg.Color
                UpdateColorButtons()
            End If
        End Using
    End Sub

    Private Sub btnTextColor_Click(sender As Object, e As EventArgs) Handles btnTextColor.Click
        Using dlg As New ColorDialog()
            dlg.Color = _textColor
            dlg.FullOpen = True
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _textColor = dlg.Color
                UpdateColorButtons()
            End If
        End Using
    End Sub

    Private Sub btnBorderColor_Click(sender As Object, e As EventArgs) Handles btnBorderColor.Click
        Using dlg As New ColorDialog()
            dlg.Color = _borderColor
            dlg.FullOpen = True
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _borderColor = dlg.Color
                UpdateColorButtons()
            End If
        End Using
    End Sub

    Private Sub btnArrowColor_Click(sender As Object, e As EventArgs) Handles btnArrowColor.Click
        Using dlg As New ColorDialog()
            dlg.Color = _arrowColor
            dlg.FullOpen = True
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _arrowColor = dlg.Color
                UpdateColorButtons()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Repaints all four swatches from the cached fields; it is called after loading and after each
    ''' color change.
    ''' </summary>
    Private Sub UpdateColorButtons()
        SetColorButton(btnBackgroundColor, _backgroundColor)
        SetColorButton(btnTextColor, _textColor)
        SetColorButton(btnBorderColor, _borderColor)
        SetColorButton(btnArrowColor, _arrowColor)
    End Sub

    Private Sub SetColorButton(ByVal button As Button, ByVal colorValue As Color)
        button.BackColor = colorValue
        ' Weighted luminance picks a readable caption color, e.g. the default background
        ' (255,255,180) gives 76.245 + 149.685 + 20.52 = 246.45, so the text is black, while pure
        ' red gives 76.245, so it is white.
        Dim luminance As Double = colorValue.R * 0.299 + colorValue.G * 0.587 + colorValue.B * 0.114
        If luminance < 128 Then
            button.ForeColor = Color.White
        Else
            button.ForeColor = Color.Black
        End If
        ' Shows the color as #RRGGBB in uppercase hex with alpha dropped, e.g. "#FFFFB4" for the
        ' default background.
        button.Text = $"#{colorValue.R:X2}{colorValue.G:X2}{colorValue.B:X2}"
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Syncs the cached style from the combo before it is copied into the arrow.
        ReadArrowHeadStyleFromCombo()
        ' Write-back happens only after LoadNote; in new-note mode the caller reads the properties
        ' instead.
        If _note IsNot Nothing AndAlso _arrow IsNot Nothing Then
            _note.Title = txtTitle.Text
            _note.Text = txtText.Text
            _note.FontSize = Convert.ToSingle(numFontSize.Value)
            _note.BackgroundColor = _backgroundColor
            _note.ForeColor = _textColor
            _note.BorderColor = _borderColor
            _arrow.HeadLength = Convert.ToSingle(numArrowLength.Value)
            _arrow.HeadWidth = Convert.ToSingle(numArrowWidth.Value)
            _arrow.LineWidth = Convert.ToSingle(numLineWidth.Value)
            _arrow.LineColor = _arrowColor
            _arrow.HeadStyle = _arrowHeadStyle
        End If

        ' The dialog result is OK whether or not anything was written back.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Converts a stored Single to a Decimal within [minimum, maximum], e.g. 0.5 with minimum 1
    ''' returns 1. New Decimal(Single) throws OverflowException for NaN, infinity or values outside
    ''' the Decimal range.
    ''' </summary>
    Private Function ClampValue(ByVal value As Single, ByVal minimum As Decimal, ByVal maximum As Decimal) As Decimal
        Dim d As Decimal = New Decimal(value)
        If d < minimum Then
            Return minimum
        End If
        If d > maximum Then
            Return maximum
        End If
        Return d
    End Function

End Class
