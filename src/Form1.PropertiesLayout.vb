' Lays out and drives the editor's properties strip for the line, arrow, rectangle and text tools.
' Each Layout method places its controls at fixed offsets. AlignPropertiesTitleSeparator can then
' push everything at or right of the first separator further right to clear the widest title, and
' AlignPropertiesVertically resizes the row and centres its children. The arrow-head pickers are
' built on first use, owner-drawn, and mapped to and from ArrowHeadStyle values by list index.
' Edits go to the selected object when there is one, through the undo manager for arrows, and
' otherwise update the tool defaults; the updatingProperties flag marks programmatic changes so
' the handlers ignore them.
Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Keeps the Properties separator after the widest possible title. Controls
    ''' moved by an earlier call are first restored to their baseline positions.
    ''' </summary>
    Private Sub AlignPropertiesTitleSeparator()
        ' Undo the previous shift, but only for controls whose Left still equals the position
        ' recorded after shifting. A control that a Layout method has since placed elsewhere keeps
        ' its new position instead of being moved back a second time.
        For Each shiftedControl In propertiesShiftedControls
            If shiftedControl.Key.Left = shiftedControl.Value.Item1 Then
                shiftedControl.Key.Left -= shiftedControl.Value.Item2
            End If
        Next
        ' Emptying the record makes each call start from unshifted positions, so repeated calls
        ' never add one delta on top of another.
        propertiesShiftedControls.Clear()

        ' A negative value means no baseline has been taken yet. The baseline is read once, from
        ' wherever the separator sits on the first call, and reused afterwards.
        If propertiesSeparatorBaseLeft < 0 Then
            propertiesSeparatorBaseLeft = pnlPropertiesSeparator1.Left
        End If

        ' The title area is measured once and cached; later font or text changes are not picked up
        ' unless this field is set back to a negative value.
        If propertiesTitleAreaRight < 0 Then
            Dim titleTexts As New List(Of String) From {
                Localization.Tr("Properties"),
                Localization.Tr("Text"),
                Localization.Tr("Line"),
                Localization.Tr("Arrow"),
                Localization.Tr("Rectangle"),
                Localization.Tr("Ellipse"),
                Localization.Tr("Highlighter"),
                Localization.Tr("Drawing"),
                Localization.Tr("Pen")
            }
            ' Text markup categories contribute both their display name and their action name, so
            ' the title area also fits whichever of those is widest.
            For Each category In New String() {"Highlight", "Underline", "StrikeOut", "Squiggly"}
                titleTexts.Add(TextMarkupObject.DisplayName(category))
                titleTexts.Add(TextMarkupObject.ActionName(category))
            Next

            Dim titleTextWidth = 0
            For Each titleText In titleTexts
                titleTextWidth = Math.Max(
                    titleTextWidth,
                    TextRenderer.MeasureText(titleText, lblPropertiesTitle.Font).Width)
            Next

            ' For example, a widest title of 120 pixels gives a right edge of
            ' Ui(20) + 120 + Ui(14).
            propertiesTitleAreaRight = Ui(20) + titleTextWidth + Ui(14)
        End If

        ' The separator ends up at the baseline or at the title's right edge, whichever is further
        ' right.
        Dim separatorLeft = Math.Max(propertiesSeparatorBaseLeft, propertiesTitleAreaRight)

        ' Putting the separator back to the baseline first keeps the computed delta relative to a
        ' fixed origin. For example, with a baseline of 180 and a title right edge of 200, deltaX
        ' is 20. A control at 195 moves to 215 and is recorded as (215, 20), so the next call can
        ' restore it to 195.
        pnlPropertiesSeparator1.Left = propertiesSeparatorBaseLeft
        Dim deltaX = separatorLeft - propertiesSeparatorBaseLeft
        ' When the title already fits left of the baseline, nothing is shifted and the record
        ' stays empty.
        If deltaX <= 0 Then Exit Sub

        For Each ctl As Control In pnlProperties.Controls
            ' The title itself, hidden controls and anything left of the baseline stay where they
            ' are; only the visible controls from the separator onward move.
            If ctl IsNot lblPropertiesTitle AndAlso ctl.Visible AndAlso ctl.Left >= propertiesSeparatorBaseLeft Then
                ctl.Left += deltaX
                ' The record stores the post-shift Left, which is what the restore loop compares
                ' against on the next call.
                propertiesShiftedControls(ctl) = (ctl.Left, deltaX)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Grows the properties row to fit its tallest control, then centres every
    ''' control vertically within the row.
    ''' </summary>
    Private Sub AlignPropertiesVertically()
        ' Hidden controls count too, so a tall control from another tool's layout can still make
        ' the row taller.
        Dim maxControlHeight = 0
        For Each ctl As Control In pnlProperties.Controls
            maxControlHeight = Math.Max(maxControlHeight, ctl.Height)
        Next

        ' The row is never shorter than Ui(52) and otherwise leaves Ui(8) beyond the tallest
        ' control.
        Dim rowHeight = Math.Max(Ui(52), maxControlHeight + Ui(8))
        If pnlProperties.Height <> rowHeight Then pnlProperties.Height = rowHeight

        ' The client height is read after the resize so centring uses the row's final size.
        Dim contentHeight = pnlProperties.ClientSize.Height
        For Each ctl As Control In pnlProperties.Controls
            ' Integer division centres each control; for a content height of 52 and a control of
            ' 28, Top becomes 12. A control taller than the row is pinned to the top rather than
            ' given a negative Top.
            ctl.Top = Math.Max(0, (contentHeight - ctl.Height) \ 2)
        Next
    End Sub

    ''' <summary>
    ''' Places the colour and width controls at fixed offsets and resets the row height to Ui(52);
    ''' the arrow and rectangle layouts repeat this same opening block.
    ''' </summary>
    Private Sub LayoutLineProperties()
        Dim firstRowTop = Ui(7)
        pnlProperties.Height = Ui(52)

        lblPropertiesTitle.Left = Ui(30)
        lblPropertiesTitle.Top = firstRowTop
        pnlPropertiesSeparator1.Visible = True

        lblLineColor.Left = Ui(195) ' After the separator
        lblLineColor.Top = firstRowTop
        btnLineColor.Left = Ui(313)
        btnLineColor.Top = firstRowTop
        btnLineColor.Width = Ui(45)
        btnLineColor.Height = Ui(28)
        pnlPropertiesSeparator2.Visible = True
        pnlPropertiesSeparator2.Left = Ui(390)

        lblLineWidth.Left = Ui(430) ' After the separator
        lblLineWidth.Top = firstRowTop
        nudLineWidth.Left = Ui(550)
        nudLineWidth.Top = firstRowTop
        nudLineWidth.Width = Ui(110)
    End Sub

    ''' <summary>
    ''' Creates the start and end head labels and combos only once, keyed on cboArrowHeadStyle, and
    ''' adds them to the panel hidden. Fonts are copied from the existing head width controls so the
    ''' new controls match them.
    ''' </summary>
    Private Sub EnsureArrowHeadStyleControls()
        If cboArrowHeadStyle IsNot Nothing Then Exit Sub

        lblArrowStartHead = New Label
        lblArrowStartHead.AutoSize = True
        lblArrowStartHead.Text = Localization.Tr("Start")
        lblArrowStartHead.Font = lblArrowHeadWidth.Font
        lblArrowStartHead.Visible = False

        cboArrowStartHead = New ComboBox
        cboArrowStartHead.DropDownStyle = ComboBoxStyle.DropDownList
        cboArrowStartHead.Font = nudArrowHeadWidth.Font
        cboArrowStartHead.Width = Ui(115)
        cboArrowStartHead.Visible = False
        ' The start list has three entries (none, closed, open) while the end list has two
        ' (closed, open). The selection handler and LayoutArrowProperties depend on these exact
        ' index positions.
        cboArrowStartHead.Items.Add(Localization.Tr("None"))
        cboArrowStartHead.Items.Add(Localization.Tr("Closed"))
        cboArrowStartHead.Items.Add(Localization.Tr("Open"))

        lblArrowHeadStyle = New Label
        lblArrowHeadStyle.AutoSize = True
        lblArrowHeadStyle.Text = Localization.Tr("End")
        lblArrowHeadStyle.Font = lblArrowHeadWidth.Font
        lblArrowHeadStyle.Visible = False

        cboArrowHeadStyle = New ComboBox
        cboArrowHeadStyle.DropDownStyle = ComboBoxStyle.DropDownList
        cboArrowHeadStyle.Font = nudArrowHeadWidth.Font
        cboArrowHeadStyle.Width = Ui(115)
        cboArrowHeadStyle.Visible = False
        cboArrowHeadStyle.Items.Add(Localization.Tr("Closed"))
        cboArrowHeadStyle.Items.Add(Localization.Tr("Open"))

        ' Configuration runs after the items are added because the combo width is computed from
        ' the item texts.
        ConfigureArrowHeadCombo(cboArrowStartHead)
        ConfigureArrowHeadCombo(cboArrowHeadStyle)

        pnlProperties.Controls.Add(lblArrowStartHead)
        pnlProperties.Controls.Add(cboArrowStartHead)
        pnlProperties.Controls.Add(lblArrowHeadStyle)
        pnlProperties.Controls.Add(cboArrowHeadStyle)
    End Sub

    ''' <summary>
    ''' Switches the combo to owner drawing and sizes it from its own font. The item height is the
    ''' measured height of "Hg" plus 4. The width is the widest item text plus the system scroll bar
    ''' width plus that text height, and the drop-down list is given the same width. It attaches a
    ''' DrawItem handler each time it runs, and EnsureArrowHeadStyleControls calls it once per
    ''' combo.
    ''' </summary>
    Private Sub ConfigureArrowHeadCombo(combo As ComboBox)
        combo.DrawMode = DrawMode.OwnerDrawFixed
        Dim oldFontItemHeight = TextRenderer.MeasureText("Hg", combo.Font).Height
        combo.ItemHeight = oldFontItemHeight + 4

        Dim maxTextWidth = 0
        For Each item In combo.Items
            maxTextWidth = Math.Max(maxTextWidth, TextRenderer.MeasureText(Convert.ToString(item), combo.Font).Width)
        Next
        combo.Width = maxTextWidth + SystemInformation.VerticalScrollBarWidth + oldFontItemHeight
        combo.DropDownWidth = combo.Width

        AddHandler combo.DrawItem, AddressOf ArrowHeadCombo_DrawItem
    End Sub

    ''' <summary>
    ''' Draws one combo entry as left-aligned, vertically centred, single-line text, indented 4
    ''' pixels and truncated with an ellipsis. Background and focus rectangle are drawn even when
    ''' Index is -1, which happens when there is no item to paint.
    ''' </summary>
    Private Sub ArrowHeadCombo_DrawItem(sender As Object, e As DrawItemEventArgs)
        Dim combo = DirectCast(sender, ComboBox)
        e.DrawBackground()
        If e.Index >= 0 Then
            Dim text = Convert.ToString(combo.Items(e.Index))
            ' Tests the Selected bit of the state flags so selected entries use the system
            ' highlight text colour and all others use the combo's fore colour.
            Dim textColor = If((CInt(e.State) And CInt(DrawItemState.Selected)) = CInt(DrawItemState.Selected),
                               SystemColors.HighlightText,
                               combo.ForeColor)
            ' The width is clamped at zero so a very narrow item box never yields a negative
            ' rectangle.
            Dim textBounds = New Rectangle(e.Bounds.X + 4, e.Bounds.Y, Math.Max(0, e.Bounds.Width - 4), e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, text, combo.Font, textBounds, textColor,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
        End If
        e.DrawFocusRectangle()
    End Sub

    Private Sub HideArrowHeadStyleControls()
        ' Checking one combo is enough because all four controls are created together; before
        ' creation there is nothing to hide.
        If cboArrowHeadStyle Is Nothing Then Exit Sub
        lblArrowStartHead.Visible = False
        cboArrowStartHead.Visible = False
        lblArrowHeadStyle.Visible = False
        cboArrowHeadStyle.Visible = False
    End Sub

    ''' <summary>
    ''' Assigning the combos in EnsureArrowHeadStyleControls attaches this handler, since Handles
    ''' works on WithEvents fields. Changes made while updatingProperties is set are ignored.
    ''' </summary>
    Private Sub cboArrowHeads_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cboArrowHeadStyle.SelectedIndexChanged, cboArrowStartHead.SelectedIndexChanged
        If updatingProperties OrElse cboArrowHeadStyle Is Nothing OrElse cboArrowStartHead Is Nothing Then Exit Sub
        ' End index 1 means open; index 0, or -1 with no selection, means closed. Start index 0
        ' means no start head and keeps a closed style value, 1 means closed and 2 means open.
        Dim newEndStyle = If(cboArrowHeadStyle.SelectedIndex = 1, ArrowHeadStyle.OpenArrow, ArrowHeadStyle.ClosedArrow)
        Dim newHasStartHead = cboArrowStartHead.SelectedIndex > 0
        Dim newStartStyle = If(cboArrowStartHead.SelectedIndex = 2, ArrowHeadStyle.OpenArrow, ArrowHeadStyle.ClosedArrow)
        ' With an arrow selected, the change goes through the undoable path; otherwise it only
        ' updates the defaults held in these fields.
        If selectedFreeArrow IsNot Nothing Then
            ChangeSelectedFreeArrowHeads(newEndStyle, newHasStartHead, newStartStyle)
        Else
            currentFreeArrowHeadStyle = newEndStyle
            currentFreeArrowHasStartHead = newHasStartHead
            currentFreeArrowStartHeadStyle = newStartStyle
        End If
    End Sub

    ''' <summary>
    ''' Applies new head settings to the selected arrow and to its matching object in the editor,
    ''' records an undo command and marks the document modified. Identical old and new settings
    ''' return early, leaving no undo entry and no modified flag.
    ''' </summary>
    Private Sub ChangeSelectedFreeArrowHeads(newEndStyle As ArrowHeadStyle, newHasStartHead As Boolean, newStartStyle As ArrowHeadStyle)
        If selectedFreeArrow Is Nothing Then Exit Sub
        Dim oldEndStyle = selectedFreeArrow.HeadStyle
        Dim oldHasStartHead = selectedFreeArrow.HasStartHead
        Dim oldStartStyle = selectedFreeArrow.StartHeadStyle
        If oldEndStyle = newEndStyle AndAlso oldHasStartHead = newHasStartHead AndAlso oldStartStyle = newStartStyle Then Exit Sub
        selectedFreeArrow.HeadStyle = newEndStyle
        selectedFreeArrow.HasStartHead = newHasStartHead
        selectedFreeArrow.StartHeadStyle = newStartStyle
        Dim pageIndex = selectedFreeArrow.PageIndex
        ' The closure reads selectedFreeArrow when it runs, not when it is built, so it copies
        ' whatever head settings that object holds at that moment; only pageIndex is captured
        ' here.
        Dim apply = Sub()
                        If selectedFreeArrow Is Nothing OrElse editorManager Is Nothing Then Exit Sub
                        ' The object is looked up by Id, and the closure stops if it is missing or
                        ' is not a FreeArrowObject.
                        Dim arrow = TryCast(editorManager.FindObject(selectedFreeArrow.Id), FreeArrowObject)
                        If arrow Is Nothing Then Exit Sub
                        arrow.HeadStyle = selectedFreeArrow.HeadStyle
                        arrow.HasStartHead = selectedFreeArrow.HasStartHead
                        arrow.StartHeadStyle = selectedFreeArrow.StartHeadStyle
                        continuousViewer?.RefreshEditorObjects(pageIndex)
                    End Sub
        ' The command is pushed before apply runs, and apply then runs once right away to show the
        ' new heads.
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New EditFreeArrowHeadStyleCommand(editorManager, selectedFreeArrow.Id, pageIndex,
                                                                   oldEndStyle, oldHasStartHead, oldStartStyle,
                                                                   newEndStyle, newHasStartHead, newStartStyle, apply))
        End If
        apply()
        If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then editorManager.Document.IsModified = True
    End Sub

    ''' <summary>
    ''' Extends the line layout with head length and head width controls, then the head style
    ''' pickers. It loads the pickers from the selected arrow, or from the defaults, without
    ''' triggering their change handler.
    ''' </summary>
    Private Sub LayoutArrowProperties()
        Dim firstRowTop = Ui(7)
        pnlProperties.Height = Ui(52)

        lblPropertiesTitle.Left = Ui(30)
        lblPropertiesTitle.Top = firstRowTop
        pnlPropertiesSeparator1.Visible = True

        lblLineColor.Left = Ui(195)
        lblLineColor.Top = firstRowTop
        btnLineColor.Left = Ui(313)
        btnLineColor.Top = firstRowTop
        btnLineColor.Width = Ui(45)
        btnLineColor.Height = Ui(28)
        pnlPropertiesSeparator2.Visible = True
        pnlPropertiesSeparator2.Left = Ui(390)

        lblLineWidth.Left = Ui(430)
        lblLineWidth.Top = firstRowTop
        nudLineWidth.Left = Ui(550)
        nudLineWidth.Top = firstRowTop
        nudLineWidth.Width = Ui(110)

        pnlPropertiesSeparator3.Visible = True
        pnlPropertiesSeparator3.Left = Ui(700)

        lblArrowHeadLength.Left = Ui(740)
        lblArrowHeadLength.Top = firstRowTop
        nudArrowHeadLength.Left = Ui(920)
        nudArrowHeadLength.Top = firstRowTop
        nudArrowHeadLength.Width = Ui(110)

        pnlPropertiesSeparator4.Visible = True
        pnlPropertiesSeparator4.Left = Ui(1070)

        lblArrowHeadWidth.Left = Ui(1110)
        lblArrowHeadWidth.Top = firstRowTop
        nudArrowHeadWidth.Left = Ui(1280)
        nudArrowHeadWidth.Top = firstRowTop
        nudArrowHeadWidth.Width = Ui(110)

        ' The pickers must exist before they can be positioned.
        EnsureArrowHeadStyleControls()
        pnlPropertiesSeparator5.Visible = True
        ' From here on, positions follow the head width control's actual right edge with raw pixel
        ' gaps, rather than further Ui offsets.
        pnlPropertiesSeparator5.Left = nudArrowHeadWidth.Right + 20
        lblArrowStartHead.Left = pnlPropertiesSeparator5.Left + 20
        lblArrowStartHead.Top = firstRowTop
        lblArrowStartHead.Visible = True
        ' PreferredWidth gives the auto-sized label's text width, so each combo sits 8 pixels
        ' after its label whatever the label's text length.
        cboArrowStartHead.Left = lblArrowStartHead.Left + lblArrowStartHead.PreferredWidth + 8
        ' Centres the combo on the head width box; for a box 30 high and a combo 24 high, the
        ' combo sits 3 pixels lower.
        cboArrowStartHead.Top = nudArrowHeadWidth.Top + (nudArrowHeadWidth.Height - cboArrowStartHead.Height) \ 2
        cboArrowStartHead.Visible = True
        lblArrowHeadStyle.Left = cboArrowStartHead.Right + 16
        lblArrowHeadStyle.Top = firstRowTop
        lblArrowHeadStyle.Visible = True
        cboArrowHeadStyle.Left = lblArrowHeadStyle.Left + lblArrowHeadStyle.PreferredWidth + 8
        cboArrowHeadStyle.Top = nudArrowHeadWidth.Top + (nudArrowHeadWidth.Height - cboArrowHeadStyle.Height) \ 2
        cboArrowHeadStyle.Visible = True

        Dim endStyle As ArrowHeadStyle
        Dim hasStartHead As Boolean
        Dim startStyle As ArrowHeadStyle
        If selectedFreeArrow IsNot Nothing Then
            endStyle = selectedFreeArrow.HeadStyle
            hasStartHead = selectedFreeArrow.HasStartHead
            startStyle = selectedFreeArrow.StartHeadStyle
        Else
            endStyle = currentFreeArrowHeadStyle
            hasStartHead = currentFreeArrowHasStartHead
            startStyle = currentFreeArrowStartHeadStyle
        End If
        ' The previous flag value is restored rather than cleared, so a caller that already set
        ' updatingProperties keeps it set. These index changes still do not reach
        ' cboArrowHeads_SelectedIndexChanged.
        Dim wasUpdating = updatingProperties
        updatingProperties = True
        cboArrowHeadStyle.SelectedIndex = If(endStyle = ArrowHeadStyle.OpenArrow, 1, 0)
        ' This is the inverse of the handler's mapping: no start head gives index 0, an open start
        ' head gives 2, and a closed one gives 1.
        If Not hasStartHead Then
            cboArrowStartHead.SelectedIndex = 0
        ElseIf startStyle = ArrowHeadStyle.OpenArrow Then
            cboArrowStartHead.SelectedIndex = 2
        Else
            cboArrowStartHead.SelectedIndex = 1
        End If
        updatingProperties = wasUpdating
    End Sub

    ''' <summary>
    ''' Same stroke block as the line layout, followed by the no-fill checkbox, fill colour and fill
    ''' opacity; the checkbox top uses Ui(5) rather than the shared row top.
    ''' </summary>
    Private Sub LayoutRectangleProperties()
        Dim firstRowTop = Ui(7)
        pnlProperties.Height = Ui(52)

        lblPropertiesTitle.Left = Ui(30)
        lblPropertiesTitle.Top = firstRowTop
        pnlPropertiesSeparator1.Visible = True

        lblLineColor.Left = Ui(195)
        lblLineColor.Top = firstRowTop
        btnLineColor.Left = Ui(313)
        btnLineColor.Top = firstRowTop
        btnLineColor.Width = Ui(45)
        btnLineColor.Height = Ui(28)
        pnlPropertiesSeparator2.Visible = True
        pnlPropertiesSeparator2.Left = Ui(390)

        lblLineWidth.Left = Ui(430)
        lblLineWidth.Top = firstRowTop
        nudLineWidth.Left = Ui(550)
        nudLineWidth.Top = firstRowTop
        nudLineWidth.Width = Ui(110)

        pnlPropertiesSeparator3.Visible = True
        pnlPropertiesSeparator3.Left = Ui(700)

        chkNoFill.Left = Ui(740)
        chkNoFill.Top = Ui(5)

        lblFillColor.Left = Ui(900)
        lblFillColor.Top = firstRowTop
        btnFillColor.Left = Ui(1030)
        btnFillColor.Top = firstRowTop
        btnFillColor.Width = Ui(45)
        btnFillColor.Height = Ui(28)
        pnlPropertiesSeparator4.Visible = True
        pnlPropertiesSeparator4.Left = Ui(1110)

        lblFillOpacity.Left = Ui(1150)
        lblFillOpacity.Top = firstRowTop
        nudFillOpacity.Left = Ui(1320)
        nudFillOpacity.Top = firstRowTop
        nudFillOpacity.Width = Ui(110)
    End Sub

    ''' <summary>
    ''' Places the font family, size, style checkboxes, text colour and border controls at fixed
    ''' offsets. It also sets a width and back colour on separators 4 and 5; the other layout
    ''' methods shown set only Visible and Left on those panels.
    ''' </summary>
    Private Sub LayoutTextProperties()
        Dim firstRowTop = Ui(7)
        pnlProperties.Height = Ui(52)

        lblPropertiesTitle.Left = Ui(30)
        lblPropertiesTitle.Top = firstRowTop
        pnlPropertiesSeparator1.Visible = True

        lblFontFamily.Left = Ui(195)
        lblFontFamily.Top = Ui(3)
        cboFontFamily.Left = Ui(313)
        cboFontFamily.Top = Ui(4)
        cboFontFamily.Width = Ui(500)
        cboFontFamily.Height = Ui(27)
        pnlPropertiesSeparator2.Visible = True
        pnlPropertiesSeparator2.Left = Ui(850)

        lblFontSize.Left = Ui(900)
        lblFontSize.Top = firstRowTop
        nudFontSize.Left = Ui(1000)
        nudFontSize.Top = firstRowTop
        nudFontSize.Width = Ui(110)

        pnlPropertiesSeparator3.Visible = True
        pnlPropertiesSeparator3.Left = Ui(1150)

        chkBold.Left = Ui(1175)
        chkBold.Top = Ui(5)
        chkItalic.Left = Ui(1310)
        chkItalic.Top = Ui(5)
        chkUnderline.Left = Ui(1435)
        chkUnderline.Top = Ui(5)

        pnlPropertiesSeparator4.Visible = True
        pnlPropertiesSeparator4.Left = Ui(1630)
        pnlPropertiesSeparator4.Width = Ui(2)
        pnlPropertiesSeparator4.BackColor = Color.Black

        lblTextColor.Left = Ui(1640)
        lblTextColor.Top = firstRowTop
        btnTextColor.Left = Ui(1800)
        btnTextColor.Top = firstRowTop
        btnTextColor.Width = Ui(28)
        btnTextColor.Height = Ui(28)

        pnlPropertiesSeparator5.Visible = True
        pnlPropertiesSeparator5.Width = Ui(2)
        pnlPropertiesSeparator5.BackColor = Color.Green
        pnlPropertiesSeparator5.Left = Ui(1850)

        chkTextBorder.Left = Ui(1900)
        chkTextBorder.Top = firstRowTop

        lblTextBorderColor.Left = Ui(2000)
        lblTextBorderColor.Top = firstRowTop
        btnTextBorderColor.Left = Ui(2200)
        btnTextBorderColor.Top = firstRowTop
        btnTextBorderColor.Width = Ui(45)
        btnTextBorderColor.Height = Ui(28)

        lblTextBorderWidth.Left = Ui(2300)
        lblTextBorderWidth.Top = firstRowTop
        nudTextBorderWidth.Left = Ui(2500)
        nudTextBorderWidth.Top = firstRowTop
        nudTextBorderWidth.Width = Ui(100)
    End Sub

    ''' <summary>
    ''' Limits a value to the given range; for value 0.5 with range 1 to 20 the result is 1. If
    ''' minimum exceeds maximum, minimum is returned.
    ''' </summary>
    Private Function ClampDecimal(value As Decimal, minimum As Decimal, maximum As Decimal) As Decimal
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function


    ''' <summary>
    ''' Copies the default line colour and width into the controls while updatingLineProperties is
    ''' set. Finally clears the flag even if an assignment throws.
    ''' </summary>
    Private Sub ShowDefaultLineProperties()
        updatingLineProperties = True
        Try
            btnLineColor.BackColor = currentLineColor
            Dim clampedValue As Decimal = CDec(currentLineWidth)
            ' NumericUpDown.Value throws for values outside Minimum..Maximum, so the stored width
            ' is clamped into the control's range first.
            clampedValue = Math.Max(nudLineWidth.Minimum, Math.Min(nudLineWidth.Maximum, clampedValue))
            nudLineWidth.Value = clampedValue
        Finally
            updatingLineProperties = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens a colour dialog seeded from the selected rectangle's fill or the default fill;
    ''' cancelling changes nothing. Choosing a colour also turns fill on. With no rectangle selected
    ''' and neither the rectangle nor the circle tool active, the chosen colour is not stored.
    ''' </summary>
    Private Sub btnFillColor_Click(sender As Object, e As EventArgs) Handles btnFillColor.Click
        Using colorDialog As New ColorDialog
            If selectedRectangle IsNot Nothing Then
                colorDialog.Color = selectedRectangle.FillColor
            Else
                colorDialog.Color = currentRectangleFillColor
            End If
            colorDialog.FullOpen = True
            If colorDialog.ShowDialog <> DialogResult.OK Then Exit Sub
            If selectedRectangle IsNot Nothing Then
                ' Line colour, line width and opacity are passed through unchanged so only the
                ' fill colour and fill flag change.
                ChangeSelectedRectangleStyle(selectedRectangle.LineColor, selectedRectangle.LineWidth, colorDialog.Color, True, selectedRectangle.FillOpacity)
            ElseIf currentEditorTool = EditorTool.Rectangle Then
                currentRectangleFillColor = colorDialog.Color
                currentRectangleFillEnabled = True
                SaveShapeDefaults()
                UpdatePropertiesPanel()
            ElseIf currentEditorTool = EditorTool.Circle Then
                Dim style = CircleStyle.Load()
                ' The circle style is loaded, changed and saved straight away, storing the colour
                ' as an ARGB integer.
                style.FillColor = colorDialog.Color.ToArgb()
                style.FillEnabled = True
                style.Save()
                UpdatePropertiesPanel()
            End If
        End Using
    End Sub

    Private Sub chkNoFill_CheckedChanged(sender As Object, e As EventArgs) Handles chkNoFill.CheckedChanged
        If updatingProperties Then Exit Sub
        ' The checkbox is phrased as "no fill", so its checked state is inverted to get
        ' fillEnabled.
        Dim fillEnabled = Not chkNoFill.Checked
        If selectedRectangle IsNot Nothing Then
            ChangeSelectedRectangleStyle(selectedRectangle.LineColor, selectedRectangle.LineWidth, selectedRectangle.FillColor, fillEnabled, selectedRectangle.FillOpacity)
        ElseIf currentEditorTool = EditorTool.Rectangle Then
            currentRectangleFillEnabled = fillEnabled
            SaveShapeDefaults()
            UpdatePropertiesPanel()
        ElseIf currentEditorTool = EditorTool.Circle Then
            Dim style = CircleStyle.Load()
            style.FillEnabled = fillEnabled
            style.Save()
            UpdatePropertiesPanel()
        End If
    End Sub

    ''' <summary>
    ''' Routes the opacity to the selected rectangle, the rectangle defaults or the saved circle
    ''' style. Unlike the fill colour and no-fill handlers, it does not refresh the panel
    ''' afterwards.
    ''' </summary>
    Private Sub nudFillOpacity_ValueChanged(sender As Object, e As EventArgs) Handles nudFillOpacity.ValueChanged
        If updatingProperties Then Exit Sub
        ' Convert.ToInt32 rounds a decimal to the nearest integer, with halves going to the even
        ' neighbour, so 2.5 becomes 2 and 3.5 becomes 4.
        Dim opacity = Convert.ToInt32(nudFillOpacity.Value)
        If selectedRectangle IsNot Nothing Then
            ChangeSelectedRectangleStyle(selectedRectangle.LineColor, selectedRectangle.LineWidth, selectedRectangle.FillColor, selectedRectangle.FillEnabled, opacity)
        ElseIf currentEditorTool = EditorTool.Rectangle Then
            currentRectangleFillOpacity = opacity
            SaveShapeDefaults()
        ElseIf currentEditorTool = EditorTool.Circle Then
            Dim style = CircleStyle.Load()
            style.FillOpacity = opacity
            style.Save()
        End If
    End Sub
End Class
