' Handles a mouse press on one PDF page by trying each interaction in a fixed order, and the first
' branch that claims the press returns. Middle-button panning and the tool-specific handlers go
' first. Left presses then try the drawing modes, drag handles and bodies of already-selected
' objects, and selection of whatever lies under the point. If nothing is hit, the selection is
' cleared. Right presses select the object under the point and raise its context-menu event.
' Selection lives in six nullable id fields, and every branch that assigns one clears the other
' five; drag branches record the starting geometry in fields and set Capture so later mouse
' messages keep arriving at this control.
Partial Public Class PdfPageView
    Inherits Control
    ''' <summary>
    ''' The order of the If blocks below is the priority between overlapping targets, so moving a
    ''' block changes which object wins a press that hits several.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' e is replaced before the base call, so MouseDown subscribers receive the corrected
        ' coordinates too.
        e = FixMouseCoordinates(e)

        MyBase.OnMouseDown(e)

        ' Runs before the editor-page check, so middle-button panning works even when no editor
        ' page is loaded.
        If HandleMiddlePanDown(e) Then
            Return
        End If

        ' With no editor page there are no objects to hit-test, and PageActivated is not raised
        ' either.
        If _editorPage Is Nothing Then
            Return
        End If

        ' Reused twice: first for the selected note in the resize check, later for the note under
        ' the point, which the right-click note branch near the end also reads.
        Dim tempNote As NoteObject

        ' Raised for every button once an editor page exists, before any tool handler can claim
        ' the press.
        RaiseEvent PageActivated(_pageIndex)

        ' OrElse short-circuits, so the handlers run in this order and stop at the first that
        ' returns True; if the redact handler claims the press, the ink handler never sees it.
        If (HandleRedactMouseDown(e) OrElse
            HandleInkMouseDown(e) OrElse
            HandleTextSelectMouseDown(e) OrElse
            HandleMeasureMouseDown(e) OrElse
            HandleDimensionMouseDown(e) OrElse
            HandleStickyMouseDown(e) OrElse
            HandleStampMouseDown(e) OrElse
            HandleMarkupMouseDown(e) OrElse
            HandleFormMouseDown(e)) Then
            Return
        End If

        ' A left-click inside the selected rectangle, away from its resize
        ' handles, starts moving the whole rectangle.
        If e.Button = MouseButtons.Left AndAlso
           Not _rectangleMode AndAlso Not _lineMode AndAlso
           Not _freeArrowMode AndAlso Not _panMode Then
            ' A press on a resize handle is excluded here, so it falls through to the
            ' rectangle-resize branch further down.
            Dim editRect = GetSelectedRectangle()
            If editRect IsNot Nothing AndAlso
               IsPointInsideRectangle(editRect, e.Location) AndAlso
               GetRectangleDragHandle(editRect, e.Location) = RectangleDragHandle.None Then
                ' The grab point in PDF space and the rectangle's original X/Y together form the
                ' move baseline.
                _movingRectangle = editRect
                _rectangleMoveMouseStartPdf = ScreenToPdfPoint(e.Location)
                _rectangleMoveStartX = editRect.X
                _rectangleMoveStartY = editRect.Y
                ' Capture keeps mouse-move and mouse-up messages coming to this control even if
                ' the pointer leaves its bounds mid-drag.
                Capture = True
                Cursor = Cursors.SizeAll
                Return
            End If
        End If

        If _rectangleMode AndAlso e.Button = MouseButtons.Left Then
            ' Start and current are the same PDF point, so the rubber band begins as a zero-size
            ' rectangle.
            _rectangleStartPdf = ScreenToPdfPoint(e.Location)
            _rectangleCurrentPdf = _rectangleStartPdf
            _isDrawingRectangle = True
            Capture = True
            Cursor = Cursors.Cross
            Return
        End If

        If _panMode AndAlso e.Button = MouseButtons.Left Then
            _isPanning = True
            Capture = True
            Cursor = Cursors.SizeAll

            ' The host receives a screen point here, whereas the line-draw event below carries a
            ' page index and a PDF point.
            RaiseEvent PanStarted(PointToScreen(e.Location))

            Return
        End If

        If _lineMode AndAlso e.Button = MouseButtons.Left Then
            ' Same zero-length start as the rectangle tool; the start point is also announced
            ' through LineDrawStarted.
            _lineStartPdf = ScreenToPdfPoint(e.Location)
            _lineCurrentPdf = _lineStartPdf
            _isDrawingLine = True
            Capture = True
            Cursor = Cursors.Cross

            RaiseEvent LineDrawStarted(_pageIndex, _lineStartPdf)

            Return
        End If
        If _freeArrowMode AndAlso e.Button = MouseButtons.Left Then
            ' Unlike line mode, starting a free arrow raises no event.
            _freeArrowStartPdf = ScreenToPdfPoint(e.Location)
            _freeArrowCurrentPdf = _freeArrowStartPdf
            _isDrawingFreeArrow = True
            Capture = True
            Cursor = Cursors.Cross
            Return
        End If
        ' Any visible free arrow's handle can be grabbed, not only the selected one's, and
        ' grabbing it also selects that arrow.
        If e.Button = MouseButtons.Left AndAlso Not _freeArrowMode AndAlso Not _lineMode AndAlso Not _panMode Then
            Dim freeArrowGrabTarget As FreeArrowObject = Nothing
            Dim freeArrowGrabHandle As FreeArrowDragHandle = FreeArrowDragHandle.None

            ' The scan runs from the end of the list, so when handles of two arrows overlap, the
            ' later one wins: with candidates at index 2 and 5, index 5 is tested first and
            ' grabbed.
            For freeArrowIndex As Integer = _editorPage.Objects.Count - 1 To 0 Step -1
                Dim candidateFreeArrow = TryCast(_editorPage.Objects(freeArrowIndex), FreeArrowObject)
                ' Hidden arrows cannot be grabbed even if their handle lies under the point.
                If candidateFreeArrow Is Nothing OrElse Not candidateFreeArrow.IsVisible Then
                    Continue For
                End If

                Dim dragHandle = GetFreeArrowDragHandle(candidateFreeArrow, e.Location)
                If dragHandle <> FreeArrowDragHandle.None Then
                    freeArrowGrabTarget = candidateFreeArrow
                    freeArrowGrabHandle = dragHandle
                    Exit For
                End If
            Next

            If freeArrowGrabTarget IsNot Nothing Then
                _selectedFreeArrowId = freeArrowGrabTarget.Id
                _selectedLineId = Nothing
                _selectedNoteId = Nothing
                _selectedRectangleId = Nothing
                _selectedTextId = Nothing
                _selectedImageId = Nothing

                RaiseEvent FreeArrowSelected(freeArrowGrabTarget)

                _draggingFreeArrow = freeArrowGrabTarget
                _activeFreeArrowDragHandle = freeArrowGrabHandle
                ' Both original endpoints are kept so the drag can be measured against where the
                ' arrow started, whichever handle moves.
                _freeArrowDragStartX1 = freeArrowGrabTarget.StartX
                _freeArrowDragStartY1 = freeArrowGrabTarget.StartY
                _freeArrowDragStartX2 = freeArrowGrabTarget.EndX
                _freeArrowDragStartY2 = freeArrowGrabTarget.EndY

                Capture = True
                Cursor = Cursors.Cross
                Invalidate()

                Return
            End If
        End If

        ' Reached only when no handle was hit above, so a press on an endpoint never becomes a
        ' whole-arrow drag.
        If e.Button = MouseButtons.Left AndAlso Not _freeArrowMode AndAlso Not _lineMode AndAlso Not _panMode AndAlso _selectedFreeArrowId IsNot Nothing Then
            Dim selectedArrow As FreeArrowObject = Nothing
            ' The selected id is resolved by a linear scan; if no arrow with that id remains on
            ' the page, nothing happens here and the press falls through.
            For Each obj As EditorObject In _editorPage.Objects
                Dim candidate = TryCast(obj, FreeArrowObject)
                If candidate IsNot Nothing AndAlso candidate.Id = _selectedFreeArrowId.Value Then
                    selectedArrow = candidate
                    Exit For
                End If
            Next

            If selectedArrow IsNot Nothing Then
                ' Only initiate a whole-shape drag when the click lands on the arrow body.
                Dim bodyHit = FindFreeArrowAtPoint(e.Location)
                ' The drag starts only if the arrow found at the point is the selected one; if
                ' FindFreeArrowAtPoint returns a different arrow, the press falls through to plain
                ' selection below.
                If bodyHit IsNot Nothing AndAlso bodyHit.Id = selectedArrow.Id Then
                    _draggingFreeArrow = selectedArrow
                    _isDraggingWholeFreeArrow = True
                    ' The start mouse point is kept in control coordinates, unlike the rectangle
                    ' move above, which stores a PDF point.
                    _wholeFreeArrowDragStartMouse = e.Location
                    _wholeFreeArrowStartX1 = selectedArrow.StartX
                    _wholeFreeArrowStartY1 = selectedArrow.StartY
                    _wholeFreeArrowStartX2 = selectedArrow.EndX
                    _wholeFreeArrowStartY2 = selectedArrow.EndY
                    Capture = True
                    Cursor = Cursors.SizeAll
                    Return
                End If
            End If
        End If

        ' Pick up an endpoint of the currently-selected line for dragging.
        If e.Button = MouseButtons.Left AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode AndAlso _selectedLineId IsNot Nothing Then
            Dim selectedLine As LineObject = Nothing
            For Each obj As EditorObject In _editorPage.Objects
                Dim candidate = TryCast(obj, LineObject)
                If candidate IsNot Nothing AndAlso candidate.Id = _selectedLineId.Value Then
                    selectedLine = candidate
                    Exit For
                End If
            Next
            If selectedLine IsNot Nothing Then
                ' Any non-None handle starts an endpoint drag with all four original coordinates
                ' recorded.
                Dim handle = GetLineDragHandle(selectedLine, e.Location)
                If handle <> LineDragHandle.None Then
                    _draggingLine = selectedLine
                    _activeLineDragHandle = handle
                    _lineDragStartX1 = selectedLine.StartX
                    _lineDragStartY1 = selectedLine.StartY
                    _lineDragStartX2 = selectedLine.EndX
                    _lineDragStartY2 = selectedLine.EndY
                    Capture = True
                    Cursor = Cursors.Cross
                    Return
                End If
            End If
        End If

        ' Whole-line drag: clicking the body of the selected line moves it
        If e.Button = MouseButtons.Left AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode AndAlso _selectedLineId IsNot Nothing Then
            Dim selectedLine As LineObject = Nothing
            For Each obj As EditorObject In _editorPage.Objects
                Dim candidate = TryCast(obj, LineObject)
                If candidate IsNot Nothing AndAlso candidate.Id = _selectedLineId.Value Then
                    selectedLine = candidate
                    Exit For
                End If
            Next
            If selectedLine IsNot Nothing Then
                Dim bodyHit = FindLineAtPoint(e.Location)
                ' As with free arrows, the body hit must be the selected line itself, or the press
                ' falls through to selection.
                If bodyHit IsNot Nothing AndAlso bodyHit.Id = selectedLine.Id Then
                    _draggingLine = selectedLine
                    _isDraggingWholeLine = True
                    _wholeLineDragStartMouse = e.Location
                    _wholeLineStartX1 = selectedLine.StartX
                    _wholeLineStartY1 = selectedLine.StartY
                    _wholeLineStartX2 = selectedLine.EndX
                    _wholeLineStartY2 = selectedLine.EndY
                    Capture = True
                    Cursor = Cursors.SizeAll
                    Return
                End If
            End If
        End If

        ' Left-click on an arrow's target end starts dragging that end point.
        If e.Button = MouseButtons.Left Then
            ' Checked before the note resize and note body branches, so an arrow end lying over a
            ' note is grabbed instead of the note.
            Dim arrowTarget = FindArrowTargetAtPoint(e.Location)
            If arrowTarget IsNot Nothing Then
                _draggingArrow = arrowTarget
                _dragStartArrowEndX = _draggingArrow.EndX
                _dragStartArrowEndY = _draggingArrow.EndY
                _isDraggingArrowTarget = True
                ' Clears the note resize and note drag state so only the arrow-target drag is
                ' active.
                _activeResizeHandle = NoteResizeHandle.None
                _resizingNote = Nothing
                _draggingNote = Nothing
                _isDraggingNote = False
                _selectedImageId = Nothing
                Cursor = Cursors.Cross
                Capture = True
                Return
            End If
        End If

        If e.Button = MouseButtons.Left Then
            ' Only the selected note's handles are tested, so an unselected note must first be
            ' selected by a plain click.
            tempNote = GetSelectedNote()
            If tempNote IsNot Nothing Then
                Dim hit = GetNoteResizeHandle(tempNote, e.Location)
                If hit <> NoteResizeHandle.None Then
                    _activeResizeHandle = hit
                    _resizingNote = tempNote
                    _resizeStartMouse = e.Location
                    _resizeStartX = tempNote.X
                    _resizeStartY = tempNote.Y
                    _resizeStartWidth = tempNote.Width
                    _resizeStartHeight = tempNote.Height
                    _draggingArrow = Nothing
                    _isDraggingArrowTarget = False
                    _draggingNote = Nothing
                    _isDraggingNote = False
                    _selectedImageId = Nothing
                    ' Only the four corners set a cursor; any other handle value leaves the cursor
                    ' as it was.
                    Select Case hit
                        Case NoteResizeHandle.TopLeft, NoteResizeHandle.BottomRight
                            Cursor = Cursors.SizeNWSE
                        Case NoteResizeHandle.TopRight, NoteResizeHandle.BottomLeft
                            Cursor = Cursors.SizeNESW
                    End Select
                    Capture = True
                    Return
                End If
            End If
        End If

        ' Left-click on an existing free arrow body (not the selected-endpoint grab): select it only.
        If e.Button = MouseButtons.Left AndAlso Not _freeArrowMode AndAlso Not _lineMode AndAlso Not _panMode Then
            Dim clickedFreeArrow = FindFreeArrowAtPoint(e.Location)
            If clickedFreeArrow IsNot Nothing Then
                _selectedFreeArrowId = clickedFreeArrow.Id
                _selectedLineId = Nothing
                _selectedNoteId = Nothing
                _selectedRectangleId = Nothing
                _selectedTextId = Nothing
                _selectedImageId = Nothing

                RaiseEvent FreeArrowSelected(clickedFreeArrow)

                Invalidate()
                Return
            End If
        End If

        ' Left-click on an existing line selects it (does not auto-create).
        If e.Button = MouseButtons.Left AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
            ' Same select-only behaviour for lines: the whole-line drag above starts only once the
            ' line is already selected.
            Dim clickedLine = FindLineAtPoint(e.Location)
            If clickedLine IsNot Nothing Then
                _selectedLineId = clickedLine.Id
                _selectedFreeArrowId = Nothing
                _selectedNoteId = Nothing
                _selectedRectangleId = Nothing
                _selectedTextId = Nothing
                _selectedImageId = Nothing
                RaiseEvent LineSelected(clickedLine)
                Invalidate()
                Return
            End If
        End If

        ' Evaluated for every button so the right-click note branch at the end can reuse the
        ' result.
        tempNote = FindNoteAtPoint(e.Location)
        If e.Button = MouseButtons.Left Then

            If tempNote IsNot Nothing Then
                _selectedNoteId = tempNote.Id
                _selectedLineId = Nothing
                _selectedFreeArrowId = Nothing
                _selectedRectangleId = Nothing
                _selectedTextId = Nothing
                _selectedImageId = Nothing

                RaiseEvent NoteSelected(tempNote)

                ' _isDraggingNote stays False, so the note is only armed for dragging; the start
                ' point is the screen position from MousePosition, not e.Location.
                _draggingNote = tempNote
                _dragStartMouse = MousePosition
                _dragStartNoteX = tempNote.X
                _dragStartNoteY = tempNote.Y
                _isDraggingNote = False
                _draggingArrow = Nothing
                _isDraggingArrowTarget = False
                _activeResizeHandle = NoteResizeHandle.None
                _resizingNote = Nothing
                Cursor = Cursors.SizeAll
                Capture = True
                Invalidate()
                Return
            End If

            If e.Button = MouseButtons.Left Then
                ' Rectangle handles are tested only after notes, so a note lying over a handle
                ' takes the press.
                Dim selectedRect = GetSelectedRectangle()
                If selectedRect IsNot Nothing AndAlso Not _rectangleMode AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
                    Dim grab = GetRectangleDragHandle(selectedRect, e.Location)
                    If grab <> RectangleDragHandle.None Then
                        _resizingRectangle = selectedRect
                        _activeRectangleDragHandle = grab
                        ' The handle's enum name is passed as a string; if no cursor comes back,
                        ' If() falls back to Cross.
                        Dim resizeCursor = GetResizeCursor(grab.ToString())
                        _rectangleResizeStartX = selectedRect.X
                        _rectangleResizeStartY = selectedRect.Y
                        _rectangleResizeStartWidth = selectedRect.Width
                        _rectangleResizeStartHeight = selectedRect.Height
                        Capture = True
                        Me.Cursor = If(resizeCursor, Cursors.Cross)
                        Invalidate()
                        Return
                    End If
                End If
            End If

            ' Image resize: click on a DragHandle of the selected image starts an 8-handle resize.
            If e.Button = MouseButtons.Left AndAlso Not _rectangleMode AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
                ' Only the selected image's handles are tested; the eight handles map to four
                ' cursor shapes by axis.
                Dim selectedImg = GetSelectedImage()
                If selectedImg IsNot Nothing Then
                    Dim grab = GetImageDragHandle(selectedImg, e.Location)
                    If grab <> ImageDragHandle.None Then
                        _resizingImage = selectedImg
                        _activeImageDragHandle = grab
                        ' Image resize and drag baselines use MousePosition in screen coordinates.
                        _imageResizeStartMouse = MousePosition
                        _imageResizeStartX = selectedImg.X
                        _imageResizeStartY = selectedImg.Y
                        _imageResizeStartWidth = selectedImg.Width
                        _imageResizeStartHeight = selectedImg.Height
                        _draggingImage = Nothing
                        _isDraggingImage = False
                        Select Case grab
                            Case ImageDragHandle.TopLeft, ImageDragHandle.BottomRight
                                Cursor = Cursors.SizeNWSE
                            Case ImageDragHandle.TopRight, ImageDragHandle.BottomLeft
                                Cursor = Cursors.SizeNESW
                            Case ImageDragHandle.TopCenter, ImageDragHandle.BottomCenter
                                Cursor = Cursors.SizeNS
                            Case ImageDragHandle.MiddleLeft, ImageDragHandle.MiddleRight
                                Cursor = Cursors.SizeWE
                        End Select
                        Capture = True
                        Invalidate()
                        Return
                    End If
                End If
            End If

            ' Image click + drag: click on an existing image selects it and initiates a potential drag.
            If e.Button = MouseButtons.Left AndAlso Not _rectangleMode AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
                ' Selects the image and arms a drag without flagging it as started, and clears any
                ' pending image resize.
                Dim hitImg = FindImageAtPoint(e.Location)
                If hitImg IsNot Nothing Then
                    _selectedImageId = hitImg.Id
                    _selectedTextId = Nothing
                    _selectedNoteId = Nothing
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedRectangleId = Nothing
                    _activeImageDragHandle = ImageDragHandle.None
                    _resizingImage = Nothing
                    _draggingImage = hitImg
                    _isDraggingImage = False
                    _imageDragStartMouse = MousePosition
                    _imageDragStartX = hitImg.X
                    _imageDragStartY = hitImg.Y
                    Capture = True
                    RaiseEvent ImageSelected(hitImg)
                    Invalidate()
                    Return
                End If
            End If

            ' Rectangle click: select the rectangle under the cursor.
            If e.Button = MouseButtons.Left AndAlso Not _rectangleMode AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
                ' Explicit rectangles are only selected here; no move starts, unlike the
                ' auto-shape branch below.
                Dim hitRect = FindRectangleAtPoint(e.Location)
                If hitRect IsNot Nothing Then
                    _selectedRectangleId = hitRect.Id
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedNoteId = Nothing
                    _selectedTextId = Nothing
                    _selectedImageId = Nothing
                    RaiseEvent RectangleSelected(hitRect)
                    Invalidate()
                    Return
                End If
            End If

            ' text corner-resize grab wins over start-new-text; checked before empty-area selection.
            If e.Button = MouseButtons.Left AndAlso Not _rectangleMode AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
                ' Tested before the text body hit so a handle lying on the text's own edge resizes
                ' rather than drags.
                Dim selectedText = GetSelectedText()
                If selectedText IsNot Nothing Then
                    Dim grab = GetTextDragHandle(selectedText, e.Location)
                    If grab <> TextDragHandle.None Then
                        _resizingText = selectedText
                        _activeTextDragHandle = grab
                        _textResizeStartMouse = e.Location
                        _textResizeStartX = selectedText.X
                        _textResizeStartY = selectedText.Y
                        _textResizeStartWidth = selectedText.Width
                        _textResizeStartHeight = selectedText.Height
                        _draggingText = Nothing
                        _isDraggingText = False
                        Select Case grab
                            Case TextDragHandle.TopLeft, TextDragHandle.BottomRight
                                Cursor = Cursors.SizeNWSE
                            Case TextDragHandle.TopRight, TextDragHandle.BottomLeft
                                Cursor = Cursors.SizeNESW
                            Case TextDragHandle.TopCenter, TextDragHandle.BottomCenter
                                Cursor = Cursors.SizeNS
                            Case TextDragHandle.MiddleLeft, TextDragHandle.MiddleRight
                                Cursor = Cursors.SizeWE
                        End Select
                        Capture = True
                        Invalidate()
                        Return
                    End If
                End If
            End If

            ' Text left-click-and-drag (mirrors the image-drag block above).
            If e.Button = MouseButtons.Left AndAlso Not _rectangleMode AndAlso Not _lineMode AndAlso Not _freeArrowMode AndAlso Not _panMode Then
                Dim hitText = FindTextAtPoint(e.Location)
                If hitText IsNot Nothing Then
                    _selectedTextId = hitText.Id
                    _selectedNoteId = Nothing
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedRectangleId = Nothing
                    _selectedImageId = Nothing
                    _activeTextDragHandle = TextDragHandle.None
                    _resizingText = Nothing
                    _draggingText = hitText
                    _isDraggingText = False
                    ' The text drag baseline is the press point converted to screen coordinates,
                    ' matching the screen-space baselines used for notes and images.
                    _textDragStartMouse = PointToScreen(e.Location)
                    _textDragStartX = hitText.X
                    _textDragStartY = hitText.Y
                    Capture = True
                    RaiseEvent TextSelected(hitText)
                    Invalidate()
                    Return
                End If
            End If

            ' No explicit-rectangle row covers this point. Try the
            ' auto-shape fall-back (mouse-up detected rectangle / circle).
            Dim hitAuto = FindShapeContainingPoint(e.Location)
            If hitAuto IsNot Nothing Then
                _selectedRectangleId = hitAuto.Id
                _selectedLineId = Nothing
                _selectedFreeArrowId = Nothing
                _selectedNoteId = Nothing
                _selectedTextId = Nothing
                _selectedImageId = Nothing
                ' Begin a rect/circle move-drag in lockstep with selection.
                _movingRectangle = hitAuto
                _rectangleMoveMouseStartPdf = ScreenToPdfPoint(e.Location)
                _rectangleMoveStartX = hitAuto.X
                _rectangleMoveStartY = hitAuto.Y
                Capture = True
                Cursor = Cursors.SizeAll
                RaiseEvent RectangleSelected(hitAuto)
                Invalidate()
                Return
            End If

            ' Nothing was hit: all six selection ids are cleared before SelectionCleared is
            ' raised, so handlers see an empty selection.
            _selectedNoteId = Nothing
            _selectedLineId = Nothing
            _selectedFreeArrowId = Nothing
            _selectedRectangleId = Nothing
            _selectedTextId = Nothing
            _selectedImageId = Nothing
            RaiseEvent SelectionCleared()
            ' Resets the pending note, arrow-target, note-resize, free-arrow handle, line and
            ' image drag state listed here.
            _draggingNote = Nothing
            _isDraggingNote = False
            _draggingArrow = Nothing
            _isDraggingArrowTarget = False
            _activeResizeHandle = NoteResizeHandle.None
            _resizingNote = Nothing
            _draggingFreeArrow = Nothing
            _activeFreeArrowDragHandle = FreeArrowDragHandle.None
            _draggingLine = Nothing
            _activeLineDragHandle = LineDragHandle.None
            _isDraggingWholeLine = False
            _draggingImage = Nothing
            _isDraggingImage = False
            Cursor = Cursors.Default
            Invalidate()

            ' Raised last, after the selection is cleared and a repaint requested, with the point
            ' in control coordinates.
            RaiseEvent PdfPointClicked(_pageIndex, e.Location)
        Else

            ' Image right-click: select the image and raise the image-specific context-menu request.
            If e.Button = MouseButtons.Right Then
                Dim imgMenu = FindImageAtPoint(e.Location)
                If imgMenu IsNot Nothing Then
                    _selectedImageId = imgMenu.Id
                    _selectedTextId = Nothing
                    _selectedNoteId = Nothing
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedRectangleId = Nothing
                    RaiseEvent ImageSelected(imgMenu)
                    Invalidate()
                    ' Selection is raised and a repaint requested before the menu request, so the
                    ' host sees the image already selected.
                    RaiseEvent ImageContextMenuRequested(imgMenu, PointToScreen(e.Location))
                    Return
                End If
            End If

            ' Right-click selection + context menu for a free arrow keeps precedence over rectangle handling.
            If e.Button = MouseButtons.Right Then
                Dim rightClickFreeArrow = FindFreeArrowAtPoint(e.Location)
                If rightClickFreeArrow IsNot Nothing Then
                    _selectedFreeArrowId = rightClickFreeArrow.Id
                    _selectedLineId = Nothing
                    _selectedNoteId = Nothing
                    _selectedRectangleId = Nothing
                    _selectedTextId = Nothing
                    _selectedImageId = Nothing

                    RaiseEvent FreeArrowSelected(rightClickFreeArrow)

                    Invalidate()

                    ' Raised after FreeArrowSelected, so the menu opens with the arrow already
                    ' selected.
                    RaiseEvent FreeArrowContextMenuRequested(rightClickFreeArrow, PointToScreen(e.Location))

                    Return
                End If
            End If


            If e.Button = MouseButtons.Right Then
                Dim rightClickLine = FindLineAtPoint(e.Location)
                If rightClickLine IsNot Nothing Then
                    _selectedLineId = rightClickLine.Id
                    _selectedFreeArrowId = Nothing
                    _selectedNoteId = Nothing
                    _selectedRectangleId = Nothing
                    _selectedTextId = Nothing
                    _selectedImageId = Nothing
                    RaiseEvent LineSelected(rightClickLine)
                    Invalidate()
                    ' As with the other branches, the line is selected before its context-menu
                    ' event is raised.
                    RaiseEvent LineContextMenuRequested(rightClickLine, PointToScreen(e.Location))
                    Return
                End If
            End If
            If e.Button = MouseButtons.Right Then
                Dim rightClickRect = FindRectangleAtPoint(e.Location)
                If rightClickRect IsNot Nothing Then
                    _selectedRectangleId = rightClickRect.Id
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedNoteId = Nothing
                    _selectedTextId = Nothing
                    _selectedImageId = Nothing
                    RaiseEvent RectangleSelected(rightClickRect)
                    Invalidate()
                    ' The rectangle is selected before RectangleContextMenuRequested is raised.
                    RaiseEvent RectangleContextMenuRequested(rightClickRect, PointToScreen(e.Location))
                    Return
                End If
            End If


            If e.Button = MouseButtons.Right Then
                Dim rightClickText = FindTextAtPoint(e.Location)
                If rightClickText IsNot Nothing Then
                    _selectedTextId = rightClickText.Id
                    _selectedNoteId = Nothing
                    _selectedLineId = Nothing
                    _selectedFreeArrowId = Nothing
                    _selectedRectangleId = Nothing
                    _selectedImageId = Nothing
                    RaiseEvent TextSelected(rightClickText)
                    Invalidate()
                    ' The text object is selected before TextContextMenuRequested is raised.
                    RaiseEvent TextContextMenuRequested(rightClickText, PointToScreen(e.Location))
                    Return
                End If
            End If

            ' tempNote comes from the FindNoteAtPoint call above; notes open their menu through
            ' ShowNoteContextMenu with the control-space point rather than through an event.
            If e.Button = MouseButtons.Right AndAlso tempNote IsNot Nothing Then
                _selectedNoteId = tempNote.Id
                _selectedLineId = Nothing
                _selectedFreeArrowId = Nothing
                _selectedRectangleId = Nothing
                _selectedTextId = Nothing
                _selectedImageId = Nothing
                RaiseEvent NoteSelected(tempNote)
                Invalidate()
                ShowNoteContextMenu(tempNote, e.Location)
                Return
            End If

            ' Right-click on empty canvas (no object hit) lands here. Forward to the host
            ' so the page context menu can render. Height > 0 is required to compute
            ' the normalized Y fraction; if no handler is connected the request is dropped.
            If e.Button = MouseButtons.Right AndAlso PageContextMenuRequested IsNot Nothing AndAlso Height > 0 Then
                ' e.Y is divided by Height and clamped to 0..1; with Height 800, e.Y 200 gives
                ' 0.25, and e.Y of -10 or 900 clamps to 0 or 1.
                Dim normalizedY = CSng(Math.Max(0.0, Math.Min(1.0, e.Y / CDbl(Height))))
                PageContextMenuRequested.Invoke(_pageIndex, normalizedY, PointToScreen(e.Location))
            End If
        End If
    End Sub
End Class
