' Completes pointer gestures on a PDF page control and provides the helpers those gestures rely
' on. On mouse-up, each tool handler gets the release first; then whichever object resize, move or
' shape-drawing gesture is active is closed. Closing a gesture clears its state, releases capture,
' resets the cursor and raises a change event with before-and-after geometry only when a value
' moved by more than 0.001. Start values come from fields recorded when the gesture began, and end
' values are read from the object itself at release. Double-click opens a text or note for editing
' unless a tool is active or another annotation is hit. The remaining methods draw text resize
' handles, compute edge and segment geometry for hit testing, show a note menu and release the
' cached page image.
Imports System.Runtime.InteropServices

Partial Public Class PdfPageView
    Inherits Control

#Region "Mouse Events"

    ' Handle mouse up - end page dragging.
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Fix mouse coordinates if captured by another control
        e = FixMouseCoordinates(e)

        ' The base call raises the public MouseUp event to outside subscribers before any tool or
        ' drag logic below runs, so they always see the release even when a handler consumes it.
        MyBase.OnMouseUp(e)

        ' Check tool-based interactions FIRST so toolbar buttons work even when an object is selected.
        ' The remaining object drag/resize finalizers sit AFTER these.
        If HandleMiddlePanUp(e) Then Return
        If HandleRedactMouseUp(e) Then Return
        If HandleInkMouseUp(e) Then Return
        If HandleTextSelectMouseUp(e) Then Return
        If HandleMeasureMouseUp(e) Then Return
        If HandleDimensionMouseUp(e) Then Return
        If HandleStickyMouseUp(e) Then Return
        If HandleStampMouseUp(e) Then Return

        ' Check for image resize end
        If _resizingImage IsNot Nothing AndAlso _activeImageDragHandle <> ImageDragHandle.None Then
            ' Both sides of the comparison are copied into locals before the state is cleared: the
            ' start values come from fields set when the resize began, and the end values are the
            ' image's current geometry at release.
            Dim img = _resizingImage
            Dim resizeStartX = _imageResizeStartX
            Dim resizeStartY = _imageResizeStartY
            Dim resizeStartW = _imageResizeStartWidth
            Dim resizeStartH = _imageResizeStartHeight
            Dim resizeEndX = img.X
            Dim resizeEndY = img.Y
            Dim resizeEndW = img.Width
            Dim resizeEndH = img.Height
            ' Gesture state is reset before the event is raised, so listeners see the control
            ' idle, and an exception thrown by a listener cannot leave the resize stuck on.
            _resizingImage = Nothing
            _activeImageDragHandle = ImageDragHandle.None
            Capture = False
            Cursor = Cursors.Default
            ' Fire ImageResized event if size or position changed
            If Math.Abs(resizeStartX - resizeEndX) > 0.001F OrElse
               Math.Abs(resizeStartY - resizeEndY) > 0.001F OrElse
               Math.Abs(resizeStartW - resizeEndW) > 0.001F OrElse
               Math.Abs(resizeStartH - resizeEndH) > 0.001F Then
                ' The 0.001 tolerance ignores float noise. A release that leaves X at 100.0005
                ' after starting at 100 raises nothing, while a real change in any one of the four
                ' values, even width alone, raises the event with both old and new values.
                RaiseEvent ImageResized(img, resizeStartX, resizeStartY, resizeStartW, resizeStartH, resizeEndX, resizeEndY, resizeEndW, resizeEndH)
            End If
            Invalidate()
            Return
        End If

        ' Check for image dragging end
        If _draggingImage IsNot Nothing Then
            Dim img = _draggingImage
            ' _draggingImage can be set while _isDraggingImage is False, as after a plain click on
            ' the image. In that case only the state is reset and ImageMoved is not raised, even
            ' if the coordinates differ.
            Dim wasDragging = _isDraggingImage
            Dim startX = _imageDragStartX
            Dim startY = _imageDragStartY
            Dim endX = img.X
            Dim endY = img.Y
            _draggingImage = Nothing
            _isDraggingImage = False
            Capture = False
            Cursor = Cursors.Default
            ' Fire ImageMoved event if position changed
            If wasDragging AndAlso (Math.Abs(startX - endX) > 0.001F OrElse Math.Abs(startY - endY) > 0.001F) Then
                RaiseEvent ImageMoved(img, startX, startY, endX, endY)
            End If
            Invalidate()
            Return
        End If

        ' Check for text resize end
        If _activeTextDragHandle <> TextDragHandle.None AndAlso _resizingText IsNot Nothing Then
            ' Follows the same snapshot, reset, then compare order as the image resize, and needs
            ' both a live handle and a target object before it finishes the gesture.
            Dim txt = _resizingText
            Dim resizeStartX = _textResizeStartX
            Dim resizeStartY = _textResizeStartY
            Dim resizeStartW = _textResizeStartWidth
            Dim resizeStartH = _textResizeStartHeight
            Dim resizeEndX = txt.X
            Dim resizeEndY = txt.Y
            Dim resizeEndW = txt.Width
            Dim resizeEndH = txt.Height
            _activeTextDragHandle = TextDragHandle.None
            _resizingText = Nothing
            Capture = False
            Cursor = Cursors.Default
            ' Fire TextResized event if size or position changed
            If Math.Abs(resizeStartX - resizeEndX) > 0.001F OrElse
               Math.Abs(resizeStartY - resizeEndY) > 0.001F OrElse
               Math.Abs(resizeStartW - resizeEndW) > 0.001F OrElse
               Math.Abs(resizeStartH - resizeEndH) > 0.001F Then
                RaiseEvent TextResized(txt, resizeStartX, resizeStartY, resizeStartW, resizeStartH, resizeEndX, resizeEndY, resizeEndW, resizeEndH)
            End If
            Invalidate()
            Return
        End If

        ' Check for text dragging end
        If _draggingText IsNot Nothing Then
            Dim txt = _draggingText
            ' As with images, TextMoved depends on the dragging flag as well as the position
            ' check, so selecting a text without moving it only clears the drag state.
            Dim wasDragging = _isDraggingText
            Dim startX = _textDragStartX
            Dim startY = _textDragStartY
            Dim endX = txt.X
            Dim endY = txt.Y
            _draggingText = Nothing
            _isDraggingText = False
            Capture = False
            Cursor = Cursors.Default
            ' Fire TextMoved event if position changed
            If wasDragging AndAlso (Math.Abs(startX - endX) > 0.001F OrElse Math.Abs(startY - endY) > 0.001F) Then
                RaiseEvent TextMoved(txt, startX, startY, endX, endY)
            End If
            Invalidate()
            Return
        End If

        ' Check for rectangle resize end
        If _activeRectangleDragHandle <> RectangleDragHandle.None AndAlso _resizingRectangle IsNot Nothing Then
            ' Both an active handle and a resizing rectangle are required; if only one is set,
            ' this branch is skipped and the move check below may handle the release instead.
            Dim rect = _resizingRectangle
            Dim resizeStartX = _rectangleResizeStartX
            Dim resizeStartY = _rectangleResizeStartY
            Dim resizeStartW = _rectangleResizeStartWidth
            Dim resizeStartH = _rectangleResizeStartHeight
            Dim resizeEndX = rect.X
            Dim resizeEndY = rect.Y
            Dim resizeEndW = rect.Width
            Dim resizeEndH = rect.Height
            _activeRectangleDragHandle = RectangleDragHandle.None
            _resizingRectangle = Nothing
            Capture = False
            Cursor = Cursors.Default
            ' Fire RectangleChanged event if size or position changed
            If Math.Abs(resizeStartX - resizeEndX) > 0.001F OrElse
               Math.Abs(resizeStartY - resizeEndY) > 0.001F OrElse
               Math.Abs(resizeStartW - resizeEndW) > 0.001F OrElse
               Math.Abs(resizeStartH - resizeEndH) > 0.001F Then
                RaiseEvent RectangleChanged(rect, resizeStartX, resizeStartY, resizeStartW, resizeStartH, resizeEndX, resizeEndY, resizeEndW, resizeEndH)
            End If
            Invalidate()
            Return
        End If

        ' Check for rectangle move end
        If _movingRectangle IsNot Nothing Then
            Dim rect = _movingRectangle
            Dim moveStartX = _rectangleMoveStartX
            Dim moveStartY = _rectangleMoveStartY
            Dim moveEndX = rect.X
            Dim moveEndY = rect.Y
            _movingRectangle = Nothing
            Capture = False
            Cursor = Cursors.Default
            ' Fire RectangleChanged event if moved
            If Math.Abs(moveStartX - moveEndX) > 0.001F OrElse Math.Abs(moveStartY - moveEndY) > 0.001F Then
                ' A move reuses RectangleChanged and passes the current width and height as both
                ' old and new size, so listeners handle moves and resizes through one event
                ' signature.
                RaiseEvent RectangleChanged(rect, moveStartX, moveStartY, rect.Width, rect.Height, moveEndX, moveEndY, rect.Width, rect.Height)
            End If
            Invalidate()
            Return
        End If

        ' Check if finishing drawing a rectangle
        If _rectangleMode AndAlso e.Button = MouseButtons.Left Then
            ' When rectangle mode is on but no drawing is in progress, this If branch does nothing
            ' and the Else branch is skipped, so nothing else happens on this release.
            If _isDrawingRectangle Then
                ' End drawing and fire event
                _rectangleCurrentPdf = ConstrainShapePoint(ScreenToPdfPoint(e.Location))

                ' Calculate the rectangle bounds (normalize in case dragged in reverse direction)
                Dim rectWidth = Math.Abs(_rectangleCurrentPdf.X - _rectangleStartPdf.X)
                Dim rectHeight = Math.Abs(_rectangleCurrentPdf.Y - _rectangleStartPdf.Y)

                _isDrawingRectangle = False
                Capture = False
                ' The cursor returns to Cross rather than Default because rectangle mode stays
                ' active for the next shape.
                Cursor = Cursors.Cross

                ' Only fire event if the rectangle has some size
                If rectWidth > 1 AndAlso rectHeight > 1 Then
                    ' Both sides must exceed 1 in the units returned by ScreenToPdfPoint, so a 40
                    ' by 0.5 drag is dropped as a stray click. The event carries the raw start and
                    ' end points rather than normalized corners, so a reverse drag passes a start
                    ' point to the right of or below the end point.
                    RaiseEvent RectangleDrawCompleted(_pageIndex, _rectangleStartPdf, _rectangleCurrentPdf)
                End If
                Invalidate()
                Return
            End If
        ElseIf _panMode AndAlso e.Button = MouseButtons.Left Then
            If _isPanning Then
                _isPanning = False
                Capture = False
                Cursor = Cursors.Hand
                RaiseEvent PanEnded()
            End If
            ' In pan mode, any left release is consumed here even when no pan was in progress, so
            ' the object checks in the Else branch never run for it.
            Return
        Else
            ' Check for free arrow whole-arrow dragging end
            If _isDraggingWholeFreeArrow AndAlso _draggingFreeArrow IsNot Nothing Then
                ' A whole-arrow drag and an endpoint drag share _draggingFreeArrow, so the
                ' whole-arrow flag is tested first and decides which fields hold the start values.
                Dim arrow = _draggingFreeArrow
                Dim moveStartX1 = _wholeFreeArrowStartX1
                Dim moveStartY1 = _wholeFreeArrowStartY1
                Dim moveStartX2 = _wholeFreeArrowStartX2
                Dim moveStartY2 = _wholeFreeArrowStartY2
                Dim moveEndX1 = arrow.StartX
                Dim moveEndY1 = arrow.StartY
                Dim moveEndX2 = arrow.EndX
                Dim moveEndY2 = arrow.EndY
                _isDraggingWholeFreeArrow = False
                _draggingFreeArrow = Nothing
                Capture = False
                Cursor = Cursors.Default
                ' Fire FreeArrowChanged event if moved
                If Math.Abs(moveStartX1 - moveEndX1) > 0.001F OrElse
                   Math.Abs(moveStartY1 - moveEndY1) > 0.001F OrElse
                   Math.Abs(moveStartX2 - moveEndX2) > 0.001F OrElse
                   Math.Abs(moveStartY2 - moveEndY2) > 0.001F Then
                    RaiseEvent FreeArrowChanged(arrow, moveStartX1, moveStartY1, moveStartX2, moveStartY2, moveEndX1, moveEndY1, moveEndX2, moveEndY2)
                End If
                Invalidate()
                Return
            End If

            ' Check for free arrow endpoint drag end
            If _activeFreeArrowDragHandle <> FreeArrowDragHandle.None AndAlso _draggingFreeArrow IsNot Nothing Then
                ' Start values come from the endpoint-drag fields, not the whole-arrow fields, and
                ' the event is the same FreeArrowChanged with all four coordinates before and
                ' after.
                Dim arrow = _draggingFreeArrow
                Dim moveStartX1 = _freeArrowDragStartX1
                Dim moveStartY1 = _freeArrowDragStartY1
                Dim moveStartX2 = _freeArrowDragStartX2
                Dim moveStartY2 = _freeArrowDragStartY2
                Dim moveEndX1 = arrow.StartX
                Dim moveEndY1 = arrow.StartY
                Dim moveEndX2 = arrow.EndX
                Dim moveEndY2 = arrow.EndY
                _draggingFreeArrow = Nothing
                _activeFreeArrowDragHandle = FreeArrowDragHandle.None
                Capture = False
                Cursor = Cursors.Default
                ' Fire FreeArrowChanged event if moved
                If Math.Abs(moveStartX1 - moveEndX1) > 0.001F OrElse
                   Math.Abs(moveStartY1 - moveEndY1) > 0.001F OrElse
                   Math.Abs(moveStartX2 - moveEndX2) > 0.001F OrElse
                   Math.Abs(moveStartY2 - moveEndY2) > 0.001F Then
                    RaiseEvent FreeArrowChanged(arrow, moveStartX1, moveStartY1, moveStartX2, moveStartY2, moveEndX1, moveEndY1, moveEndX2, moveEndY2)
                End If
                Invalidate()
                Return
            End If

            ' Check if finishing drawing a line
            If _lineMode AndAlso e.Button = MouseButtons.Left Then
                If _isDrawingLine Then
                    ' End drawing and fire event
                    _lineCurrentPdf = ScreenToPdfPoint(e.Location)

                    ' Calculate line length to check if it has some size
                    Dim dx = _lineCurrentPdf.X - _lineStartPdf.X
                    Dim dy = _lineCurrentPdf.Y - _lineStartPdf.Y
                    Dim lineLength = Math.Sqrt(dx * dx + dy * dy)

                    _isDrawingLine = False
                    Capture = False
                    Cursor = Cursors.Cross

                    ' Only fire event if the line has some length (at least 1 point)
                    If lineLength > 1 Then
                        RaiseEvent LineDrawCompleted(_pageIndex, _lineStartPdf, _lineCurrentPdf)
                    End If
                    Invalidate()
                    Return
                End If
            ElseIf _freeArrowMode AndAlso e.Button = MouseButtons.Left Then
                ' Check if finishing drawing a free-arrow
                If _isDrawingFreeArrow Then
                    ' Mirrors line drawing: the same length threshold of 1 applies, and the cursor
                    ' stays Cross so the free-arrow tool remains ready.
                    _freeArrowCurrentPdf = ScreenToPdfPoint(e.Location)
                    Dim dx = _freeArrowCurrentPdf.X - _freeArrowStartPdf.X
                    Dim dy = _freeArrowCurrentPdf.Y - _freeArrowStartPdf.Y
                    Dim arrowLength = Math.Sqrt(dx * dx + dy * dy)
                    _isDrawingFreeArrow = False
                    Capture = False
                    Cursor = Cursors.Cross
                    If arrowLength > 1 Then
                        RaiseEvent FreeArrowDrawCompleted(_pageIndex, _freeArrowStartPdf, _freeArrowCurrentPdf)
                    End If
                    Invalidate()
                    Return
                End If
            Else
                ' Check for line endpoint drag end
                If _activeLineDragHandle <> LineDragHandle.None AndAlso _draggingLine IsNot Nothing Then
                    ' Lines share _draggingLine between endpoint and whole-line drags. Here the
                    ' handle check comes first, the reverse of the free-arrow order above, so a
                    ' set handle takes precedence over the whole-line flag.
                    Dim lineRef = _draggingLine
                    Dim moveStartX1 = _lineDragStartX1
                    Dim moveStartY1 = _lineDragStartY1
                    Dim moveStartX2 = _lineDragStartX2
                    Dim moveStartY2 = _lineDragStartY2
                    Dim moveEndX1 = lineRef.StartX
                    Dim moveEndY1 = lineRef.StartY
                    Dim moveEndX2 = lineRef.EndX
                    Dim moveEndY2 = lineRef.EndY
                    _draggingLine = Nothing
                    _activeLineDragHandle = LineDragHandle.None
                    Capture = False
                    Cursor = Cursors.Default
                    ' Fire LineChanged event if moved
                    If Math.Abs(moveStartX1 - moveEndX1) > 0.001F OrElse
                       Math.Abs(moveStartY1 - moveEndY1) > 0.001F OrElse
                       Math.Abs(moveStartX2 - moveEndX2) > 0.001F OrElse
                       Math.Abs(moveStartY2 - moveEndY2) > 0.001F Then
                        RaiseEvent LineChanged(lineRef, moveStartX1, moveStartY1, moveStartX2, moveStartY2, moveEndX1, moveEndY1, moveEndX2, moveEndY2)
                    End If
                    Invalidate()
                    Return
                End If

                ' Check for whole line dragging end
                If _isDraggingWholeLine AndAlso _draggingLine IsNot Nothing Then
                    ' Only reached when no endpoint handle is active. The start coordinates come
                    ' from the whole-line fields recorded when the drag began.
                    Dim lineRef = _draggingLine
                    Dim moveStartX1 = _wholeLineStartX1
                    Dim moveStartY1 = _wholeLineStartY1
                    Dim moveStartX2 = _wholeLineStartX2
                    Dim moveStartY2 = _wholeLineStartY2
                    Dim moveEndX1 = lineRef.StartX
                    Dim moveEndY1 = lineRef.StartY
                    Dim moveEndX2 = lineRef.EndX
                    Dim moveEndY2 = lineRef.EndY
                    _isDraggingWholeLine = False
                    _draggingLine = Nothing
                    Capture = False
                    Cursor = Cursors.Default
                    ' Fire LineChanged event if moved
                    If Math.Abs(moveStartX1 - moveEndX1) > 0.001F OrElse
                       Math.Abs(moveStartY1 - moveEndY1) > 0.001F OrElse
                       Math.Abs(moveStartX2 - moveEndX2) > 0.001F OrElse
                       Math.Abs(moveStartY2 - moveEndY2) > 0.001F Then
                        RaiseEvent LineChanged(lineRef, moveStartX1, moveStartY1, moveStartX2, moveStartY2, moveEndX1, moveEndY1, moveEndX2, moveEndY2)
                    End If
                    Invalidate()
                    Return
                End If

                ' Check for arrow target dragging end
                If _isDraggingArrowTarget AndAlso _draggingArrow IsNot Nothing Then
                    ' Only the arrow's end point is compared, against _dragStartArrowEndX and
                    ' _dragStartArrowEndY, which are read directly and not cleared. A real change
                    ' raises ArrowTargetMoved with old and new coordinates, then the general
                    ' ArrowChanged.
                    Dim arrow = _draggingArrow
                    Dim endX = arrow.EndX
                    Dim endY = arrow.EndY
                    _isDraggingArrowTarget = False
                    _draggingArrow = Nothing
                    Capture = False
                    Cursor = Cursors.Default
                    If Math.Abs(_dragStartArrowEndX - endX) > 0.001F OrElse Math.Abs(_dragStartArrowEndY - endY) > 0.001F Then
                        RaiseEvent ArrowTargetMoved(arrow, _dragStartArrowEndX, _dragStartArrowEndY, endX, endY)
                        RaiseEvent ArrowChanged(arrow)
                    End If
                    Invalidate()
                    Return
                End If

                ' Check for note resize end
                If _activeResizeHandle <> NoteResizeHandle.None AndAlso _resizingNote IsNot Nothing Then
                    Dim note = _resizingNote
                    Dim resizeEndX = note.X
                    Dim resizeEndY = note.Y
                    Dim resizeEndW = note.Width
                    Dim resizeEndH = note.Height
                    ' Disable auto-size since the note was manually resized
                    note.AutoSizeToText = False
                    _activeResizeHandle = NoteResizeHandle.None
                    _resizingNote = Nothing
                    Capture = False
                    Cursor = Cursors.Default
                    ' Fire NoteResized event if size or position changed
                    If Math.Abs(_resizeStartX - resizeEndX) > 0.001F OrElse
                       Math.Abs(_resizeStartY - resizeEndY) > 0.001F OrElse
                       Math.Abs(_resizeStartWidth - resizeEndW) > 0.001F OrElse
                       Math.Abs(_resizeStartHeight - resizeEndH) > 0.001F Then
                        ' The start values are read straight from the shared _resizeStart fields
                        ' at raise time rather than copied first. NoteResized carries the
                        ' geometry, and NoteChanged follows for listeners that only need to know
                        ' the note changed.
                        RaiseEvent NoteResized(note, _resizeStartX, _resizeStartY, _resizeStartWidth, _resizeStartHeight, resizeEndX, resizeEndY, resizeEndW, resizeEndH)
                        RaiseEvent NoteChanged(note)
                    End If
                    Invalidate()
                    Return
                End If

                ' Check for note dragging end
                If _draggingNote IsNot Nothing Then
                    Dim note = _draggingNote
                    ' Unlike the other move paths, NoteMoved and NoteChanged fire whenever the
                    ' dragging flag was set, with no position tolerance, so a drag that returns to
                    ' its start still reports a move.
                    Dim wasDragging = _isDraggingNote
                    _draggingNote = Nothing
                    _isDraggingNote = False
                    Capture = False
                    Cursor = Cursors.Default
                    ' Fire NoteMoved event if note was actually moved
                    If wasDragging Then
                        RaiseEvent NoteMoved(note, _dragStartNoteX, _dragStartNoteY, note.X, note.Y)
                        RaiseEvent NoteChanged(note)
                    End If
                    Invalidate()
                    Return
                End If

                ' Release mouse capture when no drag operation is active
                Capture = False
            End If
        End If
    End Sub

    ' Handle double click on text or notes for editing.
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        ' Fix mouse coordinates if captured by another control
        e = FixMouseCoordinates(e)

        ' The base call raises the public MouseDoubleClick event before any of the early exits
        ' below.
        MyBase.OnMouseDoubleClick(e)

        ' Check if an annotation tool is active (mutually exclusive modes)
        If TextSelectMode OrElse _inkMode OrElse RedactMode OrElse DimensionMode OrElse
           Not String.IsNullOrEmpty(MeasureMode) Then
            Exit Sub
        End If

        ' Check if clicking on a measure first
        Dim measureIndex As Integer
        ' Double-clicks on a measure, dimension, sticky note, markup or stamp end here without
        ' action, so a text or note lying under them is not opened. The out arguments only satisfy
        ' the hit-test signatures and are ignored.
        If HitTestMeasure(e.Location, measureIndex) IsNot Nothing Then
            Exit Sub
        End If

        ' Check if clicking on a dimension first
        Dim dimensionDragMode As DimensionDragMode
        If HitTestDimension(e.Location, dimensionDragMode) IsNot Nothing Then
            Exit Sub
        End If

        ' Check if clicking on a sticky note
        If HitTestSticky(e.Location) IsNot Nothing Then
            Exit Sub
        End If

        ' Check if clicking on a markup first
        If HitTestMarkup(e.Location) IsNot Nothing Then
            Exit Sub
        End If

        ' Check if clicking on a stamp first
        Dim dummyHandle As Boolean
        If HitTestStamp(e.Location, dummyHandle) IsNot Nothing Then
            Exit Sub
        End If

        ' Only handle mouse mode when FormFill is not enabled or no form widget is hit
        If Not FormFillEnabled OrElse HitTestFormWidget(e.Location) Is Nothing Then
            ' With form filling on, a double-click on a form widget is left alone. Otherwise only
            ' the left button can open a text or note.
            If e.Button = MouseButtons.Left Then
                ' Check for text double-click
                Dim clickedText = FindTextAtPoint(e.Location)
                If clickedText IsNot Nothing Then
                    ' Select text and fire event to open edit dialog
                    _selectedTextId = clickedText.Id
                    _selectedNoteId = Nothing
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedRectangleId = Nothing
                    _selectedImageId = Nothing
                    ' Text is tested before notes, so when both lie under the pointer the text
                    ' wins. Selection is exclusive: every other selected id is cleared first, and
                    ' TextSelected fires before TextDoubleClicked so the selection is in place
                    ' when the editor opens.
                    RaiseEvent TextSelected(clickedText)
                    RaiseEvent TextDoubleClicked(clickedText)
                    Invalidate()
                    Return
                End If

                ' Then check for notes
                Dim clickedNote = FindNoteAtPoint(e.Location)
                If clickedNote IsNot Nothing Then
                    ' Select note and fire event to open edit dialog
                    _selectedNoteId = clickedNote.Id
                    _selectedTextId = Nothing
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedRectangleId = Nothing
                    _selectedImageId = Nothing
                    ' Same exclusive selection as for text, followed by the selected and
                    ' double-clicked events in that order.
                    RaiseEvent NoteSelected(clickedNote)
                    RaiseEvent NoteDoubleClicked(clickedNote)
                    Invalidate()
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Missing graphics or text object makes this a no-op, so callers need not check first.
    ''' </summary>
    Private Sub DrawTextResizeHandles(g As Graphics, textObject As TextObject)
        If g Is Nothing OrElse textObject Is Nothing Then Return

        ' Zoom is floored at 0.1 so a zero or negative factor cannot collapse the handles onto one
        ' point. Y is scaled as given, without the page-height flip FindLineAtPoint applies to
        ' lines.
        Dim zoom = Math.Max(0.1F, _zoomFactor)
        Dim textLeft = textObject.X * zoom
        Dim textTop = textObject.Y * zoom
        Dim textWidth = textObject.Width * zoom
        Dim textHeight = textObject.Height * zoom

        Dim rightPos = textLeft + textWidth
        Dim bottomPos = textTop + textHeight
        ' For X 50, Width 100 and zoom 2, the left edge is 100, the right edge 300 and the center
        ' 200, so the top, bottom, left and right handles sit on those midpoints.
        Dim centerX = textLeft + textWidth / 2
        Dim centerY = textTop + textHeight / 2

        Dim handleSize = GetHandleVisualSize()
        Dim halfSize = handleSize / 2

        ' 8 handles: corners and edge midpoints
        Dim [handles]() As PointF = {
            New PointF(textLeft, textTop),      ' 0: TopLeft
            New PointF(centerX, textTop),       ' 1: Top
            New PointF(rightPos, textTop),      ' 2: TopRight
            New PointF(textLeft, centerY),      ' 3: Left
            New PointF(rightPos, centerY),      ' 4: Right
            New PointF(textLeft, bottomPos),    ' 5: BottomLeft
            New PointF(centerX, bottomPos),     ' 6: Bottom
            New PointF(rightPos, bottomPos)     ' 7: BottomRight
        }

        For Each pt In [handles]
            ' Each square is centered on its anchor: with a handle size of 8, the square runs from
            ' the anchor minus 4 to the anchor plus 4 on both axes.
            Dim rect = New RectangleF(pt.X - halfSize, pt.Y - halfSize, handleSize, handleSize)
            g.FillRectangle(Brushes.White, rect)
            g.DrawRectangle(Pens.DodgerBlue, rect.X, rect.Y, rect.Width, rect.Height)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no selection or no editor page. Otherwise it scans the page
    ''' objects in order and returns the first TextObject whose Id matches, so a stale id also
    ''' yields Nothing.
    ''' </summary>
    Private Function GetSelectedText() As TextObject
        If Not _selectedTextId.HasValue Then Return Nothing
        If _editorPage Is Nothing Then Return Nothing

        For Each item In _editorPage.Objects
            Dim textObj = TryCast(item, TextObject)
            If textObj IsNot Nothing AndAlso textObj.Id = _selectedTextId.Value Then
                Return textObj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds where the ray from the rectangle's center toward the target leaves the rectangle. For
    ''' a rectangle at 0,0 sized 100 by 50, the center is (50,25); for target (150,35), dx is 100
    ''' and dy 10, so the right edge is chosen and y = 25 + 10 * 50 / 100 = 30, giving (100,30).
    ''' </summary>
    Private Function GetRectangleEdgePoint(rect As RectangleF, target As PointF) As PointF
        Dim centerX = rect.Left + rect.Width / 2
        Dim centerY = rect.Top + rect.Height / 2
        Dim dx = target.X - centerX
        Dim dy = target.Y - centerY

        ' A target at the center has no direction, so the center itself is returned to avoid
        ' dividing by zero below.
        If Math.Abs(dx) < 0.001F AndAlso Math.Abs(dy) < 0.001F Then
            Return New PointF(centerX, centerY)
        End If

        ' Compares the ray's slope with the rectangle's diagonal by cross-multiplying, which
        ' avoids dividing by dx or dy. A larger horizontal share means the ray exits through a
        ' side edge.
        If Math.Abs(dx) * rect.Height > Math.Abs(dy) * rect.Width Then
            ' Intersect left/right edge
            Dim x = If(dx > 0, rect.Right, rect.Left)
            Dim y = centerY + dy * (rect.Width / 2) / Math.Abs(dx)
            Return New PointF(x, y)
        Else
            ' Intersect top/bottom edge
            Dim y = If(dy > 0, rect.Bottom, rect.Top)
            Dim x = centerX + dx * (rect.Height / 2) / Math.Abs(dy)
            Return New PointF(x, y)
        End If
    End Function

    Private Sub ShowNoteContextMenu(note As NoteObject, location As Point)
        Dim contextMenu As New ContextMenuStrip()

        ' The handlers capture the note passed in, so each menu acts on the note it was opened
        ' for. Edit reuses the NoteDoubleClicked event rather than a separate edit event.
        Dim editItem As New ToolStripMenuItem(Localization.Tr("Edit"))
        AddHandler editItem.Click, Sub()
                                       RaiseEvent NoteDoubleClicked(note)
                                   End Sub

        Dim deleteItem As New ToolStripMenuItem(Localization.Tr("Delete"))
        AddHandler deleteItem.Click, Sub()
                                        RaiseEvent DeleteNoteRequested(note)
                                    End Sub

        contextMenu.Items.Add(editItem)
        contextMenu.Items.Add(New ToolStripSeparator())
        contextMenu.Items.Add(deleteItem)

        ' Release the menu once it has closed and any item click has been handled.
        AddHandler contextMenu.Closed, Sub() BeginInvoke(New MethodInvoker(Sub() contextMenu.Dispose()))

        ' The location is relative to this control and is converted to screen coordinates because
        ' the menu is shown at a screen position.
        contextMenu.Show(PointToScreen(location))
    End Sub

    ''' <summary>
    ''' Returns the shortest distance from the point to the segment. A segment shorter than 0.001 on
    ''' both axes is treated as a single point, which also avoids dividing by a zero length below.
    ''' </summary>
    Private Function DistancePointToSegment(point As PointF, startPoint As PointF, endPoint As PointF) As Single
        Dim dx = endPoint.X - startPoint.X
        Dim dy = endPoint.Y - startPoint.Y

        If Math.Abs(dx) < 0.001F AndAlso Math.Abs(dy) < 0.001F Then
            dx = point.X - startPoint.X
            dy = point.Y - startPoint.Y
            Return CSng(Math.Sqrt(dx * dx + dy * dy))
        End If

        ' Calculate parameter t for closest point on segment
        Dim t = ((point.X - startPoint.X) * dx + (point.Y - startPoint.Y) * dy) / (dx * dx + dy * dy)
        ' t projects the point onto the infinite line and is then clamped to 0 to 1 so the closest
        ' point stays on the segment. For segment (0,0)-(10,0) and point (15,3), t is 1.5, clamped
        ' to 1, giving closest point (10,0) and distance about 5.83.
        t = Math.Max(0, Math.Min(1, t))

        Dim closestX = startPoint.X + t * dx
        Dim closestY = startPoint.Y + t * dy

        dx = point.X - closestX
        dy = point.Y - closestY

        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' <summary>
    ''' Objects are walked from last to first, so the topmost line in the list wins when lines
    ''' overlap, and hidden lines are skipped.
    ''' </summary>
    Private Function FindLineAtPoint(screenPoint As Point) As LineObject
        If _editorPage Is Nothing Then Return Nothing

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' The tolerance is in screen pixels and does not scale with zoom, so a line is equally
        ' easy to hit at any magnification.
        Dim hitTolerancePixels As Single = 6F

        For i As Integer = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim lineObject = TryCast(_editorPage.Objects(i), LineObject)
            If lineObject IsNot Nothing AndAlso lineObject.IsVisible Then
                ' Y is flipped against the page height, as PDF coordinates grow upward: with a
                ' page height of 792, StartY 700 and zoom 1.5, the screen y is (792 - 700) * 1.5 =
                ' 138.
                Dim startScreenPoint = New PointF(lineObject.StartX * zoom,
                                               (_pageSizePdf.Height - lineObject.StartY) * zoom)
                Dim endScreenPoint = New PointF(lineObject.EndX * zoom,
                                             (_pageSizePdf.Height - lineObject.EndY) * zoom)

                Dim distance = DistancePointToSegment(New PointF(CSng(screenPoint.X), CSng(screenPoint.Y)), startScreenPoint, endScreenPoint)
                If distance <= hitTolerancePixels Then
                    Return lineObject
                End If
            End If
        Next

        Return Nothing
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The image is released only when disposing, and any exception from its Dispose is
        ' swallowed so that the base Dispose still runs and the field is always cleared.
        If disposing AndAlso _pageImage IsNot Nothing Then
            Try
                _pageImage.Dispose()
            Catch
            End Try
            _pageImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Sub ClearPageImage()
        ' The detail image is cleared first, then the page image is disposed the same way as in
        ' Dispose. The size update and repaint run after the field is set to Nothing, so they see
        ' no page image.
        ClearDetailImage(False)
        If _pageImage IsNot Nothing Then
            Try
                _pageImage.Dispose()
            Catch
            End Try
            _pageImage = Nothing
        End If
        UpdateControlSize()
        Invalidate()
    End Sub

#Region "Helper Functions"

    ''' <summary>
    ''' Mutable holder for one laid-out character: its text, box, baseline, line index, size and a
    ''' space flag. It has no behaviour of its own.
    ''' </summary>
    Private Class VisualChar
        Public Text As String
        Public Box As RectangleF
        Public Baseline As Single
        Public Line As Integer
        Public Size As Single
        Public IsSpace As Boolean
    End Class

    ''' <summary>
    ''' Holds a horizontal span and the text gathered for it. Text is ReadOnly, so the builder
    ''' instance stays the same for the cell's life, while its contents can still be appended.
    ''' </summary>
    Private Class TextCell
        Public Left As Single
        Public Right As Single
        Public ReadOnly Text As New System.Text.StringBuilder()
    End Class

#End Region

End Class
