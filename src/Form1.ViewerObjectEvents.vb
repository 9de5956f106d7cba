' Turns the continuous viewer's events about images, texts, rectangles/ellipses, lines and free
' arrows into changes on the form: selection fields, context menus, confirmation prompts, and undo
' commands pushed onto undoRedoManager. Each command carries a callback that redraws the affected
' page through continuousViewer.RefreshEditorObjects. Handlers read editorManager, undoRedoManager
' and continuousViewer, and they exit or skip steps when these are Nothing. The selected* fields
' are the shared state: selection handlers set one field and clear others, and menu items and the
' delete and rotate routines act on those fields later. A second part picks an OCR language,
' detects pages that already carry enough text, and stamps recognized text into a copy of the PDF
' with iTextSharp before swapping that copy in as the current document.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.exceptions
Imports iTextSharp.text.io
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Net
Imports System.IO.Compression


Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ' ====================================================================
    ' ======================== EDITOR FIELDS  ============================
    ' ====================================================================

    Private Const OCR_EXISTING_TEXT_MIN_CHARS As Integer = 20

    ''' <summary>
    ''' Builds a fresh menu for each right-click. Both items act on selectedRectangle when clicked,
    ''' not on the argument, so they follow whatever is selected at click time.
    ''' </summary>
    Private Sub ContinuousViewer_RectangleContextMenuRequested(rectangle As RectangleObject, screenLocation As Point)
        If rectangle Is Nothing Then Exit Sub
        ' Set before the menu is shown so the click lambdas find this rectangle.
        selectedRectangle = rectangle

        Dim menu As New ContextMenuStrip()

        ' Properties...
        Dim propertiesItem As New ToolStripMenuItem(
            Localization.Pick("Properties...", "Eigenschappen...")
        )
        AddHandler propertiesItem.Click,
            Sub(sender, e)
                EditRectangleProperties(selectedRectangle)
            End Sub

        menu.Items.Add(propertiesItem)
        menu.Items.Add(New ToolStripSeparator())

        ' Delete...
        Dim deleteItem As New ToolStripMenuItem(Localization.Tr("Delete..."))
        AddHandler deleteItem.Click,
            Sub(sender, e)
                DeleteRectangle(selectedRectangle)
            End Sub

        menu.Items.Add(deleteItem)
        ' Each new menu hooks MainContextMenu_Closed, which runs when this menu closes whether or
        ' not an item was picked.
        AddHandler menu.Closed, AddressOf MainContextMenu_Closed

        menu.Show(screenLocation)
    End Sub

    ''' <summary>
    ''' Uses the same menu pattern as for rectangles, but the items are wired straight to
    ''' EditTextProperties and DeleteSelectedText as handlers. selectedText is set first so those
    ''' handlers have a target.
    ''' </summary>
    Private Sub ContinuousViewer_TextContextMenuRequested(textObject As TextObject, screenLocation As Point)
        If textObject Is Nothing Then
            Exit Sub
        End If

        selectedText = textObject

        Dim menu As New ContextMenuStrip()

        Dim editItem As New ToolStripMenuItem(Localization.Tr("Edit..."))
        AddHandler editItem.Click, AddressOf EditTextProperties

        Dim deleteItem As New ToolStripMenuItem(Localization.Tr("Delete..."))
        AddHandler deleteItem.Click, AddressOf DeleteSelectedText

        menu.Items.Add(editItem)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(deleteItem)
        AddHandler menu.Closed, AddressOf MainContextMenu_Closed

        menu.Show(screenLocation)
    End Sub

    Private Sub ContinuousViewer_ImageContextMenuRequested(imageObject As ImageObject, screenLocation As Point)
        If imageObject Is Nothing Then
            Exit Sub
        End If

        ' RotateSelectedImageClockwise and DeleteSelectedImage act on selectedImage, so it must be set
        ' before the menu is shown.
        selectedImage = imageObject

        Dim menu As New ContextMenuStrip()

        Dim rotateItem As New ToolStripMenuItem(Localization.Tr("Rotate 90° clockwise"))
        AddHandler rotateItem.Click, AddressOf RotateSelectedImageClockwise

        Dim deleteItem As New ToolStripMenuItem(Localization.Tr("Delete..."))
        AddHandler deleteItem.Click, AddressOf DeleteSelectedImage

        menu.Items.Add(rotateItem)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(deleteItem)
        AddHandler menu.Closed, AddressOf MainContextMenu_Closed

        menu.Show(screenLocation)
    End Sub

    ''' <summary>
    ''' Raised after an interactive resize. The old and new bounds come from the viewer, so the
    ''' command is built from them rather than from the object's current fields. The callback
    ''' captures pageIndex, so undo and redo redraw the page the image is on.
    ''' </summary>
    Private Sub ContinuousViewer_ImageResized(imageObject As ImageObject,
                                          oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single,
                                          newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        If imageObject IsNot Nothing AndAlso editorManager IsNot Nothing AndAlso undoRedoManager IsNot Nothing Then
            Dim pageIndex = imageObject.PageIndex

            ' Create and execute resize command using current object values
            Dim resizeCommand As New ResizeImageCommand(
                editorManager, imageObject.Id, pageIndex,
                oldX, oldY, oldWidth, oldHeight,
                newX, newY, newWidth, newHeight,
                Sub()
                    ' After undo/redo, refresh the page display
                    If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                End Sub)

            ' After the command is pushed, the document is flagged modified so the change counts
            ' as unsaved.
            undoRedoManager.Push(resizeCommand)

            If editorManager.Document IsNot Nothing Then
                editorManager.Document.IsModified = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Makes the image the selection among notes, lines, arrows, rectangles and text. It also moves
    ''' currentPageIndex to the image's page before the properties panel is rebuilt.
    ''' </summary>
    Private Sub ContinuousViewer_ImageSelected(imageObject As ImageObject)
        If imageObject IsNot Nothing Then
            ' Clear other selected objects
            selectedImage = imageObject
            selectedNote = Nothing
            selectedLine = Nothing
            selectedFreeArrow = Nothing
            selectedRectangle = Nothing
            selectedText = Nothing

            currentPageIndex = imageObject.PageIndex

            UpdatePropertiesPanel()
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default button, so pressing Enter does not delete. The
    ''' object is removed first; the delete command is built afterwards from the ImageObject
    ''' reference still held here, so it has the full object to restore on undo.
    ''' </summary>
    Private Sub DeleteImage(imageObject As ImageObject)
        If imageObject IsNot Nothing AndAlso editorManager IsNot Nothing Then
            Dim result = MessageBox.Show(Localization.Tr("Are you sure you want to delete this image?"),
                                     Localization.Tr("Delete image"),
                                     MessageBoxButtons.YesNo,
                                     MessageBoxIcon.Question,
                                     MessageBoxDefaultButton.Button2)

            If result = DialogResult.Yes Then

                Dim pageIndex = imageObject.PageIndex
                Dim deletedObjectId = imageObject.Id
                editorManager.RemoveObject(deletedObjectId)
                selectedImage = Nothing

                ' Redraws immediately so the image disappears before the command is recorded.
                If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

                If undoRedoManager IsNot Nothing Then
                    Dim command As New DeleteImageCommand(editorManager, imageObject, Sub()
                                                                                          ' After undo, refresh the page display
                                                                                          If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                      End Sub)
                    undoRedoManager.Push(command)
                End If

                If editorManager.Document IsNot Nothing Then
                    editorManager.Document.IsModified = True
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the same pattern as ImageResized, but for position only. There is no tolerance check
    ''' here, so even a zero-distance drag produces a command.
    ''' </summary>
    Private Sub ContinuousViewer_ImageMoved(imageObject As ImageObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
        If imageObject IsNot Nothing AndAlso editorManager IsNot Nothing AndAlso undoRedoManager IsNot Nothing Then
            Dim pageIndex = imageObject.PageIndex

            ' Create and execute move command using current object values
            Dim moveCommand As New MoveImageCommand(
                editorManager, imageObject.Id, pageIndex,
                oldX, oldY, newX, newY,
                Sub()
                    ' After undo/redo, refresh the page display
                    If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                End Sub)

            undoRedoManager.Push(moveCommand)

            If editorManager.Document IsNot Nothing Then
                editorManager.Document.IsModified = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Opens the text editor on the current text. Cancel, or a result equal to the old text
    ''' (ordinal compare, Nothing treated as empty), leaves everything untouched, so no empty undo
    ''' step is recorded.
    ''' </summary>
    Private Sub ContinuousViewer_TextDoubleClicked(textObject As TextObject)
        If textObject Is Nothing Then Exit Sub

        Using dlg As New TextEditorForm()
            dlg.EditorText = textObject.Text

            Dim result = dlg.ShowDialog(Me)
            If result <> DialogResult.OK Then Exit Sub

            Dim oldText = If(textObject.Text, String.Empty)
            Dim newText = If(dlg.EditorText, String.Empty)

            If String.Equals(oldText, newText, StringComparison.Ordinal) Then
                Exit Sub
            End If

            ' The live object is updated directly; the command only receives the old and new
            ' strings to swap on undo and redo.
            textObject.Text = newText

            ' Record the change for undo if available
            If undoRedoManager IsNot Nothing AndAlso editorManager IsNot Nothing Then
                Dim pageIndex As Integer = textObject.PageIndex
                Dim objectId As Guid = textObject.Id
                Dim cmd As New EditTextCommand(editorManager, objectId, pageIndex, oldText, newText, Sub()
                                                                                                        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                                    End Sub)
                undoRedoManager.Push(cmd)
            End If
            If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then
                editorManager.Document.IsModified = True
            End If
            ' Redraws even when no undo manager exists, so the new text shows at once.
            continuousViewer.RefreshEditorObjects(textObject.PageIndex)

        End Using
    End Sub

    ''' <summary>
    ''' Builds the delete command while the object is still in editorManager, then removes it,
    ''' clears the viewer's selection and redraws the page. Only then is the command pushed.
    ''' </summary>
    Private Sub DeleteText(textObject As TextObject)
        If textObject Is Nothing OrElse editorManager Is Nothing Then
            Exit Sub
        End If

        Dim result = MessageBox.Show(
            Localization.Tr("Are you sure you want to delete this text?"),
            Localization.Tr("Delete text"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)

        If result <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim pageIndex As Integer = textObject.PageIndex
        Dim deleteCommand As DeleteTextCommand = Nothing
        If undoRedoManager IsNot Nothing Then
            deleteCommand = New DeleteTextCommand(editorManager, textObject, Sub()
                                                                                 If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                             End Sub)
        End If

        editorManager.RemoveObject(textObject.Id)
        selectedText = Nothing

        ' Clears the viewer's own highlight as well as selectedText, so the removed object is not
        ' left shown as selected.
        If continuousViewer IsNot Nothing Then continuousViewer.ClearSelection()

        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

        If deleteCommand IsNot Nothing Then
            undoRedoManager.Push(deleteCommand)
        End If

        UpdatePropertiesPanel()
    End Sub

    ''' <summary>
    ''' Records a resize only when at least one of the four bounds changed by 0.001 or more. For
    ''' example, a width going from 120 to 120.0005 with everything else equal creates no command.
    ''' </summary>
    Private Sub ContinuousViewer_TextResized(textObject As TextObject,
                                             oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single,
                                             newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        If textObject Is Nothing OrElse undoRedoManager Is Nothing OrElse editorManager Is Nothing Then Exit Sub

        ' Only create command if values actually changed
        If Math.Abs(oldX - newX) >= 0.001F OrElse
           Math.Abs(oldY - newY) >= 0.001F OrElse
           Math.Abs(oldWidth - newWidth) >= 0.001F OrElse
           Math.Abs(oldHeight - newHeight) >= 0.001F Then

            Dim pageIndex As Integer = textObject.PageIndex
            Dim objectId As Guid = textObject.Id
            Dim cmd As New ResizeTextCommand(editorManager, objectId, pageIndex,
                                         oldX, oldY, oldWidth, oldHeight,
                                         newX, newY, newWidth, newHeight,
                                         Sub()
                                             ' After undo/redo, refresh the page display
                                             If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                         End Sub)
            undoRedoManager.Push(cmd)

        End If

    End Sub

    ''' <summary>
    ''' Skips moves smaller than 0.001 on both axes. For example, X going from 50 to 50.0004 with Y
    ''' unchanged exits without a command.
    ''' </summary>
    Private Sub ContinuousViewer_TextMoved(textObject As TextObject,
                                           oldX As Single, oldY As Single,
                                           newX As Single, newY As Single)
        If textObject Is Nothing OrElse undoRedoManager Is Nothing OrElse editorManager Is Nothing Then Exit Sub

        ' Only create command if position actually changed
        If Math.Abs(oldX - newX) < 0.001F AndAlso
           Math.Abs(oldY - newY) < 0.001F Then Exit Sub

        Dim pageIndex As Integer = textObject.PageIndex
        Dim objectId As Guid = textObject.Id
        Dim cmd As New MoveTextCommand(editorManager, objectId, pageIndex,
                                       oldX, oldY, newX, newY,
                                       Sub()
                                           ' After undo/redo, refresh the page display
                                           If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                       End Sub)
        undoRedoManager.Push(cmd)

    End Sub

    ''' <summary>
    ''' Unlike the text handlers, this one flags the document modified and redraws the page itself,
    ''' and it does so even when undoRedoManager is Nothing. Changes of 0.001 or less on all four
    ''' values count as no change.
    ''' </summary>
    Private Sub ContinuousViewer_RectangleChanged(rectangle As RectangleObject,
                                                  oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single,
                                                  newX As Single, newY As Single, newWidth As Single, newHeight As Single)

        If rectangle Is Nothing OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Exit Sub
        End If

        ' Nur Command verwenden, wenn sich wirklich etwas geändert hat
        If Math.Abs(oldX - newX) <= 0.001F AndAlso
        Math.Abs(oldY - newY) <= 0.001F AndAlso
        Math.Abs(oldWidth - newWidth) <= 0.001F AndAlso
        Math.Abs(oldHeight - newHeight) <= 0.001F Then
            Exit Sub
        End If

        ' Captured once so the callback and the immediate redraw use the same page.
        Dim pageIndex As Integer = rectangle.PageIndex

        ' Erst Command erzeugen und pushen, solange objectId noch gültig ist
        If undoRedoManager IsNot Nothing Then

            Dim cmd As New EditRectangleCommand(editorManager,
                                                rectangle.Id,
                                                pageIndex,
                                                oldX, oldY, oldWidth, oldHeight,
                                                newX, newY, newWidth, newHeight,
                                                Sub()
                                                    ' Nach Undo/Redo Anzeige aktualisieren:
                                                    If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                End Sub)

            undoRedoManager.Push(cmd)
        End If
        editorManager.Document.IsModified = True

        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

    End Sub

    ''' <summary>
    ''' Makes the rectangle the selection and clears line, arrow, note and text. The argument may be
    ''' Nothing, which simply clears those fields.
    ''' </summary>
    Private Sub ContinuousViewer_RectangleSelected(rectangle As RectangleObject)
        selectedRectangle = rectangle
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedNote = Nothing
        selectedText = Nothing
        UpdatePropertiesPanel()
    End Sub

    ''' <summary>
    ''' Normalizes the drag so a drag in any direction gives a positive box. For example, start
    ''' (50,80) and end (10,20) yield X=10, Y=20, Width=40, Height=60.
    ''' </summary>
    Private Sub ContinuousViewer_RectangleDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Exit Sub
        End If

        Dim rect As New RectangleObject()
        rect.PageIndex = pageIndex
        rect.X = Math.Min(startPoint.X, endPoint.X)
        rect.Y = Math.Min(startPoint.Y, endPoint.Y)
        rect.Width = Math.Abs(endPoint.X - startPoint.X)
        rect.Height = Math.Abs(endPoint.Y - startPoint.Y)

        ' Apply current settings
        rect.LineWidth = currentRectangleWidth
        ' The style comes from the current tool settings, so a new shape looks like the last one
        ' configured.
        rect.LineColor = currentRectangleColor
        rect.FillColor = currentRectangleFillColor
        rect.FillEnabled = currentRectangleFillEnabled
        rect.FillOpacity = currentRectangleFillOpacity
        rect.IsEllipse = currentShapeIsEllipse

        ' The object is added before the command is created, and the command gets the same
        ' instance for undo to remove and redo to re-add.
        editorManager.AddObject(rect)

        ' Add to undo stack after adding to editorManager
        If undoRedoManager IsNot Nothing Then
            Dim cmd As New AddRectangleCommand(editorManager, rect,
        Sub()
            ' After undo/redo, refresh the page display
            If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
        End Sub)
            undoRedoManager.Push(cmd)
        End If

        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
    End Sub

    ''' <summary>
    ''' Copies the shape's style into a CircleStyle (colors as ARGB integers) and lets
    ''' CircleStyleForm edit it. Nothing changes unless the dialog returns OK.
    ''' </summary>
    Private Sub EditRectangleProperties(rectangle As RectangleObject)
        If rectangle Is Nothing OrElse Not EnsureCanEdit("Adding notes, text, shapes and images") Then
            Exit Sub
        End If

        Dim style As New CircleStyle()
        style.LineColor = rectangle.LineColor.ToArgb()
        style.LineWidth = rectangle.LineWidth
        style.FillEnabled = rectangle.FillEnabled
        style.FillColor = rectangle.FillColor.ToArgb()
        style.FillOpacity = rectangle.FillOpacity

        ' The title depends on IsEllipse; Localization.Pick receives both the English and the
        ' Dutch text.
        Dim formTitle As String = If(rectangle.IsEllipse,
                                         Localization.Pick("Ellipse / Circle Properties", "Eigenschappen ellips / cirkel"),
                                         Localization.Pick("Rectangle Properties", "Eigenschappen rechthoek"))

        Using dlg As New CircleStyleForm(style, Me.Font, formTitle)
            Dim result = dlg.ShowDialog(Me)
            If result <> DialogResult.OK Then Exit Sub
            dlg.ApplyTo(style)
        End Using

        ' Re-select the rectangle before the style change is applied
        selectedRectangle = rectangle

        ' ChangeSelectedRectangleStyle works on selectedRectangle, which is why that field is
        ' reassigned just before this call.
        ChangeSelectedRectangleStyle(style.LineColorValue,
                                 style.LineWidth,
                                 style.FillColorValue,
                                 style.FillEnabled,
                                 style.FillOpacity)

        ' Update the properties panel to reflect the new state
        UpdatePropertiesPanel()

    End Sub

    ''' <summary>
    ''' The prompt wording follows IsEllipse. The rest uses the same order as DeleteText: the
    ''' command is built before RemoveObject, the page is redrawn, and then the command is pushed.
    ''' </summary>
    Private Sub DeleteRectangle(rectangle As RectangleObject)
        If rectangle Is Nothing OrElse editorManager Is Nothing Then
            Exit Sub
        End If

        Dim result = MessageBox.Show(
            If(rectangle.IsEllipse,
                   Localization.Pick("Are you sure you want to delete this ellipse / circle?", "Weet u zeker dat u deze ellips / cirkel wilt verwijderen?"),
                   Localization.Tr("Are you sure you want to delete this rectangle?")),
            If(rectangle.IsEllipse,
                   Localization.Pick("Delete ellipse", "Ellips verwijderen"),
                   Localization.Tr("Delete rectangle")),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)

        If result <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim pageIndex As Integer = rectangle.PageIndex
        Dim deleteCommand As DeleteRectangleCommand = Nothing
        If undoRedoManager IsNot Nothing Then
            deleteCommand = New DeleteRectangleCommand(editorManager, rectangle, Sub()
                                                                                     If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                 End Sub)
        End If
        editorManager.RemoveObject(rectangle.Id)
        selectedRectangle = Nothing
        ' Redraws before pushing, so the shape is gone from view whether or not undo is available.
        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

        If deleteCommand IsNot Nothing Then
            undoRedoManager.Push(deleteCommand)
        End If

        UpdatePropertiesPanel()
    End Sub

    ''' <summary>
    ''' Rotates the image a quarter turn clockwise about its center and swaps width and height. For
    ''' example, X=100, Y=200, W=300, H=100 gives center (250,250), a new size of 100x300 and a new
    ''' position of (200,100).
    ''' </summary>
    Private Sub RotateSelectedImageClockwise()
        If selectedImage Is Nothing OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Exit Sub
        End If

        ' Old values are captured before the live object changes, so the command can restore them.
        Dim pageIndex As Integer = selectedImage.PageIndex
        Dim imageId As Guid = selectedImage.Id
        Dim oldX As Single = selectedImage.X
        Dim oldY As Single = selectedImage.Y
        Dim oldWidth As Single = selectedImage.Width
        Dim oldHeight As Single = selectedImage.Height
        Dim oldRotation As Integer = selectedImage.Rotation

        ' Rotate around the current center, and keep the same size by swapping
        Dim centerX As Single = oldX + oldWidth / 2.0F
        Dim centerY As Single = oldY + oldHeight / 2.0F

        Dim newWidth As Single = oldHeight
        Dim newHeight As Single = oldWidth

        Dim newX As Single = centerX - newWidth / 2.0F
        Dim newY As Single = centerY - newHeight / 2.0F

        ' Clamp position inside the PDF page if possible
        If pdfRenderer IsNot Nothing AndAlso pdfRenderer.IsOpen Then
            Dim size As SizeF = pdfRenderer.GetPageSize(pageIndex)
            ' Clamping keeps the box on the page. On a page 612 wide, a 100-wide image may sit at
            ' X from 0 to 512. If the image is wider than the page, the upper bound becomes 0 and
            ' X is pinned to 0.
            newX = Math.Max(0.0F, Math.Min(newX, Math.Max(0.0F, size.Width - newWidth)))
            newY = Math.Max(0.0F, Math.Min(newY, Math.Max(0.0F, size.Height - newHeight)))
        End If

        ' Keeps the angle in the range 0 to 270: 270 + 90 = 360, and 360 Mod 360 = 0.
        Dim newRotation As Integer = (oldRotation + 90) Mod 360

        ' Apply new values on the live object
        selectedImage.X = newX
        selectedImage.Y = newY
        selectedImage.Width = newWidth
        selectedImage.Height = newHeight
        selectedImage.Rotation = newRotation

        editorManager.Document.IsModified = True

        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

        If undoRedoManager IsNot Nothing Then
            ' The command is built after the live object has changed, so it is handed both the old
            ' and the new state explicitly.
            Dim rotateCommand As New RotateImageCommand(editorManager, imageId, pageIndex, oldX, oldY, oldWidth, oldHeight, oldRotation, newX, newY, newWidth, newHeight, newRotation, Sub()
                                                                                                                                                                                  If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                                                                                                              End Sub)
            undoRedoManager.Push(rotateCommand)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same confirm-then-delete order as DeleteLine: the command is built before removal
    ''' and pushed after the redraw.
    ''' </summary>
    Private Sub DeleteFreeArrow(arrow As FreeArrowObject)

        If arrow Is Nothing OrElse editorManager Is Nothing Then
            Exit Sub
        End If

        Dim result = MessageBox.Show(
            Localization.Tr("Are you sure you want to delete this arrow?"),
            Localization.Tr("Delete arrow"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)

        If result <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim pageIndex As Integer = arrow.PageIndex
        Dim deleteCommand As DeleteFreeArrowCommand = Nothing
        If undoRedoManager IsNot Nothing Then
            deleteCommand = New DeleteFreeArrowCommand(editorManager, arrow, Sub()
                                                                                 If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                             End Sub)
        End If

        editorManager.RemoveObject(arrow.Id)
        selectedFreeArrow = Nothing

        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

        If deleteCommand IsNot Nothing Then
            undoRedoManager.Push(deleteCommand)
        End If

    End Sub

    ''' <summary>
    ''' The arrow becomes the selection; line, note, rectangle and text are cleared.
    ''' </summary>
    Private Sub ContinuousViewer_FreeArrowSelected(arrow As FreeArrowObject)

        selectedFreeArrow = arrow
        selectedLine = Nothing
        selectedNote = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        UpdatePropertiesPanel()

    End Sub

    ''' <summary>
    ''' Records an endpoint edit only when one of the four coordinates moved by more than 0.001.
    ''' Nothing is recorded when undoRedoManager is Nothing, and this handler neither redraws nor
    ''' flags the document.
    ''' </summary>
    Private Sub ContinuousViewer_FreeArrowChanged(arrow As FreeArrowObject,
                                               oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single,
                                               newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)

        If arrow Is Nothing OrElse editorManager Is Nothing OrElse undoRedoManager Is Nothing Then
            Exit Sub
        End If

        ' Nur Command verwenden, wenn sich wirklich etwas geändert hat
        If Math.Abs(oldStartX - newStartX) <= 0.001F AndAlso
       Math.Abs(oldStartY - newStartY) <= 0.001F AndAlso
       Math.Abs(oldEndX - newEndX) <= 0.001F AndAlso
       Math.Abs(oldEndY - newEndY) <= 0.001F Then
            Exit Sub
        End If

        Dim pageIndex As Integer = arrow.PageIndex
        Dim objectId As Guid = arrow.Id

        ' Command erzeugen und pushen. Nach Undo/Redo einfach nur die
        ' Objekte neu zeichnen (wie bei den Rechtecken).
        Dim cmd As New EditFreeArrowCommand(editorManager,
                                        objectId,
                                        pageIndex,
                                        oldStartX, oldStartY, oldEndX, oldEndY,
                                        newStartX, newStartY, newEndX, newEndY,
                                        Sub()
                                            ' Nach Undo/Redo nur Anzeige aktualisieren
                                            If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                        End Sub)

        undoRedoManager.Push(cmd)

    End Sub

    ''' <summary>
    ''' Unlike rectangles, the endpoints are stored exactly as drawn, so the arrow keeps its
    ''' direction from start to end. The head settings, including the optional start head, come from
    ''' the current tool values.
    ''' </summary>
    Private Sub ContinuousViewer_FreeArrowDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Exit Sub
        End If

        Dim arrow As New FreeArrowObject()
        arrow.PageIndex = pageIndex
        arrow.StartX = startPoint.X
        arrow.StartY = startPoint.Y
        arrow.EndX = endPoint.X
        arrow.EndY = endPoint.Y

        ' Apply current settings
        arrow.LineWidth = currentFreeArrowWidth
        arrow.LineColor = currentFreeArrowColor
        arrow.HeadLength = currentFreeArrowHeadLength
        arrow.HeadWidth = currentFreeArrowHeadWidth
        arrow.HeadStyle = currentFreeArrowHeadStyle
        arrow.HasStartHead = currentFreeArrowHasStartHead
        arrow.StartHeadStyle = currentFreeArrowStartHeadStyle

        editorManager.AddObject(arrow)

        ' Add to undo stack after adding to editorManager
        If undoRedoManager IsNot Nothing Then
            Dim cmd As New AddFreeArrowCommand(editorManager, arrow,
            Sub()
                ' After undo/redo, refresh the page display
                If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
            End Sub)
            undoRedoManager.Push(cmd)
        End If

        ' Refresh this page so the newly added arrow appears
        '  immediately without waiting for the next PDF re-render.
        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

    End Sub

    ''' <summary>
    ''' The line becomes the selection; arrow, note, rectangle and text are cleared.
    ''' </summary>
    Private Sub ContinuousViewer_LineSelected(line As LineObject)

        selectedLine = line
        selectedFreeArrow = Nothing
        selectedNote = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        UpdatePropertiesPanel()

    End Sub

    ''' <summary>
    ''' This is the only selection handler here that also clears selectedInk.
    ''' </summary>
    Private Sub ContinuousViewer_SelectionCleared()

        ' User clicked on empty space - deselect everything
        selectedInk = Nothing
        selectedImage = Nothing
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        UpdatePropertiesPanel()

    End Sub

    ''' <summary>
    ''' Unlike the rectangle, line and arrow handlers, this one also clears selectedImage.
    ''' </summary>
    Private Sub ContinuousViewer_TextSelected(textObject As TextObject)

        selectedText = textObject
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedImage = Nothing
        UpdatePropertiesPanel()

    End Sub

    ''' <summary>
    ''' Uses the same tolerance and command pattern as FreeArrowChanged, with EditLineCommand in its
    ''' place.
    ''' </summary>
    Private Sub ContinuousViewer_LineChanged(line As LineObject,
                                          oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single,
                                          newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)
        If line Is Nothing OrElse editorManager Is Nothing OrElse undoRedoManager Is Nothing Then
            Exit Sub
        End If

        ' Only create command if values actually changed
        If Math.Abs(oldStartX - newStartX) <= 0.001F AndAlso
          Math.Abs(oldStartY - newStartY) <= 0.001F AndAlso
          Math.Abs(oldEndX - newEndX) <= 0.001F AndAlso
          Math.Abs(oldEndY - newEndY) <= 0.001F Then
            Exit Sub
        End If

        ' Command bauen und pushen. Nach Undo/Redo keine Objekte neu erzeugen,
        ' sondern einfach nur neu zeichnen.
        Dim pageIndex As Integer = line.PageIndex
        Dim objectId As Guid = line.Id

        Dim cmd As New EditLineCommand(editorManager,
                                   objectId,
                                   pageIndex,
                                   oldStartX, oldStartY, oldEndX, oldEndY,
                                   newStartX, newStartY, newEndX, newEndY,
                                   Sub()
                                       ' Nach Undo/Redo einfach nur Anzeige aktualisieren
                                       If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                   End Sub)

        undoRedoManager.Push(cmd)

    End Sub

    ''' <summary>
    ''' The line keeps its endpoints as drawn and takes its width and color from the current line
    ''' settings.
    ''' </summary>
    Private Sub ContinuousViewer_LineDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Exit Sub
        End If

        Dim lineObj As New LineObject()
        lineObj.PageIndex = pageIndex
        lineObj.StartX = startPoint.X
        lineObj.StartY = startPoint.Y
        lineObj.EndX = endPoint.X
        lineObj.EndY = endPoint.Y
        lineObj.LineWidth = currentLineWidth
        lineObj.LineColor = currentLineColor

        editorManager.AddObject(lineObj)

        ' Add to undo stack after adding to editorManager
        If undoRedoManager IsNot Nothing Then
            Dim cmd As New AddLineCommand(editorManager, lineObj,
            Sub()
                ' After undo/redo, refresh the page display
                If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
            End Sub)
            undoRedoManager.Push(cmd)
        End If

        ' Simply refresh this page so the newly added line appears
        '  immediately without waiting for the next PDF re-render.
        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

    End Sub

    ''' <summary>
    ''' Confirms first, then builds the command while the line still exists, removes it, redraws the
    ''' page and pushes the command.
    ''' </summary>
    Private Sub DeleteLine(line As LineObject)
        If line Is Nothing OrElse editorManager Is Nothing Then
            Exit Sub
        End If

        Dim result = MessageBox.Show(
            Localization.Tr("Are you sure you want to delete this line?"),
            Localization.Tr("Delete line"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)

        If result <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim pageIndex As Integer = line.PageIndex
        Dim deleteCommand As DeleteLineCommand = Nothing
        If undoRedoManager IsNot Nothing Then
            deleteCommand = New DeleteLineCommand(editorManager, line, Sub()
                                                                           If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                       End Sub)
        End If

        editorManager.RemoveObject(line.Id)
        selectedLine = Nothing

        If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)

        If deleteCommand IsNot Nothing Then
            undoRedoManager.Push(deleteCommand)
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the saved OCR language, otherwise of the language
    ''' matching the user's profile languages.  Falls back to 0 if no match is found.
    ''' </summary>
    Private Shared Function GetDefaultOcrLanguageIndex(languages As List(Of Windows.Globalization.Language)) As Integer
        ' The saved setting wins. Tags compare case-insensitively, so a stored "en-us" matches
        ' "en-US". If nothing matches, the language of the user-profile OCR engine is tried next.
        Dim savedTag = AppSettings.GetString("OcrLanguage", "")
        If savedTag <> "" Then
            For i As Integer = 0 To languages.Count - 1
                If String.Equals(languages(i).LanguageTag, savedTag, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            Next
        End If

        ' Any failure while creating the profile engine is swallowed, so the method still returns
        ' an index.
        Try
            Dim userEngine = Windows.Media.Ocr.OcrEngine.TryCreateFromUserProfileLanguages()
            If userEngine IsNot Nothing Then
                Dim userTag = userEngine.RecognizerLanguage.LanguageTag
                For i As Integer = 0 To languages.Count - 1
                    If String.Equals(languages(i).LanguageTag, userTag, StringComparison.OrdinalIgnoreCase) Then
                        Return i
                    End If
                Next
            End If
        Catch
        End Try

        ' With no match, the first entry of the list is chosen.
        Return 0
    End Function

    ''' <summary>
    ''' Counts characters whose text is not empty or whitespace and returns True as soon as
    ''' OCR_EXISTING_TEXT_MIN_CHARS (20) have been found. For example, a page with 19 visible
    ''' characters and any amount of whitespace returns False. Any exception while reading the
    ''' characters also yields False.
    ''' </summary>
    Private Shared Function PageHasRealText(pdfium As PdfiumRenderer, pageIndex As Integer) As Boolean
        Try
            Dim chars = pdfium.GetPageCharacters(pageIndex)
            Dim realCount = 0
            For Each ch In chars
                If Not String.IsNullOrWhiteSpace(ch.Text) Then
                    realCount += 1
                    If realCount >= OCR_EXISTING_TEXT_MIN_CHARS Then Return True
                End If
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' results maps zero-based page indexes to recognized line boxes. The flow is: snapshot the
    ''' current document, stamp the text into it with iTextSharp into a session temp file, swap that
    ''' file in as the current PDF showing pageToShow, then drop the undo history. The Finally block
    ''' closes anything still open and deletes both temp files, also on success, so the swap must be
    ''' finished with the temp file by the time it returns.
    ''' </summary>
    Private Sub ApplyOcrTextLayer(results As Dictionary(Of Integer, List(Of OcrLineBox)), pageToShow As Integer)
        Dim editCopyPath As String = Nothing
        ' A GUID in the file name keeps repeated runs in the same session from colliding.
        Dim ocrTempPath = Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_ocr_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            editCopyPath = CreateEditableDocumentSnapshot()
            reader = New PdfReader(editCopyPath)
            ' FileShare.None keeps other handles off the output while iTextSharp writes it.
            Using ocrStream As New FileStream(ocrTempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, ocrStream)
                ' With RotateContents off, iTextSharp does not turn added content to match the
                ' page rotation, so WriteOcrTextLayer receives the crop box and the rotation and
                ' maps coordinates itself.
                stamper.RotateContents = False

                Dim textFont = CreateOcrFont()

                For Each kvp In results
                    ' Keys that fall outside the snapshot's page range are skipped rather than
                    ' raising an error.
                    Dim pageNumber = kvp.Key + 1  ' iTextSharp is 1-based
                    If pageNumber < 1 OrElse pageNumber > reader.NumberOfPages Then
                        Continue For
                    End If

                    Dim cropBox = reader.GetCropBox(pageNumber)
                    Dim rotation = reader.GetPageRotation(pageNumber)
                    ' Normalizes the angle to the range 0 to 359, because VB Mod keeps the sign of
                    ' the dividend. For example, -90 becomes (-90 + 360) Mod 360 = 270, and 450
                    ' becomes 90.
                    rotation = (rotation Mod 360 + 360) Mod 360

                    ' Over content is drawn on top of the existing page content.
                    Dim cb = stamper.GetOverContent(pageNumber)
                    WriteOcrTextLayer(cb, textFont, kvp.Value, cropBox, rotation)

                Next

                ' The stamper is closed inside the Using so the output is complete before the
                ' stream is disposed. Setting it to Nothing stops the Finally block from closing
                ' it a second time.
                stamper.Close()
                stamper = Nothing
            End Using

            ' The reader is closed before the swap, which releases the snapshot file so Finally
            ' can delete it.
            reader.Close()
            reader = Nothing

            ReplaceCurrentPdfAfterPageChange(ocrTempPath, pageToShow)

            ' The undo history is discarded once the document has been replaced.
            If undoRedoManager IsNot Nothing Then
                undoRedoManager.Clear()
            End If
            UpdateFormTitle()

        Finally
            If stamper IsNot Nothing Then
                Try
                    stamper.Close()
                Catch
                End Try
            End If

            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If

            ' Cleanup errors are ignored so they cannot hide an exception from the Try block.
            If File.Exists(ocrTempPath) Then
                Try
                    File.Delete(ocrTempPath)
                Catch
                End Try
            End If

            If Not String.IsNullOrWhiteSpace(editCopyPath) AndAlso File.Exists(editCopyPath) Then
                Try
                    File.Delete(editCopyPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Prefers an embedded TrueType font with Identity-H encoding, so text outside CP1252 can be
    ''' written; Arial is tried before Segoe UI. If neither file exists or loading fails, the method
    ''' falls back to the built-in Helvetica with CP1252, which is not embedded.
    ''' </summary>
    Private Shared Function CreateOcrFont() As BaseFont
        Try
            Dim fontsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim candidates As String() = {"arial.ttf", "segoeui.ttf"}
            For Each fileName In candidates
                Dim fullPath = Path.Combine(fontsDir, fileName)
                If File.Exists(fullPath) Then
                    Return BaseFont.CreateFont(fullPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
                End If
            Next
        Catch
        End Try
        Return BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
    End Function

End Class
