' Routes each mouse move over the page through a fixed priority chain, and the first handler that
' takes the move ends processing. The corrected event goes first to middle-button panning, then to
' the redaction, ink, text-selection, measure, dimension, sticky, stamp and form handlers, each of
' which can claim it by returning True. If none does, a long ElseIf chain runs exactly one branch,
' chosen by which drag or mode fields are set: rectangle resize or move, free-text resize or move,
' pan mode, line and free-arrow drawing or editing, arrow-target dragging, or note resizing. Those
' fields and the start positions and sizes they use are set before the drag begins; this method
' only reads them, writes new bounds into the object being edited and calls Invalidate. When no
' drag is active, the last branch picks hover cursors for the selected free arrow, line or note,
' runs image resize or move, or falls back to note dragging and the default cursor.
Partial Public Class PdfPageView
    Inherits Control

#Region "Mouse Handling"

    ''' <summary>
    ''' Every branch that handles the move ends with Exit Sub, so the order of the checks is the
    ''' priority order. Moving a handler earlier lets it claim moves that a later handler would
    ''' otherwise see, and moving it later hides it behind any earlier handler that returns True.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' The value from FixMouseCoordinates replaces the argument before anything else runs, so
        ' the base class, its MouseMove subscribers and every handler below all work from the same
        ' coordinates.
        e = FixMouseCoordinates(e)
        ' The base MouseMove event is raised before any handler gets the move, so subscribers see
        ' every move, even one that a handler below claims.
        MyBase.OnMouseMove(e)

        ' During middle-button pan drag, handle panning and return early.
        ' Middle-button works in any mode (text selection, drawing tools, etc.).
        If HandleMiddlePanMove(e) Then
            Exit Sub
        End If

        ' Let redaction handler try first (handles drag to draw, drag handles, etc.)
        If HandleRedactMouseMove(e) Then
            Exit Sub
        End If

        ' Let ink handler try (draw strokes during free-ink mode, move whole strokes, etc.)
        If HandleInkMouseMove(e) Then
            Exit Sub
        End If

        ' Let text selection handler try (arrow/I-beam cursor during text selection mode)
        If HandleTextSelectMouseMove(e) Then
            Exit Sub
        End If

        ' Let measure handler try
        If HandleMeasureMouseMove(e) Then
            Exit Sub
        End If

        ' Let dimension handler try
        If HandleDimensionMouseMove(e) Then
            Exit Sub
        End If

        ' Let sticky handler try
        If HandleStickyMouseMove(e) Then
            Exit Sub
        End If

        ' Stamp and form handlers come last among the claimable handlers; a True from either skips
        ' all the shape, text, note and image editing below.
        If HandleStampMouseMove(e) Then
            Exit Sub
        End If

        If HandleFormMouseMove(e) Then
            Exit Sub
        End If

        ' Handle rectangle drawing preview
        If _rectangleMode AndAlso _isDrawingRectangle Then
            ' Only the current corner changes while drawing, and the start corner stays as it was
            ' captured when the drag began. The converted PDF point passes through
            ' ConstrainShapePoint before it is stored for the preview.
            _rectangleCurrentPdf = ConstrainShapePoint(ScreenToPdfPoint(e.Location))
            Invalidate()
            Exit Sub
        End If

        ' Handle active rectangle drag handle resizing
        If _activeRectangleDragHandle <> RectangleDragHandle.None AndAlso _resizingRectangle IsNot Nothing Then
            ' From here the ElseIf chain picks a single drag state. When the left button is not
            ' held, a branch simply falls out of the chain, so a drag state without the left
            ' button does nothing on this move and no later branch runs.
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                Dim currentPdfPos = ScreenToPdfPoint(e.Location)

                ' Edges are rebuilt from the bounds captured when the resize started, not from the
                ' current rectangle, so each move is absolute and rounding cannot build up. In
                ' this branch a Top handle moves newBottom (Y plus height) and a Bottom handle
                ' moves newTop (Y), so a larger Y is higher on the page.
                Dim newLeft As Single = _rectangleResizeStartX
                Dim newRight As Single = _rectangleResizeStartX + _rectangleResizeStartWidth
                Dim newTop As Single = _rectangleResizeStartY
                Dim newBottom As Single = _rectangleResizeStartY + _rectangleResizeStartHeight

                ' Each moved edge is clamped to stay at least 5 units from the opposite edge, so
                ' the rectangle cannot flip or collapse. Example: with left 100 and right 200,
                ' dragging MiddleLeft to X 250 gives Min(250, 195) = 195, which leaves a width of
                ' 5.
                Select Case _activeRectangleDragHandle
                    Case RectangleDragHandle.TopLeft
                        newLeft = Math.Min(currentPdfPos.X, newRight - 5)
                        newBottom = Math.Max(currentPdfPos.Y, newTop + 5)
                    Case RectangleDragHandle.TopCenter
                        newBottom = Math.Max(currentPdfPos.Y, newTop + 5)
                    Case RectangleDragHandle.TopRight
                        newRight = Math.Max(currentPdfPos.X, newLeft + 5)
                        newBottom = Math.Max(currentPdfPos.Y, newTop + 5)
                    Case RectangleDragHandle.MiddleLeft
                        newLeft = Math.Min(currentPdfPos.X, newRight - 5)
                    Case RectangleDragHandle.MiddleRight
                        newRight = Math.Max(currentPdfPos.X, newLeft + 5)
                    Case RectangleDragHandle.BottomLeft
                        newLeft = Math.Min(currentPdfPos.X, newRight - 5)
                        newTop = Math.Min(currentPdfPos.Y, newBottom - 5)
                    Case RectangleDragHandle.BottomCenter
                        newTop = Math.Min(currentPdfPos.Y, newBottom - 5)
                    Case RectangleDragHandle.BottomRight
                        newRight = Math.Max(currentPdfPos.X, newLeft + 5)
                        newTop = Math.Min(currentPdfPos.Y, newBottom - 5)
                End Select

                ' Width and height come from the edge difference, so on any axis whose edge moved
                ' the size is at least 5. Axes that no handle touches keep their starting size.
                _resizingRectangle.X = newLeft
                _resizingRectangle.Y = newTop
                _resizingRectangle.Width = newRight - newLeft
                _resizingRectangle.Height = newBottom - newTop

                ' GetResizeCursor receives the handle's enum name as a string. When it returns
                ' Nothing, the If operator falls back to the crosshair cursor.
                Cursor = If(GetResizeCursor(_activeRectangleDragHandle.ToString()), Cursors.Cross)
                Invalidate()
                Exit Sub
            End If

        ' Handle rectangle movement
        ElseIf _movingRectangle IsNot Nothing Then
            ' Movement is measured in PDF space from the mouse position captured at the start of
            ' the drag. That delta is added to the rectangle's starting origin, so the grab offset
            ' inside the rectangle is kept.
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                Dim currentPdfPos = ScreenToPdfPoint(e.Location)
                Dim deltaX As Single = currentPdfPos.X - _rectangleMoveMouseStartPdf.X
                Dim deltaY As Single = currentPdfPos.Y - _rectangleMoveMouseStartPdf.Y
                Dim newX As Single = _rectangleMoveStartX + deltaX
                Dim newY As Single = _rectangleMoveStartY + deltaY
                ' The origin is clamped so the whole rectangle stays on the page. Example: with
                ' page width 612 and rectangle width 100, a computed X of 550 becomes Min(550,
                ' 512) = 512. If the rectangle is wider than the page, the upper limit goes
                ' negative and Max(0, …) sets X to 0.
                newX = Math.Max(0, Math.Min(newX, _pageSizePdf.Width - _movingRectangle.Width))
                newY = Math.Max(0, Math.Min(newY, _pageSizePdf.Height - _movingRectangle.Height))
                _movingRectangle.X = newX
                _movingRectangle.Y = newY

                Cursor = Cursors.SizeAll
                Invalidate()
                Exit Sub
            End If

        ' ==================== FREE TEXT RESIZE ====================
        ElseIf _activeTextDragHandle <> TextDragHandle.None AndAlso _resizingText IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' Zoom is floored at 0.1 so the pixel-to-PDF divisions below never divide by zero
                ' or by a negative factor. Every later drag branch uses the same floor.
                Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                ' Unlike the rectangle branches, free-text resizing takes a client-pixel delta
                ' from the stored grab point and divides it by zoom. The screen Y delta is added
                ' to Y unchanged, so in this branch Y grows in the same direction as screen Y.
                Dim dxPx As Single = e.X - _textResizeStartMouse.X
                Dim dyPx As Single = e.Y - _textResizeStartMouse.Y
                Dim dxPdf As Single = dxPx / zoom
                Dim dyPdf As Single = dyPx / zoom

                ' Start from original bounds
                Dim newX = _textResizeStartX
                Dim newY = _textResizeStartY
                Dim newW = _textResizeStartWidth
                Dim newH = _textResizeStartHeight

                ' Left and top handles move the origin by the delta and shrink the size by the
                ' same amount, so the opposite edge stays put; right and bottom handles change
                ' only the size. Example: TopLeft at zoom 2 with a drag of 40 by 20 pixels moves
                ' the origin by 20 and 10 and reduces width and height by 20 and 10.
                Select Case _activeTextDragHandle
                    Case TextDragHandle.TopLeft
                        newX = _textResizeStartX + dxPdf
                        newY = _textResizeStartY + dyPdf
                        newW = _textResizeStartWidth - dxPdf
                        newH = _textResizeStartHeight - dyPdf
                    Case TextDragHandle.TopCenter
                        newY = _textResizeStartY + dyPdf
                        newH = _textResizeStartHeight - dyPdf
                    Case TextDragHandle.TopRight
                        newY = _textResizeStartY + dyPdf
                        newW = _textResizeStartWidth + dxPdf
                        newH = _textResizeStartHeight - dyPdf
                    Case TextDragHandle.MiddleLeft
                        newX = _textResizeStartX + dxPdf
                        newW = _textResizeStartWidth - dxPdf
                    Case TextDragHandle.MiddleRight
                        newW = _textResizeStartWidth + dxPdf
                    Case TextDragHandle.BottomLeft
                        newX = _textResizeStartX + dxPdf
                        newW = _textResizeStartWidth - dxPdf
                        newH = _textResizeStartHeight + dyPdf
                    Case TextDragHandle.BottomCenter
                        newH = _textResizeStartHeight + dyPdf
                    Case TextDragHandle.BottomRight
                        newW = _textResizeStartWidth + dxPdf
                        newH = _textResizeStartHeight + dyPdf
                End Select

                ' Enforce minimum text size: when the moving edge would make the box
                ' too small, clamp the size and pin the opposite edge in place.
                If newW < 20.0F Then
                    Select Case _activeTextDragHandle
                        Case TextDragHandle.TopLeft, TextDragHandle.MiddleLeft, TextDragHandle.BottomLeft
                            ' Left handles keep the right edge where it started. Example: start X
                            ' 100 and width 80 put the right edge at 180, so X becomes 180 - 20.
                            newX = _textResizeStartX + _textResizeStartWidth - 20.0F
                    End Select
                    newW = 20.0F
                End If

                ' Height follows the same rule with a floor of 10. Top handles keep the bottom
                ' edge at start Y plus start height, so Y becomes that edge minus 10, while bottom
                ' handles keep Y at its start.
                If newH < 10.0F Then
                    Select Case _activeTextDragHandle
                        Case TextDragHandle.TopLeft, TextDragHandle.TopCenter, TextDragHandle.TopRight
                            newY = _textResizeStartY + _textResizeStartHeight - 10.0F
                    End Select
                    newH = 10.0F
                End If

                ' Ensure bounds remain within page
                If newX < 0 Then
                    ' A negative origin is cut off by shrinking the size by the overhang, which
                    ' keeps the far edge where it was. Example: X -15 with width 60 becomes X 0
                    ' with width 45.
                    newW += newX
                    newX = 0
                End If
                If newY < 0 Then
                    newH += newY
                    newY = 0
                End If
                ' Overhang past the far page edges is taken from the size only, since the origin
                ' is already inside the page by this point.
                If newX + newW > _pageSizePdf.Width Then
                    newW = _pageSizePdf.Width - newX
                End If
                If newY + newH > _pageSizePdf.Height Then
                    newH = _pageSizePdf.Height - newY
                End If

                ' Page clipping can push the size back under the minimum, so the floors are
                ' applied once more. After this step the minimum size takes priority over the page
                ' edges.
                newW = Math.Max(20.0F, newW)
                newH = Math.Max(10.0F, newH)

                _resizingText.X = newX
                _resizingText.Y = newY
                _resizingText.Width = newW
                _resizingText.Height = newH

                ' The cursor follows the handle's axis for the whole drag, even while the pointer
                ' is away from the handle.
                Select Case _activeTextDragHandle
                    Case TextDragHandle.TopLeft, TextDragHandle.BottomRight
                        Cursor = Cursors.SizeNWSE
                    Case TextDragHandle.TopRight, TextDragHandle.BottomLeft
                        Cursor = Cursors.SizeNESW
                    Case TextDragHandle.TopCenter, TextDragHandle.BottomCenter
                        Cursor = Cursors.SizeNS
                    Case TextDragHandle.MiddleLeft, TextDragHandle.MiddleRight
                        Cursor = Cursors.SizeWE
                End Select

                Invalidate()
                Exit Sub
            End If

        ' ==================== FREE TEXT MOVE ====================
        ElseIf _draggingText IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' Text moves work in screen coordinates, so the start point stored for this drag
                ' has to be a screen point as well. Mixing a client start point with this screen
                ' point would offset the box by the control's position on screen.
                Dim screenPoint = PointToScreen(e.Location)
                Dim dx = screenPoint.X - _textDragStartMouse.X
                Dim dy = screenPoint.Y - _textDragStartMouse.Y

                ' A 3-pixel dead zone stops a plain click from moving the text. Once either axis
                ' reaches 3 pixels, _isDraggingText latches True and later moves skip the check.
                ' Example: a move of 2 by 2 exits with no change, while 3 by 0 starts the drag.
                If Not _isDraggingText Then
                    If Math.Abs(dx) < 3 AndAlso Math.Abs(dy) < 3 Then Exit Sub
                    _isDraggingText = True
                End If

                Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                Dim dxPdf As Single = dx / zoom
                Dim dyPdf As Single = dy / zoom

                Dim newX = _textDragStartX + dxPdf
                Dim newY = _textDragStartY + dyPdf
                ' The largest allowed origin is the page size minus the box size, floored at 0. A
                ' box larger than the page is therefore held at the origin instead of getting a
                ' negative limit.
                Dim maxX = Math.Max(0.0F, _pageSizePdf.Width - _draggingText.Width)
                Dim maxY = Math.Max(0.0F, _pageSizePdf.Height - _draggingText.Height)
                newX = Math.Max(0.0F, Math.Min(newX, maxX))
                newY = Math.Max(0.0F, Math.Min(newY, maxY))

                _draggingText.X = newX
                _draggingText.Y = newY

                Cursor = Cursors.SizeAll
                Invalidate()
                Exit Sub
            End If

        ' Grab-and-drag panning (pan mode active via toolbar toggle or space key)
        ElseIf _panMode Then

            ' Active left-drag: scroll and exit so nothing else overrides the cursor
            If _isPanning AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' This method does not scroll anything. It sets the drag cursor and passes the
                ' pointer in screen coordinates to PanMoved subscribers.
                Cursor = Cursors.SizeAll
                RaiseEvent PanMoved(PointToScreen(e.Location))
                Exit Sub
            Else
                ' Pan mode is active: ensure the open hand stays regardless of what other
                ' code tries to set.
                Cursor = Cursors.Hand
                Exit Sub
            End If

        ' Line drawing preview
        ElseIf _lineMode Then
            ' The line preview updates only while both the drawing flag and the left button are
            ' set. The start point stays fixed, and LineDrawMoved carries the page index with both
            ' PDF end points on every move.
            If _isDrawingLine AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                _lineCurrentPdf = ScreenToPdfPoint(e.Location)
                RaiseEvent LineDrawMoved(_pageIndex, _lineStartPdf, _lineCurrentPdf)
                Invalidate()
                Exit Sub
            End If

        ' Free arrow drawing preview
        ElseIf _freeArrowMode Then
            ' Unlike the line preview, the free-arrow preview raises no event. It stores the
            ' converted point as it is, with no constraint applied.
            If _isDrawingFreeArrow AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                _freeArrowCurrentPdf = ScreenToPdfPoint(e.Location)
                Invalidate()
                Exit Sub
            End If

        ' Free arrow resizing by handles
        ElseIf _activeFreeArrowDragHandle <> FreeArrowDragHandle.None AndAlso _draggingFreeArrow IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' A handle drag sets the chosen end point directly to the converted mouse
                ' position, with no offset from where the handle was grabbed. The end point
                ' therefore snaps to the pointer on the first move.
                Dim pointPdf = ScreenToPdfPoint(e.Location)

                Select Case _activeFreeArrowDragHandle
                    Case FreeArrowDragHandle.StartPoint
                        _draggingFreeArrow.StartX = pointPdf.X
                        _draggingFreeArrow.StartY = pointPdf.Y
                    Case FreeArrowDragHandle.EndPoint
                        _draggingFreeArrow.EndX = pointPdf.X
                        _draggingFreeArrow.EndY = pointPdf.Y
                End Select

                Cursor = Cursors.Cross
                Invalidate()
                Exit Sub
            End If

        ' Free arrow whole body dragging
        ElseIf _isDraggingWholeFreeArrow AndAlso _draggingFreeArrow IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' Both end points shift by the same PDF delta from their positions at the start of
                ' the drag, so the arrow keeps its length and angle. The screen Y delta is negated
                ' because PDF Y grows upward while screen Y grows downward.
                Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                Dim dxScreen = e.X - _wholeFreeArrowDragStartMouse.X
                Dim dyScreen = e.Y - _wholeFreeArrowDragStartMouse.Y
                Dim dxPdf = dxScreen / zoom
                Dim dyPdf = -dyScreen / zoom

                Dim newStartX = _wholeFreeArrowStartX1 + dxPdf
                Dim newStartY = _wholeFreeArrowStartY1 + dyPdf
                Dim newEndX = _wholeFreeArrowStartX2 + dxPdf
                Dim newEndY = _wholeFreeArrowStartY2 + dyPdf

                ' The arrow's bounding box decides the clamp: whatever shift brings the lowest or
                ' highest coordinate back onto the page is applied to both ends. Example: with
                ' page width 612 and ends at X 600 and 640, maxX is 640, so adjust is -28 and the
                ' ends become 572 and 612.
                Dim minX = Math.Min(newStartX, newEndX)
                Dim maxX = Math.Max(newStartX, newEndX)
                Dim minY = Math.Min(newStartY, newEndY)
                Dim maxY = Math.Max(newStartY, newEndY)

                If minX < 0 Then
                    Dim adjust = -minX
                    newStartX += adjust
                    newEndX += adjust
                End If
                If maxX > _pageSizePdf.Width Then
                    Dim adjust = _pageSizePdf.Width - maxX
                    newStartX += adjust
                    newEndX += adjust
                End If
                If minY < 0 Then
                    Dim adjust = -minY
                    newStartY += adjust
                    newEndY += adjust
                End If
                If maxY > _pageSizePdf.Height Then
                    Dim adjust = _pageSizePdf.Height - maxY
                    newStartY += adjust
                    newEndY += adjust
                End If

                ' All four coordinates are written back together, so the arrow never shows one end
                ' moved without the other.
                _draggingFreeArrow.StartX = newStartX
                _draggingFreeArrow.StartY = newStartY
                _draggingFreeArrow.EndX = newEndX
                _draggingFreeArrow.EndY = newEndY

                Cursor = Cursors.SizeAll
                Invalidate()
                Exit Sub
            End If

        ' Line resizing by handles
        ElseIf _activeLineDragHandle <> LineDragHandle.None AndAlso _draggingLine IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' This works like free-arrow handle dragging: the grabbed end point moves straight
                ' to the pointer's PDF position and the other end stays where it is.
                Dim pointPdf = ScreenToPdfPoint(e.Location)

                Select Case _activeLineDragHandle
                    Case LineDragHandle.StartPoint
                        _draggingLine.StartX = pointPdf.X
                        _draggingLine.StartY = pointPdf.Y
                    Case LineDragHandle.EndPoint
                        _draggingLine.EndX = pointPdf.X
                        _draggingLine.EndY = pointPdf.Y
                End Select

                Cursor = Cursors.Cross
                Invalidate()
                Exit Sub
            End If

        ' Whole line dragging
        ElseIf _isDraggingWholeLine AndAlso _draggingLine IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                ' This uses the same pixel delta, Y negation and bounding-box shift as the whole
                ' free-arrow drag, applied to the line's stored start coordinates.
                Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                Dim dxScreen = e.X - _wholeLineDragStartMouse.X
                Dim dyScreen = e.Y - _wholeLineDragStartMouse.Y
                Dim dxPdf = dxScreen / zoom
                Dim dyPdf = -dyScreen / zoom

                Dim newStartX = _wholeLineStartX1 + dxPdf
                Dim newStartY = _wholeLineStartY1 + dyPdf
                Dim newEndX = _wholeLineStartX2 + dxPdf
                Dim newEndY = _wholeLineStartY2 + dyPdf

                Dim minX = Math.Min(newStartX, newEndX)
                Dim maxX = Math.Max(newStartX, newEndX)
                Dim minY = Math.Min(newStartY, newEndY)
                Dim maxY = Math.Max(newStartY, newEndY)

                If minX < 0 Then
                    Dim adjust = -minX
                    newStartX += adjust
                    newEndX += adjust
                End If
                If maxX > _pageSizePdf.Width Then
                    Dim adjust = _pageSizePdf.Width - maxX
                    newStartX += adjust
                    newEndX += adjust
                End If
                If minY < 0 Then
                    Dim adjust = -minY
                    newStartY += adjust
                    newEndY += adjust
                End If
                If maxY > _pageSizePdf.Height Then
                    Dim adjust = _pageSizePdf.Height - maxY
                    newStartY += adjust
                    newEndY += adjust
                End If

                _draggingLine.StartX = newStartX
                _draggingLine.StartY = newStartY
                _draggingLine.EndX = newEndX
                _draggingLine.EndY = newEndY

                Cursor = Cursors.SizeAll
                Invalidate()
                Exit Sub
            End If

        ' Arrow target point dragging
        ElseIf _isDraggingArrowTarget AndAlso _draggingArrow IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                ' The arrow target is converted here without ScreenToPdfPoint: client X and Y are
                ' divided by zoom, and Y is then flipped against the page height. Example: at zoom
                ' 2 with page height 792, e.Y of 200 gives 792 - 100 = 692.
                Dim xWithoutScroll As Single = e.X / zoom
                Dim yWithoutScroll As Single = e.Y / zoom
                Dim newPdfX = xWithoutScroll
                Dim newPdfY = _pageSizePdf.Height - yWithoutScroll

                ' Both coordinates are clamped to the page, so the arrow tip can sit on the page
                ' edge but never beyond it.
                newPdfX = Math.Max(0, Math.Min(newPdfX, _pageSizePdf.Width))
                newPdfY = Math.Max(0, Math.Min(newPdfY, _pageSizePdf.Height))

                _draggingArrow.EndX = newPdfX
                _draggingArrow.EndY = newPdfY

                Cursor = Cursors.Cross
                Invalidate()
                Exit Sub
            End If

        ' Note resizing by corner grips
        ElseIf _activeResizeHandle <> NoteResizeHandle.None AndAlso _resizingNote IsNot Nothing Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                ' This uses the same delta scheme as free-text resizing: a client-pixel delta from
                ' the grab point, divided by the floored zoom, with screen Y added to Y directly.
                ' Notes have only the four corner handles.
                Dim dxScreen = e.X - _resizeStartMouse.X
                Dim dyScreen = e.Y - _resizeStartMouse.Y
                Dim dxPdf = dxScreen / zoom
                Dim dyPdf = dyScreen / zoom

                Dim newX = _resizeStartX
                Dim newY = _resizeStartY
                Dim newW = _resizeStartWidth
                Dim newH = _resizeStartHeight

                Select Case _activeResizeHandle
                    Case NoteResizeHandle.TopLeft
                        newX = _resizeStartX + dxPdf
                        newY = _resizeStartY + dyPdf
                        newW = _resizeStartWidth - dxPdf
                        newH = _resizeStartHeight - dyPdf
                    Case NoteResizeHandle.TopRight
                        newY = _resizeStartY + dyPdf
                        newW = _resizeStartWidth + dxPdf
                        newH = _resizeStartHeight - dyPdf
                    Case NoteResizeHandle.BottomLeft
                        newX = _resizeStartX + dxPdf
                        newW = _resizeStartWidth - dxPdf
                        newH = _resizeStartHeight + dyPdf
                    Case NoteResizeHandle.BottomRight
                        newW = _resizeStartWidth + dxPdf
                        newH = _resizeStartHeight + dyPdf
                End Select

                ' Minimum size enforcement — pin the opposite edge when crossing the minimum
                If newW < MIN_NOTE_WIDTH_PDF Then
                    ' Left corners keep the right edge at start X plus start width. Example: with
                    ' start X 50 and width 120, a left drag past the limit sets X to 170 minus
                    ' MIN_NOTE_WIDTH_PDF.
                    If _activeResizeHandle = NoteResizeHandle.TopLeft OrElse _
                       _activeResizeHandle = NoteResizeHandle.BottomLeft Then
                        newX = _resizeStartX + _resizeStartWidth - MIN_NOTE_WIDTH_PDF
                    End If
                    newW = MIN_NOTE_WIDTH_PDF
                End If
                If newH < MIN_NOTE_HEIGHT_PDF Then
                    If _activeResizeHandle = NoteResizeHandle.TopLeft OrElse _
                       _activeResizeHandle = NoteResizeHandle.TopRight Then
                        newY = _resizeStartY + _resizeStartHeight - MIN_NOTE_HEIGHT_PDF
                    End If
                    newH = MIN_NOTE_HEIGHT_PDF
                End If

                ' Constrain within page bounds
                If newX < 0 Then
                    ' Page clipping works as in free-text resizing: a negative origin shrinks the
                    ' size by the overhang, and any overhang past the far edges is cut from the
                    ' size only.
                    newW += newX
                    newX = 0
                End If
                If newY < 0 Then
                    newH += newY
                    newY = 0
                End If
                If newX + newW > _pageSizePdf.Width Then
                    newW = _pageSizePdf.Width - newX
                End If
                If newY + newH > _pageSizePdf.Height Then
                    newH = _pageSizePdf.Height - newY
                End If

                ' Re-enforce minimums after bound adjustments
                newW = Math.Max(MIN_NOTE_WIDTH_PDF, newW)
                newH = Math.Max(MIN_NOTE_HEIGHT_PDF, newH)

                _resizingNote.X = newX
                _resizingNote.Y = newY
                _resizingNote.Width = newW
                _resizingNote.Height = newH
                ' AutoSizeToText is cleared on every resize move, so the note keeps the size
                ' written just above.
                _resizingNote.AutoSizeToText = False

                Select Case _activeResizeHandle
                    Case NoteResizeHandle.TopLeft, NoteResizeHandle.BottomRight
                        Cursor = Cursors.SizeNWSE
                    Case NoteResizeHandle.TopRight, NoteResizeHandle.BottomLeft
                        Cursor = Cursors.SizeNESW
                End Select
                Invalidate()
                Exit Sub
            End If

        Else
            ' No drag is active in this branch, so this part only chooses a hover cursor. The
            ' selected free arrow is found by Id in _editorPage.Objects, and the loop stops at the
            ' first match whether or not a handle is hit.
            If _selectedFreeArrowId.HasValue Then
                For Each objBase In _editorPage.Objects
                    Dim freeArrow As FreeArrowObject = TryCast(objBase, FreeArrowObject)
                    If freeArrow Is Nothing OrElse freeArrow.Id <> _selectedFreeArrowId.Value Then
                        Continue For
                    End If

                    ' A hit on either end handle shows the crosshair and ends the move. A miss
                    ' leaves the cursor to the checks below.
                    Dim handle = GetFreeArrowDragHandle(freeArrow, e.Location)
                    If handle <> FreeArrowDragHandle.None Then
                        Cursor = Cursors.Cross
                        Exit Sub
                    End If
                    Exit For
                Next
            End If

            ' The selected line gets the same lookup by Id and the same crosshair test on its end
            ' handles as the free arrow above.
            If _selectedLineId.HasValue Then
                For Each objBase In _editorPage.Objects
                    Dim lineObj As LineObject = TryCast(objBase, LineObject)
                    If lineObj Is Nothing OrElse lineObj.Id <> _selectedLineId.Value Then
                        Continue For
                    End If

                    Dim handle = GetLineDragHandle(lineObj, e.Location)
                    If handle <> LineDragHandle.None Then
                        Cursor = Cursors.Cross
                        Exit Sub
                    End If
                    Exit For
                Next
            End If

            ' With a note selected and not being dragged, a point over an arrow target shows the
            ' crosshair. This test runs before the note's resize grips, so it wins where the two
            ' overlap.
            If _selectedNoteId.HasValue AndAlso _draggingNote Is Nothing Then
                If FindArrowTargetAtPoint(e.Location) IsNot Nothing Then
                    Cursor = Cursors.Cross
                    Exit Sub
                End If
            End If

            ' Resize grips are tested only when no note resize is already running. A miss on all
            ' four corners falls through to the image handling below.
            If _selectedNoteId.HasValue AndAlso _draggingNote Is Nothing AndAlso _activeResizeHandle = NoteResizeHandle.None Then
                Dim selectedNote = GetSelectedNote()
                If selectedNote IsNot Nothing Then
                    Dim handle = GetNoteResizeHandle(selectedNote, e.Location)
                    Select Case handle
                        Case NoteResizeHandle.TopLeft, NoteResizeHandle.BottomRight
                            Cursor = Cursors.SizeNWSE
                            Exit Sub
                        Case NoteResizeHandle.TopRight, NoteResizeHandle.BottomLeft
                            Cursor = Cursors.SizeNESW
                            Exit Sub
                    End Select
                End If
            End If

            ' Handle image resize drag
            If _activeImageDragHandle <> ImageDragHandle.None AndAlso _resizingImage IsNot Nothing Then
                If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                    ' Use mouse POSITION in screen coordinates, scaled by zoom
                    Dim currentMousePos = Control.MousePosition
                    Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                    ' The stored start point is subtracted from a screen position, so
                    ' _imageResizeStartMouse has to be a screen point. Dividing by the floored
                    ' zoom turns the pixel delta into PDF units.
                    Dim dxScreen As Single = (currentMousePos.X - _imageResizeStartMouse.X) / zoom
                    Dim dyScreen As Single = (currentMousePos.Y - _imageResizeStartMouse.Y) / zoom

                    ' A zero or negative starting size would make the scale ratios below divide by
                    ' zero or flip sign, so the move is ignored.
                    If _imageResizeStartWidth <= 0 OrElse _imageResizeStartHeight <= 0 Then
                        Exit Sub ' Skip if original dimensions are invalid
                    End If

                    ' Variables to hold new values
                    Dim newWidth = _imageResizeStartWidth
                    Dim newHeight = _imageResizeStartHeight
                    Dim newX = _imageResizeStartX
                    Dim newY = _imageResizeStartY

                    Select Case _activeImageDragHandle
                        ' Corner handles keep the aspect ratio: each axis proposes a scale and the
                        ' larger one wins, so the image follows whichever edge was pulled further
                        ' out. Example: for a 200 by 100 image, if width proposes 1.2 and height
                        ' proposes 1.5, the result is 300 by 150.
                        Case ImageDragHandle.TopLeft
                            Dim candidateWidth = _imageResizeStartWidth - dxScreen
                            Dim candidateHeight = _imageResizeStartHeight - dyScreen
                            ' Scale uniformly, using the larger scale factor
                            Dim scaleByWidth = candidateWidth / _imageResizeStartWidth
                            Dim scaleByHeight = candidateHeight / _imageResizeStartHeight
                            Dim scale = Math.Max(scaleByWidth, scaleByHeight)
                            ' Also enforce a minimum on the scale
                            Dim minScale = Math.Max(10.0F / _imageResizeStartWidth, 10.0F / _imageResizeStartHeight)
                            ' The larger floor ratio belongs to the shorter side, so that side
                            ' lands exactly on 10. Example: for a 200 x 100 image the minimum scale
                            ' is 10 / 100. The same floor is repeated in the other three corner cases.
                            scale = Math.Max(minScale, scale)
                            newWidth = _imageResizeStartWidth * scale
                            newHeight = _imageResizeStartHeight * scale
                            ' Opposite corner at bottom-right stays fixed
                            newX = _imageResizeStartX + _imageResizeStartWidth - newWidth
                            newY = _imageResizeStartY + _imageResizeStartHeight - newHeight
                        Case ImageDragHandle.TopRight
                            Dim candidateWidth = _imageResizeStartWidth + dxScreen
                            Dim candidateHeight = _imageResizeStartHeight - dyScreen
                            ' Scale uniformly, using the larger scale factor
                            Dim scaleByWidth = candidateWidth / _imageResizeStartWidth
                            Dim scaleByHeight = candidateHeight / _imageResizeStartHeight
                            Dim scale = Math.Max(scaleByWidth, scaleByHeight)
                            ' Also enforce a minimum on the scale
                            Dim minScale = Math.Max(10.0F / _imageResizeStartWidth, 10.0F / _imageResizeStartHeight)
                            scale = Math.Max(minScale, scale)
                            newWidth = _imageResizeStartWidth * scale
                            newHeight = _imageResizeStartHeight * scale
                            ' Anchor point at bottom-left stays fixed (left and bottom edges don't move)
                            newY = _imageResizeStartY + _imageResizeStartHeight - newHeight
                        Case ImageDragHandle.BottomLeft
                            Dim candidateWidth = _imageResizeStartWidth - dxScreen
                            Dim candidateHeight = _imageResizeStartHeight + dyScreen
                            ' Scale uniformly, using the larger scale factor
                            Dim scaleByWidth = candidateWidth / _imageResizeStartWidth
                            Dim scaleByHeight = candidateHeight / _imageResizeStartHeight
                            Dim scale = Math.Max(scaleByWidth, scaleByHeight)
                            ' Also enforce a minimum on the scale
                            Dim minScale = Math.Max(10.0F / _imageResizeStartWidth, 10.0F / _imageResizeStartHeight)
                            scale = Math.Max(minScale, scale)
                            newWidth = _imageResizeStartWidth * scale
                            newHeight = _imageResizeStartHeight * scale
                            ' Anchor point at top-right stays fixed (right and top edges don't move)
                            newX = _imageResizeStartX + _imageResizeStartWidth - newWidth
                            ' newY stays the same since we're anchoring at top
                        Case ImageDragHandle.BottomRight
                            Dim candidateWidth = _imageResizeStartWidth + dxScreen
                            Dim candidateHeight = _imageResizeStartHeight + dyScreen
                            ' Scale uniformly, using the larger scale factor
                            Dim scaleByWidth = candidateWidth / _imageResizeStartWidth
                            Dim scaleByHeight = candidateHeight / _imageResizeStartHeight
                            Dim scale = Math.Max(scaleByWidth, scaleByHeight)
                            ' Also enforce a minimum on the scale
                            Dim minScale = Math.Max(10.0F / _imageResizeStartWidth, 10.0F / _imageResizeStartHeight)
                            scale = Math.Max(minScale, scale)
                            newWidth = _imageResizeStartWidth * scale
                            newHeight = _imageResizeStartHeight * scale
                            ' Anchor point at top-left stays fixed (left and top edges don't move)
                            ' newX and newY stay the same
                        Case ImageDragHandle.TopCenter
                            ' Resize on TOP edge: pulling UP (negative dy) grows the height
                            newHeight = _imageResizeStartHeight - dyScreen
                            ' Edge handles change one axis only and do not keep the aspect ratio.
                            ' Each has its own floor of 10 on that axis instead of the shared
                            ' scale floor.
                            If newHeight < 10.0F Then newHeight = 10.0F
                            ' Bottom edge stays fixed; Y changes because top edge moves
                            newY = _imageResizeStartY + _imageResizeStartHeight - newHeight
                        Case ImageDragHandle.BottomCenter
                            ' Resize on BOTTOM edge: pulling DOWN (positive dy) grows the height
                            newHeight = _imageResizeStartHeight + dyScreen
                            If newHeight < 10.0F Then newHeight = 10.0F
                            ' Top edge stays fixed (X, Y and width unchanged)
                        Case ImageDragHandle.MiddleLeft
                            ' Resize on LEFT edge: pulling LEFT (negative dx) grows the width
                            newWidth = _imageResizeStartWidth - dxScreen
                            If newWidth < 10.0F Then newWidth = 10.0F
                            ' Anchor point: right edge (Y and height stay fixed, width changes)
                            newX = _imageResizeStartX + _imageResizeStartWidth - newWidth
                        Case ImageDragHandle.MiddleRight
                            ' Resize on RIGHT edge: pulling RIGHT (positive dx) grows the width
                            newWidth = _imageResizeStartWidth + dxScreen
                            If newWidth < 10.0F Then newWidth = 10.0F
                            ' Anchor point: left edge (X and Y stay fixed, width changes)
                    End Select

                    ' Check page bounds and only apply if valid
                    If newX >= 0 AndAlso newY >= 0 _
                        AndAlso newX + newWidth <= _pageSizePdf.Width _
                        AndAlso newY + newHeight <= _pageSizePdf.Height Then
                        ' When the proposed box would cross any page edge, the whole move is
                        ' dropped instead of clamped. The image keeps its last accepted bounds,
                        ' and the cursor update and repaint are skipped for that move.
                        _resizingImage.X = newX
                        _resizingImage.Y = newY
                        _resizingImage.Width = newWidth
                        _resizingImage.Height = newHeight

                        ' Set cursor based on active handle
                        Select Case _activeImageDragHandle
                            Case ImageDragHandle.TopLeft, ImageDragHandle.BottomRight
                                Cursor = Cursors.SizeNWSE
                            Case ImageDragHandle.TopRight, ImageDragHandle.BottomLeft
                                Cursor = Cursors.SizeNESW
                            Case ImageDragHandle.TopCenter, ImageDragHandle.BottomCenter
                                Cursor = Cursors.SizeNS
                            Case ImageDragHandle.MiddleLeft, ImageDragHandle.MiddleRight
                                Cursor = Cursors.SizeWE
                        End Select
                        Invalidate()
                        Exit Sub
                    End If
                End If
            ElseIf _draggingImage IsNot Nothing Then
                If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                    ' Use mouse POSITION directly in screen coordinates for accurate delta calculation
                    Dim currentMousePos = Control.MousePosition
                    ' Image moves read Control.MousePosition, so _imageDragStartMouse must be a
                    ' screen point. The same 3-pixel dead zone as text moves applies, and
                    ' _isDraggingImage latches once it is passed.
                    Dim dxScreen = currentMousePos.X - _imageDragStartMouse.X
                    Dim dyScreen = currentMousePos.Y - _imageDragStartMouse.Y

                    If Not _isDraggingImage Then
                        If Math.Abs(dxScreen) < 3 AndAlso Math.Abs(dyScreen) < 3 Then Exit Sub
                        _isDraggingImage = True
                    End If

                    Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                    Dim dx = dxScreen / zoom
                    Dim dy = dyScreen / zoom

                    Dim newX = _imageDragStartX + dx
                    Dim newY = _imageDragStartY + dy
                    ' The origin is clamped so the image stays on the page, with the upper limit
                    ' floored at 0 for an image larger than the page.
                    Dim maxX = Math.Max(0.0F, _pageSizePdf.Width - _draggingImage.Width)
                    Dim maxY = Math.Max(0.0F, _pageSizePdf.Height - _draggingImage.Height)
                    newX = Math.Max(0.0F, Math.Min(newX, maxX))
                    newY = Math.Max(0.0F, Math.Min(newY, maxY))

                    _draggingImage.X = newX
                    _draggingImage.Y = newY

                    Cursor = Cursors.SizeAll
                    Invalidate()
                    Exit Sub
                End If
            Else
                ' Hover cursors for object handles are requested only when no button is held. A
                ' Nothing result falls through to the checks below.
                If e.Button = MouseButtons.None Then
                    Dim objectHover As Cursor = GetObjectHandleHoverCursor(e.Location)
                    If objectHover IsNot Nothing Then
                        Cursor = objectHover
                        Exit Sub
                    End If
                End If

                ' With no note being dragged, this is the final fallback. The cursor resets to
                ' Default, which clears any handle cursor left from earlier moves once the pointer
                ' leaves those handles.
                If _draggingNote Is Nothing Then
                    Cursor = Cursors.Default
                    Exit Sub
                End If

                If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                    Dim currentMousePos = Control.MousePosition
                    ' Note dragging, like image moving, measures from Control.MousePosition, so
                    ' _dragStartMouse is a screen point. The dead zone, zoom floor and page clamp
                    ' match the free-text move.
                    Dim dx = currentMousePos.X - _dragStartMouse.X
                    Dim dy = currentMousePos.Y - _dragStartMouse.Y

                    If Not _isDraggingNote Then
                        If Math.Abs(dx) < 3 AndAlso Math.Abs(dy) < 3 Then Exit Sub
                        _isDraggingNote = True
                    End If

                    Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
                    Dim dxPdf As Single = dx / zoom
                    Dim dyPdf As Single = dy / zoom

                    Dim newX = _dragStartNoteX + dxPdf
                    Dim newY = _dragStartNoteY + dyPdf
                    ' Example: with page height 792 and note height 100, a computed Y of 750 is
                    ' held at 692.
                    Dim maxX = Math.Max(0.0F, _pageSizePdf.Width - _draggingNote.Width)
                    Dim maxY = Math.Max(0.0F, _pageSizePdf.Height - _draggingNote.Height)
                    newX = Math.Max(0.0F, Math.Min(newX, maxX))
                    newY = Math.Max(0.0F, Math.Min(newY, maxY))

                    _draggingNote.X = newX
                    _draggingNote.Y = newY

                    Cursor = Cursors.SizeAll
                    Invalidate()
                    Exit Sub
                End If
            End If
        End If
    End Sub

#End Region

End Class
