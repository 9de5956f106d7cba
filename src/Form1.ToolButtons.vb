Partial Public Class Form1
    Inherits Form

#Region "Toolbox buttons"

    ' Each toolbox button picks its tool the same way the matching Tools menu item does.

    Private Sub btnToolMeasureLength_Click(sender As Object, e As EventArgs)
        ' True is passed explicitly, but it equals the default, so the viewport is restored after
        ' the switch as with the other buttons.
        SetEditorTool(EditorTool.MeasureLength, True)
    End Sub

    Private Sub btnToolMeasureArea_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.MeasureArea, True)
    End Sub

    Private Sub btnToolMeasureRadius_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.MeasureRadius, True)
    End Sub

    Private Sub btnToolMeasureDiameter_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.MeasureDiameter, True)
    End Sub

    Private Sub btnToolMeasureAngle_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.MeasureAngle, True)
    End Sub

    Private Sub btnToolMeasureCount_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.MeasureCount, True)
    End Sub

    Private Sub btnToolCircle_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.Circle, True)
    End Sub

    Private Sub DimensionToolButtonClick()
        SetEditorTool(EditorTool.Dimension, True)
    End Sub

    Private Sub btnToolSelectText_Click()
        ' SetEditorTool clears any markup kind, so this is plain text selection.
        SetEditorTool(EditorTool.SelectText, True)
    End Sub

    Private Sub SelectHighlightTextTool(sender As Object, e As EventArgs)
        ' The markup buttons pass the same kind strings that UpdateToolButtons compares against to
        ' highlight the matching button.
        SetMarkupTool("Highlight")
    End Sub

    Private Sub SelectUnderlineTextTool(sender As Object, e As EventArgs)
        SetMarkupTool("Underline")
    End Sub

    Private Sub SelectStrikeTextTool(sender As Object, e As EventArgs)
        SetMarkupTool("StrikeOut")
    End Sub

    Private Sub SelectRedactTool(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.Redact, True)
    End Sub

    Private Sub btnToolSticky_Click(sender As Object, e As EventArgs)
        SetEditorTool(EditorTool.StickyNote, True)
    End Sub

    ' Stamp and signature have a choice to make first, so their buttons open the same choices as
    ' the Tools menu, next to the button.
    Private Sub btnToolStamp_Click(sender As Object, e As EventArgs)
        ' The point (Width, 0) is relative to the button, so the menu opens at its top-right
        ' corner, beside the toolbox.
        ShowStampChoiceMenu(btnToolStamp, New Point(btnToolStamp.Width, 0))
    End Sub

    Private Sub btnToolSignature_Click(sender As Object, e As EventArgs)
        ShowSignatureMenu(btnToolSignature, New Point(btnToolSignature.Width, 0))
    End Sub

    ' A group button picks the tool it shows. Clicking it again while that tool is active, or
    ' clicking the small triangle in its bottom-right corner, opens the list of the group's tools.
    Private Sub ToolGroupButton_Click(sender As Object, e As EventArgs)
        Dim group As ToolGroup = Nothing
        ' A sender that is not a registered group button is ignored.
        If Not toolGroupByButton.TryGetValue(DirectCast(sender, Button), group) Then Return
        Dim groupActive As Boolean = False
        ' TryGetValue leaves groupActive False when no state has been recorded for the button.
        toolButtonSelected.TryGetValue(group.GroupButton, groupActive)
        ' Integer division sizes the corner square from the width alone. For a 40 by 40 button,
        ' corner is 10 and the triangle area covers x 30 to 40 and y 30 to 40.
        Dim corner = group.GroupButton.Width \ 4
        Dim triangle As New Rectangle(group.GroupButton.Width - corner, group.GroupButton.Height - corner, corner, corner)
        ' Control.MousePosition is in screen coordinates at the time of the click, so it is
        ' converted to the button's client coordinates before the hit test.
        Dim onTriangle = triangle.Contains(group.GroupButton.PointToClient(Control.MousePosition))
        If groupActive OrElse onTriangle Then
            ShowToolGroupMenu(group)
        Else
            ' Otherwise the click is passed on to the tool the group currently shows.
            ClickToolButton(group.Current)
        End If
    End Sub

    ' A right-click raises no Click, so it opens the group's list here.
    Private Sub ToolGroupButton_MouseUp(sender As Object, e As MouseEventArgs)
        Dim group As ToolGroup = Nothing
        ' Only the right button opens the list here, since left clicks already arrive through
        ' ToolGroupButton_Click.
        If e.Button = MouseButtons.Right AndAlso toolGroupByButton.TryGetValue(DirectCast(sender, Button), group) Then
            ShowToolGroupMenu(group)
        End If
    End Sub

#End Region

#Region "Line properties"

    ' The colour button, the width box and the two arrow head boxes act on the selected object
    ' through its undo command, or, with nothing selected, on the defaults of the current tool.
    ' Values written by UpdatePropertiesPanel or ShowDefaultLineProperties are not edits.

    Private Sub btnLineColor_Click(sender As Object, e As EventArgs) Handles btnLineColor.Click
        ' Programmatic panel updates are ignored. The ink and markup handlers get the click first,
        ' and a True from either ends it here.
        If updatingProperties OrElse HandleInkLineColorClick() OrElse HandleMarkupColorClick() Then Return
        ' The dialog starts from the colour the button currently shows.
        Using dlg As New ColorDialog With {.Color = btnLineColor.BackColor, .FullOpen = True}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ApplyLineStyle(dlg.Color, Nothing)
        End Using
        ' The panel is refreshed after a chosen colour so the button shows the applied value.
        UpdatePropertiesPanel()
    End Sub

    Private Sub nudLineWidth_ValueChanged(sender As Object, e As EventArgs) Handles nudLineWidth.ValueChanged
        ' updatingLineProperties is checked only here, so only the width box also ignores values
        ' written while that flag is set.
        If updatingProperties OrElse updatingLineProperties Then Return
        Dim newWidth = CSng(nudLineWidth.Value)
        ' Ink takes the width first. If it reports True, no line, arrow or shape is changed.
        If ApplyInkLineWidth(newWidth) Then Return
        ApplyLineStyle(Nothing, newWidth)
    End Sub

    Private Sub nudArrowHeadLength_ValueChanged(sender As Object, e As EventArgs) Handles nudArrowHeadLength.ValueChanged
        If updatingProperties Then Return
        If selectedFreeArrow IsNot Nothing Then
            ' Only the head length changes. Colour, width and head width are passed back unchanged
            ' from the selected arrow.
            ChangeSelectedFreeArrowStyle(selectedFreeArrow.LineColor, selectedFreeArrow.LineWidth, CSng(nudArrowHeadLength.Value), selectedFreeArrow.HeadWidth)
        Else
            ' With no arrow selected the default changes, whichever tool is active.
            currentFreeArrowHeadLength = CSng(nudArrowHeadLength.Value)
        End If
    End Sub

    Private Sub nudArrowHeadWidth_ValueChanged(sender As Object, e As EventArgs) Handles nudArrowHeadWidth.ValueChanged
        If updatingProperties Then Return
        If selectedFreeArrow IsNot Nothing Then
            ChangeSelectedFreeArrowStyle(selectedFreeArrow.LineColor, selectedFreeArrow.LineWidth, selectedFreeArrow.HeadLength, CSng(nudArrowHeadWidth.Value))
        Else
            currentFreeArrowHeadWidth = CSng(nudArrowHeadWidth.Value)
        End If
    End Sub

    ' Nothing for a value keeps what the target has. The order is that of UpdatePropertiesPanel.
    Private Sub ApplyLineStyle(newColor As Color?, newWidth As Single?)
        ' A selected arrow wins over a selected rectangle, which wins over a selected line. Only
        ' with none selected do the current tool's defaults change.
        If selectedFreeArrow IsNot Nothing Then
            ' If(nullable, fallback) takes the given value when it has one and the target's own
            ' value otherwise, so one call can change colour, width or both.
            ChangeSelectedFreeArrowStyle(If(newColor, selectedFreeArrow.LineColor), If(newWidth, selectedFreeArrow.LineWidth), selectedFreeArrow.HeadLength, selectedFreeArrow.HeadWidth)
        ElseIf selectedRectangle IsNot Nothing Then
            ChangeSelectedRectangleStyle(If(newColor, selectedRectangle.LineColor), If(newWidth, selectedRectangle.LineWidth), selectedRectangle.FillColor, selectedRectangle.FillEnabled, selectedRectangle.FillOpacity)
        ElseIf selectedLine IsNot Nothing Then
            ChangeSelectedLineStyle(If(newColor, selectedLine.LineColor), If(newWidth, selectedLine.LineWidth))
        ElseIf currentEditorTool = EditorTool.Line Then
            currentLineColor = If(newColor, currentLineColor)
            currentLineWidth = If(newWidth, currentLineWidth)
        ElseIf currentEditorTool = EditorTool.Arrow Then
            currentFreeArrowColor = If(newColor, currentFreeArrowColor)
            currentFreeArrowWidth = If(newWidth, currentFreeArrowWidth)
        ElseIf currentEditorTool = EditorTool.Circle Then
            ' Circle defaults are loaded, changed and saved at once, with the colour stored as an
            ' ARGB integer.
            Dim style = CircleStyle.Load()
            style.LineColor = If(newColor, style.LineColorValue).ToArgb()
            style.LineWidth = If(newWidth, style.LineWidth)
            style.Save()
        ElseIf currentEditorTool = EditorTool.Rectangle Then
            currentRectangleColor = If(newColor, currentRectangleColor)
            currentRectangleWidth = If(newWidth, currentRectangleWidth)
            ' Rectangle defaults are saved straight away, while line and arrow defaults stay in
            ' fields.
            SaveShapeDefaults()
        End If
    End Sub

    ' Redraws the page and shows the restored values after an undo or redo.
    Private Function CreateStyleRefreshAction(pageIndex As Integer) As Action
        ' The lambda keeps pageIndex, so a later undo refreshes the page the object was on.
        Return Sub()
                   ' The ?. skips the redraw if the viewer is gone by the time the action runs.
                   continuousViewer?.RefreshEditorObjects(pageIndex)
                   UpdatePropertiesPanel()
               End Sub
    End Function

    Private Sub ChangeSelectedRectangleStyle(newLineColor As Color, newLineWidth As Single, newFillColor As Color, newFillEnabled As Boolean, newFillOpacity As Integer)
        Dim rect = selectedRectangle
        If rect Is Nothing OrElse editorManager Is Nothing Then Return
        ' An edit that changes nothing makes no undo entry.
        If rect.LineColor.ToArgb() = newLineColor.ToArgb() AndAlso Math.Abs(rect.LineWidth - newLineWidth) < 0.001F AndAlso
           rect.FillColor.ToArgb() = newFillColor.ToArgb() AndAlso rect.FillEnabled = newFillEnabled AndAlso rect.FillOpacity = newFillOpacity Then Return
        ' The command receives both the old and the new values, which lets Undo restore the former
        ' style.
        Dim cmd As New EditRectangleStyleCommand(editorManager, rect.Id, rect.PageIndex,
                                                 rect.LineColor, rect.LineWidth, rect.FillColor, rect.FillEnabled, rect.FillOpacity,
                                                 newLineColor, newLineWidth, newFillColor, newFillEnabled, newFillOpacity,
                                                 CreateStyleRefreshAction(rect.PageIndex))
        ' The change goes through the command that Undo reverses.
        cmd.Redo()
        If undoRedoManager IsNot Nothing Then undoRedoManager.Push(cmd)
    End Sub

    Private Sub ChangeSelectedLineStyle(newColor As Color, newWidth As Single)
        Dim line = selectedLine
        If line Is Nothing OrElse editorManager Is Nothing Then Return
        If line.LineColor.ToArgb() = newColor.ToArgb() AndAlso Math.Abs(line.LineWidth - newWidth) < 0.001F Then Return
        Dim cmd As New EditLineStyleCommand(editorManager, line.Id, line.PageIndex, line.LineColor, line.LineWidth, newColor, newWidth,
                                            CreateStyleRefreshAction(line.PageIndex))
        cmd.Redo()
        If undoRedoManager IsNot Nothing Then undoRedoManager.Push(cmd)
        ' The model is marked modified here after the push.
        editorManager.Document.IsModified = True
    End Sub

    Private Sub ChangeSelectedFreeArrowStyle(newColor As Color, newWidth As Single, newHeadLength As Single, newHeadWidth As Single)
        Dim arrow = selectedFreeArrow
        If arrow Is Nothing OrElse editorManager Is Nothing Then Return
        If arrow.LineColor.ToArgb() = newColor.ToArgb() AndAlso Math.Abs(arrow.LineWidth - newWidth) < 0.001F AndAlso
           Math.Abs(arrow.HeadLength - newHeadLength) < 0.001F AndAlso Math.Abs(arrow.HeadWidth - newHeadWidth) < 0.001F Then Return
        Dim cmd As New EditFreeArrowStyleCommand(editorManager, arrow.Id, arrow.PageIndex,
                                                 arrow.LineColor, arrow.LineWidth, arrow.HeadLength, arrow.HeadWidth,
                                                 newColor, newWidth, newHeadLength, newHeadWidth,
                                                 CreateStyleRefreshAction(arrow.PageIndex))
        cmd.Redo()
        If undoRedoManager IsNot Nothing Then undoRedoManager.Push(cmd)
        editorManager.Document.IsModified = True
    End Sub

#End Region

#Region "Context menus"

    ' The object menus set the selection before they open; these items act on it.

    Private Sub EditTextProperties(sender As Object, e As EventArgs)
        ContinuousViewer_TextDoubleClicked(selectedText)
    End Sub

    Private Sub DeleteSelectedText(sender As Object, e As EventArgs)
        DeleteText(selectedText)
    End Sub

    Private Sub DeleteSelectedImage(sender As Object, e As EventArgs)
        DeleteImage(selectedImage)
    End Sub

    Private Sub LineDeleteItem_Click(sender As Object, e As EventArgs)
        DeleteLine(selectedLine)
    End Sub

    Private Sub FreeArrowDeleteItem_Click(sender As Object, e As EventArgs)
        DeleteFreeArrow(selectedFreeArrow)
    End Sub

    ' The stamp, signature and object menus are built anew each time they open, so each is disposed once
    ' it has closed and its click has run.
    Private Sub MainContextMenu_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs)
        Dim menu = TryCast(sender, ContextMenuStrip)
        ' Disposing inside Closed would come before the item's Click runs. The queued call runs
        ' after the current message, so the click still finds the menu alive.
        If menu IsNot Nothing Then BeginInvoke(New Action(AddressOf menu.Dispose))
    End Sub

#End Region

#Region "Stamps and signatures"

    Private Sub PopulateStampMenu(sender As Object, e As EventArgs)
        Dim menu = DirectCast(sender, ToolStripMenuItem)
        ' The list is rebuilt on each opening, so it reflects the current stamps. Clear before
        ' AddRange keeps items from piling up.
        menu.DropDownItems.Clear()
        ' The previews keep their 36:11 shape, as in the toolbox stamp menu.
        menu.DropDown.ImageScalingSize = New Size(Ui(72), Ui(22))
        menu.DropDownItems.AddRange(CreateStampMenuItems().ToArray())
    End Sub

    Private Sub SignatureMenuItem_DropDownOpening(sender As Object, e As EventArgs)
        Dim menu = DirectCast(sender, ToolStripMenuItem)
        ' Signatures are rebuilt each time the menu opens, so saved or deleted signatures show up
        ' at once.
        menu.DropDownItems.Clear()
        menu.DropDownItems.AddRange(CreateSignatureMenuItems().ToArray())
    End Sub

    Private Sub DeleteSignature(signature As SavedSignature)
        If signature Is Nothing Then Return
        ' Localization.Pick receives both language texts. Button2, which is No, is the default, so
        ' pressing Enter does not delete.
        If MessageBox.Show(Me,
                           Localization.Pick("Are you sure you want to delete the signature """ & signature.Name & """?", "Weet u zeker dat u de handtekening """ & signature.Name & """ wilt verwijderen?"),
                           Localization.Pick("Delete Signature", "Handtekening verwijderen"),
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' Deletion is reached only after Yes.
        SignatureStore.Delete(signature)
    End Sub

#End Region

End Class
