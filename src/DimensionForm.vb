''' <summary>
''' A modal dialog that edits either one dimension's content and style or the style used for new
''' dimensions. The constructor fills the controls from the source object, clamping numbers into
''' range. It keeps the object returned by source.Clone as a preview, so the measured-value label
''' can track edits without touching source. BuildLayout wires the value-change handlers, builds the
''' layout and picks the initial focus. After OK the caller calls ApplyTo on the object it wants
''' changed and reads UseAsDefault to see whether the style should also become the default. The
''' chosen colour lives in _color, because no control holds it.
''' </summary>
Public Class DimensionForm
    Inherits Form

    ' Properties dialog for a selected dimension and defaults dialog for new
    ' dimensions. The Text/Type controls are hidden when editing defaults,
    ' because new dimensions get their content from a click on the drawing.

    Private Shared ReadOnly TypeValues() As String = {
        "Horizontal", "Vertical", "Aligned"}

    ''' <summary>
    ''' Fixed for the dialog's lifetime. It decides which rows BuildLayout adds, whether ApplyTo
    ''' writes Text, Description and Orientation, and whether UpdateMeasured and OK_Click do
    ''' anything beyond their style work.
    ''' </summary>
    Private ReadOnly _editsDefaults As Boolean
    ''' <summary>
    ''' Only UpdateMeasured writes to this object, pushing the current style and type into it so
    ''' MeasuredText reflects unsaved edits. ApplyTo never receives it.
    ''' </summary>
    Private ReadOnly _preview As DimensionObject
    ''' <summary>
    ''' ChooseColor replaces this only when the colour dialog returns OK. ApplyStyle copies it to
    ''' the target, so a cancelled dialog leaves the colour unchanged.
    ''' </summary>
    Private _color As Color
    Private ReadOnly txtText, txtDescription As New TextBox
    Private ReadOnly lblMeasured As New Label
    Private ReadOnly cboPosition, cboType As New ComboBox
    Private ReadOnly btnColor As New Button
    Private ReadOnly nudLineWidth, nudArrowLength As New NumericUpDown
    Private ReadOnly nudArrowWidth, nudFontSize As New NumericUpDown
    Private ReadOnly nudGap, nudOverrun As New NumericUpDown
    Private ReadOnly nudScale As New NumericUpDown
    Private ReadOnly cboUnit As New ComboBox
    Private ReadOnly nudDecimals As New NumericUpDown
    Private ReadOnly chkDefault As New CheckBox
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button

    Public ReadOnly Property UseAsDefault() As Boolean
        Get
            ' In defaults mode this is always True and the checkbox is never shown. Otherwise it
            ' follows the checkbox, whose starting state comes from the saved
            ' "RememberDimensionStyle" setting.
            Return _editsDefaults OrElse chkDefault.Checked
        End Get
    End Property

    Public Sub New(ByVal source As DimensionObject, ByVal editsDefaults As Boolean,
        Optional ByVal baseFont As System.Drawing.Font = Nothing)
        ' The font must be set before BuildLayout, because every size and margin there is derived
        ' from Font and Font.Height.
        If baseFont IsNot Nothing Then Font = baseFont
        _editsDefaults = editsDefaults
        _preview = source.Clone
        _color = source.LineColor
        Text = If(editsDefaults, Localization.Tr("Dimension Settings (new dimensions)"), Localization.Tr("Dimension Properties"))

        ' A Nothing text or description shows as an empty box. ApplyTo then writes back an empty
        ' string rather than Nothing.
        txtText.Text = If(source.Text, "")
        txtDescription.Text = If(source.Description, "")

        cboPosition.DropDownStyle = ComboBoxStyle.DropDownList
        cboPosition.Items.AddRange({
            Localization.Tr("Above the line"), Localization.Tr("Below the line")})
        ' Index 0 means above and 1 means below. ApplyStyle maps it back by testing for index 1.
        cboPosition.SelectedIndex = If(source.TextBelow, 1, 0)

        cboType.DropDownStyle = ComboBoxStyle.DropDownList
        cboType.Items.AddRange({
            Localization.Pick("Horizontal", "Horizontaal"),
            Localization.Pick("Vertical", "Verticaal"),
            Localization.Pick("Aligned", "Uitgelijnd")})
        ' The list items must stay in the same order as TypeValues, because the index is the only
        ' link between them. An unknown or Nothing orientation gives IndexOf = -1, which Math.Max
        ' turns into 0 (Horizontal).
        cboType.SelectedIndex = Math.Max(0, Array.IndexOf(TypeValues, source.Orientation))

        ' Control values are set before BuildLayout adds the ValueChanged handlers, so filling
        ' them here does not run UpdateMeasured. The single explicit call at the end of the
        ' constructor does that once.
        SetupNumber(nudLineWidth, 0.1D, 10D, 0.25D, 2, source.LineWidth)
        SetupNumber(nudArrowLength, 0D, 60D, 1D, 1, source.ArrowLength)
        SetupNumber(nudArrowWidth, 0D, 30D, 0.5D, 1, source.ArrowWidth)
        SetupNumber(nudFontSize, 3D, 96D, 1D, 1, source.FontSize)
        SetupNumber(nudGap, 0D, 100D, 1D, 1, source.ExtensionGap)
        SetupNumber(nudOverrun, 0D, 100D, 1D, 1, source.ExtensionOverrun)
        SetupNumber(nudScale, 0.001D, 100000D, 1D, 3, source.ScaleFactor)
        SetupNumber(nudDecimals, 0D, 4D, 1D, 0, source.Decimals)

        cboUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cboUnit.Items.AddRange({"mm", "cm", "m", "in", "pt"})
        ' A unit missing from the list falls back to "mm", so SelectedItem is never empty and
        ' ApplyStyle's CStr always yields a listed unit.
        cboUnit.SelectedItem = If(cboUnit.Items.Contains(source.Unit), source.Unit, "mm")

        BuildLayout()
        UpdateMeasured()
    End Sub

    ''' <summary>
    ''' NumericUpDown rejects a Value outside Minimum..Maximum, so the incoming value is clamped
    ''' first. For example, a LineWidth of 12 becomes 10 and 0 becomes 0.1.
    ''' </summary>
    Private Shared Sub SetupNumber(ByVal nud As NumericUpDown, ByVal minimum As Decimal,
        ByVal maximum As Decimal, ByVal increment As Decimal, ByVal decimalPlaces As Integer,
        ByVal value As Single)
        nud.Minimum = minimum
        nud.Maximum = maximum
        nud.Increment = increment
        nud.DecimalPlaces = decimalPlaces
        nud.Value = Math.Max(minimum, Math.Min(maximum, CDec(value)))
    End Sub

    ''' <summary>
    ''' Content fields are written only when editing an existing dimension. Style is always applied,
    ''' and UpdateBounds runs last so the bounds reflect every new value, including any new
    ''' orientation and offset.
    ''' </summary>
    Public Sub ApplyTo(ByVal d As DimensionObject)
        If Not _editsDefaults Then
            d.Text = txtText.Text.Trim
            d.Description = txtDescription.Text.Trim

            ' For an existing dimension, changing the type re-anchors the offset
            ' so the dimension line stays where it is.
            Dim selectedType As String = TypeValues(Math.Max(0, cboType.SelectedIndex))
            ' The offset is re-anchored only when the type actually changes, compared ordinally.
            ' An unchanged type keeps the user's offset untouched.
            If Not String.Equals(d.Orientation, selectedType, StringComparison.Ordinal) Then
                ' The geometry is calculated before Orientation is changed, so D1 and D2 come from
                ' the old type. For example, D1 (0,10) and D2 (40,10) give a centre of (20,10),
                ' which OffsetForPoint then converts into an offset for the new type.
                Dim g As DimensionGeometry = DimensionGeometry.Calculate(d)
                Dim center As New PointF((g.D1.X + g.D2.X) / 2, (g.D1.Y + g.D2.Y) / 2)
                d.Orientation = selectedType
                d.Offset = d.OffsetForPoint(center)
            End If
        End If

        ApplyStyle(d)
        d.UpdateBounds()
    End Sub

    Private Sub ApplyStyle(ByVal d As DimensionObject)
        d.TextBelow = (cboPosition.SelectedIndex = 1)
        d.LineColor = _color
        d.LineWidth = CSng(nudLineWidth.Value)
        d.ArrowLength = CSng(nudArrowLength.Value)
        d.ArrowWidth = CSng(nudArrowWidth.Value)
        d.FontSize = CSng(nudFontSize.Value)
        d.ExtensionGap = CSng(nudGap.Value)
        d.ExtensionOverrun = CSng(nudOverrun.Value)
        d.ScaleFactor = CSng(nudScale.Value)
        ' With DropDownList style and the constructor's fallback, SelectedItem is always one of
        ' the five listed unit strings.
        d.Unit = CStr(cboUnit.SelectedItem)
        ' The decimals box has range 0..4 and zero decimal places, so CInt receives a whole number
        ' in that range.
        d.Decimals = CInt(nudDecimals.Value)
    End Sub

    ' Read-only measured value shown next to the text field so an empty text
    ' displays exactly what it will produce.
    Private Sub UpdateMeasured()
        If _editsDefaults Then Exit Sub
        ' ApplyStyle does not set Orientation, so the type is copied separately. The measured
        ' value can differ between horizontal, vertical and aligned for the same points.
        ApplyStyle(_preview)
        _preview.Orientation = TypeValues(Math.Max(0, cboType.SelectedIndex))
        lblMeasured.Text = Localization.Tr("Measured: ") & _preview.MeasuredText() & Localization.Tr("   (empty text = this value; <> in the text = this value)")
    End Sub

    ' Builds the whole dialog as one TableLayoutPanel: a labeled field grid on top
    ' and a right-aligned OK/Cancel button bar at the bottom. Control sizes follow
    ' the form font so the dialog stays proportionate on every DPI/zoom level.
    Private Sub BuildLayout()
        ' A base spacing unit of one third of the font height, at least 4. A height of 15 gives 5,
        ' and a height of 9 gives 3, which is raised to 4.
        Dim units As Integer = Math.Max(4, Font.Height \ 3)
        ' The wide fields fit about 30 average characters. The narrow width fits six digits plus
        ' room for the spin buttons.
        Dim fieldWidth As Integer = TextRenderer.MeasureText(New String("x"c, 30), Font).Width
        Dim narrowWidth As Integer = TextRenderer.MeasureText("000000", Font).Width + units * 8

        ' Pairs with ResumeLayout(True) at the end, so the many Add calls trigger one layout pass
        ' instead of one per control.
        SuspendLayout()
        SetupDialogWindow()

        txtText.Width = fieldWidth
        txtDescription.Width = fieldWidth
        lblMeasured.AutoSize = True
        lblMeasured.ForeColor = Color.FromArgb(100, 100, 100)
        lblMeasured.Margin = New Padding(0, 0, 0, units)

        cboPosition.Width = fieldWidth \ 2 + units * 6
        cboUnit.Width = narrowWidth

        For Each nud As NumericUpDown In {nudLineWidth, nudArrowLength, nudArrowWidth,
            nudFontSize, nudGap, nudOverrun, nudScale, nudDecimals}
            nud.Width = narrowWidth
            ' Every numeric box, plus the unit and type lists, refreshes the measured label. The
            ' text, position and colour controls do not, since they do not change the measured
            ' value.
            AddHandler nud.ValueChanged, AddressOf UpdateMeasured
        Next
        AddHandler cboUnit.SelectedIndexChanged, AddressOf UpdateMeasured
        AddHandler cboType.SelectedIndexChanged, AddressOf UpdateMeasured

        cboType.Width = fieldWidth \ 2 + units * 6
        btnColor.Size = New Size(Font.Height * 3, Font.Height + units * 2)
        btnColor.FlatStyle = FlatStyle.Flat
        btnColor.BackColor = _color
        AddHandler btnColor.Click, AddressOf ChooseColor

        chkDefault.Text = Localization.Pick("Remember these settings for new dimensions", "Deze instellingen onthouden voor nieuwe maatlijnen")
        chkDefault.AutoSize = True
        ' Any stored value other than "0", including a missing key (default "1"), starts the box
        ' checked.
        chkDefault.Checked = (AppSettings.GetString("RememberDimensionStyle", "1") <> "0")

        ' Field grid of caption/control pairs, two pairs per row.
        Dim table As New TableLayoutPanel With {.ColumnCount = 4, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = Padding.Empty, .Padding = Padding.Empty}
        ' Four auto-sized columns hold a caption, a control, a caption and a control. Single-pair
        ' rows leave columns 2 and 3 empty.
        For i As Integer = 1 To 4
            table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Next
        Dim row As Integer = 0

        ' Description, text, measured value and type appear only when editing an existing
        ' dimension, matching what ApplyTo writes in that mode.
        If Not _editsDefaults Then
            table.Controls.Add(FieldLabel(Localization.Pick("Description:", "Omschrijving:"), units), 0, row)
            table.Controls.Add(txtDescription, 1, row)
            table.SetColumnSpan(txtDescription, 3)
            row += 1

            table.Controls.Add(FieldLabel(Localization.Tr("Text:"), units), 0, row)
            table.Controls.Add(txtText, 1, row)
            table.SetColumnSpan(txtText, 3)
            row += 1

            ' Placed in column 1, so the measured value lines up under the text box rather than
            ' under the captions.
            table.Controls.Add(lblMeasured, 1, row)
            table.SetColumnSpan(lblMeasured, 3)
            row += 1

            table.Controls.Add(FieldLabel(Localization.Pick("Type:", "Soort:"), units), 0, row)
            table.Controls.Add(cboType, 1, row)
            row += 1
        End If

        table.Controls.Add(FieldLabel(Localization.Tr("Text position:"), units), 0, row)
        table.Controls.Add(cboPosition, 1, row)
        table.Controls.Add(FieldLabel(Localization.Tr("Text size (pt):"), units), 2, row)
        table.Controls.Add(nudFontSize, 3, row)
        row += 1

        table.Controls.Add(FieldLabel(Localization.Tr("Color:"), units), 0, row)
        table.Controls.Add(btnColor, 1, row)
        table.Controls.Add(FieldLabel(Localization.Tr("Line width (pt):"), units), 2, row)
        table.Controls.Add(nudLineWidth, 3, row)
        row += 1

        table.Controls.Add(FieldLabel(Localization.Tr("Arrow length (pt):"), units), 0, row)
        table.Controls.Add(nudArrowLength, 1, row)
        table.Controls.Add(FieldLabel(Localization.Tr("Arrow width (pt):"), units), 2, row)
        table.Controls.Add(nudArrowWidth, 3, row)
        row += 1

        table.Controls.Add(FieldLabel(Localization.Tr("Helper line gap (pt):"), units), 0, row)
        table.Controls.Add(nudGap, 1, row)
        table.Controls.Add(FieldLabel(Localization.Tr("Helper line overrun (pt):"), units), 2, row)
        table.Controls.Add(nudOverrun, 3, row)
        row += 1

        Dim scaleBox As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False, .Margin = Padding.Empty}
        scaleBox.Controls.Add(New Label With {.Text = "1 :", .AutoSize = True, .Margin = New Padding(0, units, units, 0)})
        scaleBox.Controls.Add(nudScale)
        table.Controls.Add(FieldLabel(Localization.Tr("Scale:"), units), 0, row)
        table.Controls.Add(scaleBox, 1, row)
        table.Controls.Add(FieldLabel(Localization.Tr("Unit:"), units), 2, row)
        table.Controls.Add(cboUnit, 3, row)
        row += 1

        table.Controls.Add(FieldLabel(Localization.Tr("Decimals:"), units), 0, row)
        table.Controls.Add(nudDecimals, 1, row)
        row += 1

        ' In defaults mode the checkbox is omitted, because UseAsDefault is already True there.
        If Not _editsDefaults Then
            table.Controls.Add(chkDefault, 1, row)
            table.SetColumnSpan(chkDefault, 3)
            row += 1
        End If

        ' Uniform right and bottom margin for the input controls and for controls
        ' that do not set their own margin.
        For Each ctrl As Control In table.Controls
            ' Captions keep the margin FieldLabel gave them, and lblMeasured keeps its own. The
            ' scale panel, whose Margin is Padding.Empty, and every input control, including the
            ' colour button, get the uniform margin.
            If ctrl.Margin = Padding.Empty OrElse TypeOf ctrl Is NumericUpDown OrElse
               TypeOf ctrl Is ComboBox OrElse TypeOf ctrl Is TextBox OrElse TypeOf ctrl Is Button Then
                ctrl.Margin = New Padding(0, 0, units * 3, units)
            End If
        Next

        Dim contentHost As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 1,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(units * 4, units * 4, units * 4, units * 3),
            .Margin = Padding.Empty, .Dock = DockStyle.Fill, .BackColor = Color.White}
        contentHost.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        contentHost.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        contentHost.Controls.Add(table, 0, 0)

        btnAction.Text = "OK"
        AddHandler btnAction.Click, AddressOf OK_Click
        ' The root stacks the white content panel above the grey footer. Both are auto-sized, so
        ' the form shrinks to fit them.
        Controls.Add(CreateRoot(contentHost, CreateFooter(btnAction, btnCancel, units)))
        AcceptButton = btnAction
        CancelButton = btnCancel
        ' The defaults dialog has no text box, so focus starts on the font size instead.
        ActiveControl = If(_editsDefaults, CType(nudFontSize, Control), CType(txtText, Control))

        ' Passing True forces a layout pass right away, so the auto-sized form takes its final
        ' size before it is shown.
        ResumeLayout(True)
    End Sub

    Private Function FieldLabel(ByVal caption As String, ByVal unit As Integer) As Label
        ' Anchoring only to the left centres the caption vertically in its cell next to a taller
        ' input control.
        Return New Label With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 0, unit * 2, unit)}
    End Function

    ''' <summary>
    ''' Both buttons get the width of the wider caption, so the action button's text must be set
    ''' before this call. BuildLayout sets "OK" just before calling it.
    ''' </summary>
    Private Function CreateFooter(ByVal actionButton As Button, ByVal closeButton As Button,
        ByVal unit As Integer) As FlowLayoutPanel
        Dim buttonWidth As Integer = Math.Max(
            TextRenderer.MeasureText(Localization.Tr("Cancel"), Font).Width,
            TextRenderer.MeasureText(actionButton.Text, Font).Width) + unit * 8
        Dim buttonHeight As Integer = Font.Height + unit * 3

        For Each b As Button In {actionButton, closeButton}
            b.AutoSize = False
            b.Size = New Size(buttonWidth, buttonHeight)
            b.Margin = New Padding(unit * 2, 0, 0, 0)
            b.FlatStyle = FlatStyle.Flat
            b.UseVisualStyleBackColor = False
            b.Cursor = Cursors.Hand
        Next

        actionButton.BackColor = Color.FromArgb(0, 103, 192)
        actionButton.ForeColor = Color.White
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)
        actionButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 75, 145)

        closeButton.Text = Localization.Tr("Cancel")
        closeButton.BackColor = Color.White
        closeButton.ForeColor = Color.Black
        closeButton.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        closeButton.FlatAppearance.BorderSize = 1
        closeButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
        ' Clicking Cancel closes the modal dialog with Cancel, and CancelButton makes Escape do
        ' the same.
        closeButton.DialogResult = DialogResult.Cancel

        ' With right-to-left flow the first control added, Cancel, sits at the far right, so OK
        ' appears to its left.
        Dim footer As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(243, 243, 243),
            .Padding = New Padding(unit * 3), .Margin = Padding.Empty, .WrapContents = False}
        footer.Controls.Add(closeButton)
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
        ' Combined with GrowAndShrink and the fixed border, the window's size is taken from the
        ' layout rather than set in pixels.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Private Function CreateRoot(ByVal content As Control, ByVal footer As Control) As TableLayoutPanel
        Dim root As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 2, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Location = New Point(0, 0), .Margin = Padding.Empty,
            .Padding = Padding.Empty, .BackColor = Color.White}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.Controls.Add(content, 0, 0)
        root.Controls.Add(footer, 0, 1)
        Return root
    End Function

    Private Sub ChooseColor()
        ' FullOpen shows the custom colour area. The dialog starts on the current colour, so
        ' cancelling changes nothing.
        Using dialog As New ColorDialog With {.FullOpen = True, .Color = _color}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _color = dialog.Color
                btnColor.BackColor = _color
            End If
        End Using
    End Sub

    Private Sub OK_Click()
        ' The remember choice is saved only when editing an existing dimension, and only on OK.
        ' Cancelling keeps the previously stored choice.
        If Not _editsDefaults Then AppSettings.SetString("RememberDimensionStyle", If(chkDefault.Checked, "1", "0"))
        ' Setting DialogResult is what ShowDialog's caller reads to decide whether to call
        ' ApplyTo.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
