' Handles freehand ink and text markups on a page view. In ink mode, mouse down, move and up
' collect PDF-space points into `_inkPoints`, repaint only the newest segment, and raise
' `InkDrawCompleted` on release. Outside ink mode, the same three handlers select, move or resize
' an existing `InkObject`. They rebuild its strokes from a clone taken at press time, then raise
' `InkMoved` with the before and after strokes. Markups are read from the page's objects, scaled
' by zoom to hit-test and draw them, and one selected markup id with its owning view is kept in
' shared state. The host sets the shared delegate properties, and the view only invokes them.
Imports System.Drawing.Drawing2D

Partial Public Class PdfPageView
    Inherits Control

    ' =============================================================
    '  Handvrije ink-tekening
    ' =============================================================

    Private Function HandleInkMouseDown(e As MouseEventArgs) As Boolean
        ' In ink mode every press returns True, even a non-left button, so no selection logic
        ' runs. A left press starts a new stroke whose first point is already in PDF space.
        ' Capture keeps move and up events arriving when the pointer leaves the control.
        If _inkMode Then
            If e.Button = MouseButtons.Left Then
                _isDrawingInk = True
                _inkPoints.Clear()
                _inkPoints.Add(ScreenToPdfPoint(e.Location))
                Capture = True
                Cursor = Cursors.Cross
                Invalidate()
            End If
            Return True
        End If

        ' Selection needs the left button and no rectangle, line, free-arrow or pan mode.
        ' Returning False leaves the press to other handlers.
        If Not InkSelectionEnabled OrElse e.Button <> MouseButtons.Left OrElse _rectangleMode OrElse _lineMode OrElse _freeArrowMode OrElse _panMode Then Return False

        ' Handles of the already selected ink win over a body hit. The start bounds, start point
        ' and a stroke clone are stored so each move rescales from the original shape rather than
        ' from the previous step.
        Dim selected = GetSelectedInk()
        If selected IsNot Nothing Then
            Dim dragHandle = GetInkHandleAt(selected, e.Location)
            If dragHandle <> RectangleDragHandle.None Then
                _resizingInk = selected
                _inkResizeHandle = dragHandle
                _inkResizeStartBounds = selected.GetBounds()
                _inkResizeStartPdf = ScreenToPdfPoint(e.Location)
                _inkResizeStartStrokes = selected.CloneStrokes()
                Capture = True
                Cursor = GetResizeCursor(dragHandle.ToString())
                Return True
            End If
        End If

        ' Pressing any ink, including the selected one, selects it and arms a move. `_inkMoved`
        ' stays False until the move handler sees the drag pass its threshold.
        Dim ink = FindInkAt(e.Location)
        If ink IsNot Nothing Then
            ClearSelection()
            _selectedInkId = ink.Id
            _movingInk = ink
            _inkMoveStartPdf = ScreenToPdfPoint(e.Location)
            _inkMoveStartStrokes = ink.CloneStrokes()
            _inkMoved = False
            Capture = True
            Cursor = Cursors.SizeAll
            RaiseEvent InkSelected(ink)
            Invalidate()
            Return True
        End If

        ' A press on empty space drops the ink selection and repaints only that ink's area. It
        ' still returns False so other handlers can use the click.
        If _selectedInkId.HasValue Then
            Dim previouslySelected = GetSelectedInk()
            _selectedInkId = Nothing
            RaiseEvent InkSelected(Nothing)
            If previouslySelected IsNot Nothing Then InvalidateInk(previouslySelected)
        End If
        Return False
    End Function

    Private Function HandleInkMouseMove(e As MouseEventArgs) As Boolean
        If _inkMode Then
            If _isDrawingInk Then
                Dim current = ScreenToPdfPoint(e.Location)
                ' The list is never empty here, because the press added the first point before
                ' setting `_isDrawingInk`.
                Dim previous = _inkPoints(_inkPoints.Count - 1)
                Dim zoom = Math.Max(0.1F, _zoomFactor)
                ' A point is kept only after it moves one screen pixel on either axis, measured as
                ' the PDF delta times zoom. At zoom 2, a 0.4 pt step (0.8 px) is skipped, while a
                ' 0.5 pt step (1 px) is added.
                If Math.Abs(current.X - previous.X) * zoom >= 1.0F OrElse
                   Math.Abs(current.Y - previous.Y) * zoom >= 1.0F Then
                    _inkPoints.Add(current)
                    ' Klein gedeelte invalideren voor prestaties.
                    Dim a = InkPdfToScreen(previous)
                    Dim b = InkPdfToScreen(current)
                    ' The padding is half the preview pen width in pixels, rounded up, plus 3 px
                    ' for round caps and antialiasing. For example, width 2 at zoom 1.5 gives 2 +
                    ' 3 = 5 px around the segment.
                    Dim pad As Integer = CInt(Math.Ceiling(InkPreviewWidth * zoom / 2)) + 3
                    Invalidate(Rectangle.FromLTRB(
                        CInt(Math.Floor(Math.Min(a.X, b.X))) - pad,
                        CInt(Math.Floor(Math.Min(a.Y, b.Y))) - pad,
                        CInt(Math.Ceiling(Math.Max(a.X, b.X))) + pad,
                        CInt(Math.Ceiling(Math.Max(a.Y, b.Y))) + pad))
                End If
            End If
            ' In ink mode the move is always consumed, so hover cursors for selection never apply.
            If Cursor IsNot Cursors.Cross Then Cursor = Cursors.Cross
            Return True
        End If

        ' Each move recomputes the strokes from the press-time clone using the total offset since
        ' the press. Invalidating before and after the change repaints both the old and the new
        ' area.
        If _resizingInk IsNot Nothing AndAlso _inkResizeStartStrokes IsNot Nothing Then
            Dim p = ScreenToPdfPoint(e.Location)
            InvalidateInk(_resizingInk)
            _resizingInk.Strokes = ScaleInkStrokes(_inkResizeStartStrokes, _inkResizeStartBounds,
                                                  _inkResizeHandle, p.X - _inkResizeStartPdf.X,
                                                  p.Y - _inkResizeStartPdf.Y)
            InvalidateInk(_resizingInk)
            Return True
        End If

        ' Hovering with no button over a handle of the selected ink shows the matching resize
        ' cursor without starting anything.
        If e.Button = MouseButtons.None AndAlso InkSelectionEnabled AndAlso _selectedInkId.HasValue Then
            Dim selected = GetSelectedInk()
            Dim dragHandle = GetInkHandleAt(selected, e.Location)
            If dragHandle <> RectangleDragHandle.None Then
                Cursor = GetResizeCursor(dragHandle.ToString())
                Return True
            End If
        End If

        If _movingInk IsNot Nothing AndAlso _inkMoveStartStrokes IsNot Nothing Then
            Dim current = ScreenToPdfPoint(e.Location)
            Dim dx As Single = current.X - _inkMoveStartPdf.X
            Dim dy As Single = current.Y - _inkMoveStartPdf.Y
            ' Onder een halve pt: treat als klik om selecties niet kapot te maken bij tremor.
            If Not _inkMoved AndAlso Math.Abs(dx) < 0.5F AndAlso Math.Abs(dy) < 0.5F Then Return True

            ' Once the half-point threshold is passed, `_inkMoved` stays set, so moving back near
            ' the start still updates. Offsetting the original clone by the total dx and dy keeps
            ' repeated moves from drifting.
            InvalidateInk(_movingInk)
            Dim moved As New List(Of List(Of PointF))
            For Each stroke In _inkMoveStartStrokes
                Dim nextStroke As New List(Of PointF)(stroke.Count)
                For Each pt In stroke
                    nextStroke.Add(New PointF(pt.X + dx, pt.Y + dy))
                Next
                moved.Add(nextStroke)
            Next
            _movingInk.Strokes = moved
            _inkMoved = True
            InvalidateInk(_movingInk)
            Return True
        End If

        Return False
    End Function

    Private Function HandleInkMouseUp(e As MouseEventArgs) As Boolean
        If _inkMode Then
            If _isDrawingInk Then
                _isDrawingInk = False
                Capture = False
                ' The stroke is copied first because `_inkPoints` is reused for the next stroke
                ' and cleared right after.
                Dim stroke = New List(Of PointF)(_inkPoints)
                _inkPoints.Clear()
                ' A click without movement gets a second point 0.01 pt to the right, so consumers
                ' always receive at least two points that render as a dot.
                If stroke.Count = 1 Then stroke.Add(New PointF(stroke(0).X + 0.01F, stroke(0).Y))
                RaiseEvent InkDrawCompleted(_pageIndex, stroke)
                Invalidate()
            End If
            Return True
        End If

        ' Resize state is cleared before the event is raised. `InkMoved` fires with the press-time
        ' strokes and a clone of the current ones even if the pointer never moved.
        If _resizingInk IsNot Nothing Then
            Dim ink = _resizingInk
            Dim undoStrokes = _inkResizeStartStrokes
            _resizingInk = Nothing
            _inkResizeStartStrokes = Nothing
            _inkResizeHandle = RectangleDragHandle.None
            Capture = False
            Cursor = Cursors.Default
            If undoStrokes IsNot Nothing Then RaiseEvent InkMoved(ink, undoStrokes, ink.CloneStrokes())
            Invalidate()
            Return True
        End If

        ' Unlike resize, a move reports `InkMoved` only when the threshold was crossed, so a plain
        ' click just selects.
        If _movingInk IsNot Nothing Then
            Dim ink = _movingInk
            Dim undoStrokes = _inkMoveStartStrokes
            Dim moved = _inkMoved
            _movingInk = Nothing
            _inkMoveStartStrokes = Nothing
            _inkMoved = False
            Capture = False
            Cursor = Cursors.Default
            If moved AndAlso undoStrokes IsNot Nothing Then RaiseEvent InkMoved(ink, undoStrokes, ink.CloneStrokes())
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Draws every ink object in page-object order, adding a dashed frame and handles around the
    ''' selected one. The in-progress stroke is drawn last so it appears above finished ink. The
    ''' caller's smoothing mode is restored in `Finally` even if drawing throws.
    ''' </summary>
    Private Sub DrawInkObjects(g As Graphics)
        If _editorPage Is Nothing Then Return
        Dim s = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Try
            For Each obj In _editorPage.Objects
                Dim ink = TryCast(obj, InkObject)
                If ink Is Nothing Then Continue For
                For Each stroke In ink.Strokes
                    DrawInkStroke(g, stroke, ink.LineColor, ink.LineWidth, ink.Opacity)
                Next
                If _selectedInkId.HasValue AndAlso _selectedInkId.Value = ink.Id Then
                    Using selectionPen As New Pen(Color.DodgerBlue, 1.0F)
                        selectionPen.DashStyle = DashStyle.Dash
                        Dim selectionRect = InkScreenBounds(ink)
                        g.DrawRectangle(selectionPen, selectionRect.X, selectionRect.Y, selectionRect.Width, selectionRect.Height)
                    End Using
                    Dim handleSize As Single = GetHandleVisualSize()
                    Using fill As New SolidBrush(Color.White)
                        Using line As New Pen(Color.DodgerBlue, 1.5F)
                            For Each handlePoint In GetInkHandlePoints(ink).Values
                                Dim r As New RectangleF(handlePoint.X - handleSize / 2, handlePoint.Y - handleSize / 2, handleSize, handleSize)
                                g.FillRectangle(fill, r)
                                g.DrawRectangle(line, r.X, r.Y, r.Width, r.Height)
                            Next
                        End Using
                    End Using
                End If
            Next
            If _isDrawingInk AndAlso _inkPoints.Count > 0 Then
                DrawInkStroke(g, _inkPoints, InkPreviewColor, InkPreviewWidth, InkPreviewOpacity)
            End If
        Finally
            g.SmoothingMode = s
        End Try
    End Sub

    Private Sub DrawInkStroke(g As Graphics, stroke As List(Of PointF), strokeColor As Color, strokeWidth As Single, opacity As Integer)
        If stroke Is Nothing OrElse stroke.Count = 0 Then Return
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' Opacity is a percentage clamped to 0–100 and mapped to alpha. For example, 50 gives
        ' 127.5, and `CInt` rounds that to 128.
        Dim alpha As Integer = CInt(Math.Max(0, Math.Min(100, opacity)) / 100 * 255)
        ' Pen width scales with zoom but never drops below 1 px. For example, width 0.5 at zoom 1
        ' still draws 1 px.
        Using strokePen As New Pen(Color.FromArgb(alpha, strokeColor), Math.Max(1.0F, strokeWidth * zoom))
            strokePen.StartCap = LineCap.Round
            strokePen.EndCap = LineCap.Round
            strokePen.LineJoin = LineJoin.Round
            ' A single point becomes a 0.1 px line so the round caps produce a visible dot.
            If stroke.Count = 1 Then
                Dim p = InkPdfToScreen(stroke(0))
                g.DrawLine(strokePen, p.X, p.Y, p.X + 0.1F, p.Y)
                Return
            End If
            Dim points(stroke.Count - 1) As PointF
            For i As Integer = 0 To stroke.Count - 1
                points(i) = InkPdfToScreen(stroke(i))
            Next
            ' One path for the whole polyline lets the round joins apply between segments instead
            ' of drawing separate overlapping lines.
            Using path As New GraphicsPath()
                path.AddLines(points)
                g.DrawPath(strokePen, path)
            End Using
        End Using
    End Sub

    ' =============================================================
    '  Tekst markeren (highlight / underline / strikeout / squiggly)
    ' =============================================================

    ''' <summary>Actieve markup-kind wanneer selectie aanwezig is ('&lt;leeg&gt;' = uit).</summary>
    Public Shared Property MarkupOnSelectKind As String

    ''' <summary>Aangeroepen wanneer de gebruiker iets kiest via menu/toolbar; View daadwerkelijk uitvoeren via undo.</summary>
    Public Shared Property MarkupRequested As Action(Of Integer, List(Of RectangleF), String, String)
    ''' <summary>
    ''' These delegates are shared across every view and called with `?.`, so leaving one unset
    ''' turns that action into a no-op.
    ''' </summary>
    Public Shared Property MarkupSelected As Action(Of TextMarkupObject)
    Public Shared Property MarkupOpenRequested As Action(Of TextMarkupObject)
    Public Shared Property MarkupDeleteRequested As Action(Of TextMarkupObject)
    Public Shared Property MarkupColorChanged As Action(Of TextMarkupObject, Color, Color)
    ''' <summary>
    ''' `Guid.Empty` means no markup is selected. Because the id is shared, at most one markup
    ''' across all views is selected.
    ''' </summary>
    Public Shared ReadOnly Property SelectedMarkupId As Guid
        Get
            Return _selectedMarkupId
        End Get
    End Property

    ''' <summary>
    ''' Resets the shared selection and repaints only the view that showed it, skipping a disposed
    ''' view. It returns early when nothing is selected, so repeated calls are cheap.
    ''' </summary>
    Public Shared Sub ClearMarkupSelectionGlobal()
        If _selectedMarkupId = Guid.Empty Then Return
        _selectedMarkupId = Guid.Empty
        Dim previous = _selectedMarkupView
        _selectedMarkupView = Nothing
        If previous IsNot Nothing AndAlso Not previous.IsDisposed Then previous.Invalidate()
    End Sub

    ''' <summary>
    ''' A view clears the selection only when it owns it, so one page cannot drop a selection shown
    ''' on another.
    ''' </summary>
    Private Sub ClearMarkupSelection()
        If _selectedMarkupView IsNot Me Then Return
        ClearMarkupSelectionGlobal()
    End Sub

    Private Function GetMarkups() As List(Of TextMarkupObject)
        If _editorPage Is Nothing Then Return New List(Of TextMarkupObject)()
        Return _editorPage.Objects.OfType(Of TextMarkupObject)().ToList()
    End Function

    ''' <summary>
    ''' The click is converted to PDF units by dividing by zoom: at zoom 2, (200, 100) becomes (100,
    ''' 50). Markups are scanned last to first so the one drawn on top wins. Each rect is widened by
    ''' 1 pt per side to ease hitting thin lines.
    ''' </summary>
    Private Function HitTestMarkup(clickPoint As Point) As TextMarkupObject
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim pdfPoint = New PointF(clickPoint.X / zoom, clickPoint.Y / zoom)
        Dim markups = GetMarkups()
        For i = markups.Count - 1 To 0 Step -1
            For Each r In markups(i).Rects
                Dim rc = r
                rc.Inflate(1.0F, 1.0F)
                If rc.Contains(pdfPoint) Then Return markups(i)
            Next
        Next
        Return Nothing
    End Function

    Private Sub DrawTextMarkups(g As Graphics)
        Dim markups = GetMarkups()
        If markups.Count = 0 Then Return
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim s = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Try
            For Each m In markups
                Dim markupColor = m.MarkupColor
                For Each r In m.Rects
                    ' PDF-punten naar scherm-pixels schalen.
                    Dim scaled As New RectangleF(r.X * zoom, r.Y * zoom, r.Width * zoom, r.Height * zoom)
                    DrawMarkupLine(g, m.Kind, markupColor, scaled)
                Next
                If m.Id = _selectedMarkupId Then
                    ' The selection outline is drawn per rect, 2 px outside each scaled rectangle.
                    Using sel As New Pen(Color.FromArgb(0, 103, 192), 1.5F)
                        sel.DashStyle = DashStyle.Dash
                        For Each r In m.Rects
                            g.DrawRectangle(sel, r.X * zoom - 2, r.Y * zoom - 2, r.Width * zoom + 4, r.Height * zoom + 4)
                        Next
                    End Using
                End If
            Next
        Finally
            g.SmoothingMode = s
        End Try
    End Sub

    ''' <summary>Tekent streek + alpha-vlak voor de gegeven markup-kind.</summary>
    Public Shared Sub DrawMarkupLine(g As Graphics, kind As String, markupColor As Color, s As RectangleF)
        ' Only these three kinds draw lines. Any other kind, such as a highlight, falls through to
        ' a translucent fill with alpha 110.
        Select Case kind
            Case "Underline"
                ' Line thickness is 7% of the rect height, at least 1 px, placed 6% above the
                ' bottom. For a 20 px rect that is a 1.4 px pen at bottom − 1.2.
                Using pen2 As New Pen(markupColor, Math.Max(1.0F, s.Height * 0.07F))
                    Dim y As Single = s.Bottom - s.Height * 0.06F
                    g.DrawLine(pen2, s.Left, y, s.Right, y)
                End Using
            Case "StrikeOut"
                Using pen2 As New Pen(markupColor, Math.Max(1.0F, s.Height * 0.07F))
                    ' The strike line sits 52% down from the top, just below mid-height.
                    Dim y As Single = s.Top + s.Height * 0.52F
                    g.DrawLine(pen2, s.Left, y, s.Right, y)
                End Using
            ' Builds a zigzag that alternates above and below `yBase` every `freq` px. For a
            ' height of 20: amp 1.2, freq 3, and `yBase` is bottom − 1.8. The 2 px floor on `freq`
            ' guarantees the loop ends.
            Case "Squiggly"
                Using pen2 As New Pen(markupColor, Math.Max(1.0F, s.Height * 0.05F))
                    Dim amp As Single = Math.Max(1.0F, s.Height * 0.06F)
                    Dim freq As Single = Math.Max(2.0F, s.Height * 0.15F)
                    Dim yBase As Single = s.Bottom - amp * 1.5F
                    Dim pts As New List(Of PointF)
                    Dim x As Single = s.Left
                    Dim up As Boolean = True
                    While x <= s.Right
                        pts.Add(New PointF(x, If(up, yBase - amp, yBase + amp)))
                        up = Not up
                        x += freq
                    End While
                    ' A rect narrower than one step yields a single point, and nothing is drawn
                    ' for it.
                    If pts.Count >= 2 Then g.DrawLines(pen2, pts.ToArray())
                End Using
            Case Else
                Using fill As New SolidBrush(Color.FromArgb(110, markupColor))
                    g.FillRectangle(fill, s)
                End Using
        End Select
    End Sub

    Private Function HandleMarkupMouseDown(e As MouseEventArgs) As Boolean
        ' Geen markups in tekst-selectie-modus; dat mechanisme heeft zijn
        ' eigen rechterklik-logica ("Markeer samengevoegd", "Markeer met ...").
        If TextSelectMode OrElse _inkMode Then Return False
        ' The hit test runs before the mode check, so clicking empty space clears the shared
        ' markup selection even while rectangle, line or arrow modes are active.
        Dim hit = HitTestMarkup(e.Location)
        If hit Is Nothing Then
            ClearMarkupSelectionGlobal()
            Return False
        End If
        ' Veld/maatvoering/polygoon selecteren? Markup laten passeren.
        If _rectangleMode OrElse _lineMode OrElse _freeArrowMode Then Return False
        ' `MarkupSelected` fires before the state changes. Clearing first repaints the previous
        ' owner, possibly another page, before this view takes ownership.
        MarkupSelected?.Invoke(hit)
        ClearMarkupSelectionGlobal()
        _selectedMarkupId = hit.Id
        _selectedMarkupView = Me
        Invalidate()
        ' A right click selects and opens the menu. A left double click also asks the host to open
        ' the markup. Any other button only selects.
        If e.Button = MouseButtons.Right Then
            ShowMarkupMenu(hit, e.Location)
            Return True
        End If
        If e.Button = MouseButtons.Left AndAlso e.Clicks >= 2 Then MarkupOpenRequested?.Invoke(hit)
        Return True
    End Function
    Private Sub ApplyMarkupOnSelection(kind As String)
        If String.IsNullOrEmpty(kind) OrElse Not HasTextSelection Then Return
        ' Kopieer de rechthoeken vóór ClearTextSelection; anders raakt de
        ' HasTextSelection/ _textSelRects-toestand verloren.
        Dim rects = New List(Of RectangleF)(_textSelRects)
        ' Neem ook de geselecteerde tekst mee.
        Dim selectedText = GetSelectedPdfText()
        ' The copied rects survive the clear. An empty copy means there is nothing to mark, so no
        ' request is sent.
        ClearTextSelection()
        If rects.Count = 0 Then Return
        ' The view never creates the markup itself. The host gets the page index, the rects, the
        ' selected text and the kind.
        MarkupRequested?.Invoke(_pageIndex, rects, selectedText, kind)
    End Sub
    Private Sub ShowMarkupMenu(markup As TextMarkupObject, clickPoint As Point)
        Dim menu As New ContextMenuStrip()
        Dim swatches As New List(Of Bitmap)
        menu.Items.Add(Localization.Tr("Open Comment"), Nothing, Sub() MarkupOpenRequested?.Invoke(markup))
        Dim colorMenu As New ToolStripMenuItem(Localization.Tr("Color"))
        For Each entry In TextMarkupObject.Palette
            Dim colorName = entry.Item1
            Dim swatchColor = entry.Item2
            ' The swatch bitmaps are collected so they can be disposed together with the menu.
            Dim bmp As New Bitmap(16, 16)
            swatches.Add(bmp)
            Using gg = Graphics.FromImage(bmp)
                Using bh As New SolidBrush(swatchColor) : gg.FillRectangle(bh, 1, 1, 14, 14) : End Using
                gg.DrawRectangle(Pens.Gray, 1, 1, 13, 13)
            End Using
            Dim mi As New ToolStripMenuItem(colorName, bmp)
            ' Colors are compared by ARGB value so a named color and an equal unnamed one still
            ' show as checked.
            mi.Checked = (markup.MarkupColor.ToArgb() = swatchColor.ToArgb())
            ' The old color is read when the item is clicked, and both old and new colors go to
            ' the host.
            AddHandler mi.Click, Sub() MarkupColorChanged?.Invoke(markup, markup.MarkupColor, swatchColor)
            colorMenu.DropDownItems.Add(mi)
        Next
        menu.Items.Add(colorMenu)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(Localization.Pick("Delete " & TextMarkupObject.DisplayName(markup.Kind),
                                         TextMarkupObject.DisplayName(markup.Kind) & " verwijderen"),
                       Nothing, Sub() MarkupDeleteRequested?.Invoke(markup))
        ' The menu and the swatches are owned by this call and disposed only here, through the
        ' deferred call.
        AddHandler menu.Closed, Sub()
                                    ' Released after the item click has been handled.
                                    BeginInvoke(New MethodInvoker(Sub()
                                                                      menu.Dispose()
                                                                      For Each b In swatches
                                                                          b.Dispose()
                                                                      Next
                                                                  End Sub))
                                End Sub
        ' The menu opens at the click point shifted back by `_viewOffset` within this control.
        menu.Show(Me, New Point(clickPoint.X - _viewOffset.X, clickPoint.Y - _viewOffset.Y))
    End Sub

    Public Shared Property CircleDrawn As Action(Of Integer, PointF, PointF)

    ''' <summary>
    ''' A non-empty value means a measurement is being created, and "Radius", "Diameter" and "Angle"
    ''' count as circle modes.
    ''' </summary>
    Public Shared Property MeasureMode As String
    Public Shared Property MeasureDefaults As Func(Of String, MeasureObject)

    Public Shared Property MeasureCreated As Action(Of Integer, String, List(Of PointF))

    Public Shared Property PageScaleProvider As Func(Of Integer, PageScaleObject)

    Public Shared Property CalibrationPicked As Action(Of Integer, PointF, PointF)
    Public Shared Property MeasureSelected As Action(Of MeasureObject)
    Public Shared Property MeasureEditRequested As Action(Of MeasureObject)
    Public Shared Property MeasureDeleteRequested As Action(Of MeasureObject)
    Public Shared Property MeasureOpenCommentRequested As Action(Of MeasureObject)
    Public Shared Property MeasureChanged As Action(Of MeasureObject, MeasureObject)
    Public Shared ReadOnly Property SelectedMeasureId As Guid
        Get
            Return _selectedMeasureId
        End Get
    End Property

    Private Shared ReadOnly Property IsCircleMode As Boolean
        Get
            Return MeasureMode = "Radius" OrElse
                   MeasureMode = "Diameter" OrElse
                   MeasureMode = "Angle"
        End Get
    End Property

    ''' <summary>
    ''' Null and empty both mean no measurement is being created.
    ''' </summary>
    Private Shared ReadOnly Property IsMeasureCreating As Boolean
        Get
            Return Not String.IsNullOrEmpty(MeasureMode)
        End Get
    End Property

    ' ------------------------------------------------------------
    ' Selectie helpers
    ' ------------------------------------------------------------
    Public Shared Sub ClearMeasureSelectionGlobal()
        ' Uses the same ownership pattern as markups: reset the shared id and repaint only the
        ' view that showed it, skipping a disposed view.
        If _selectedMeasureId = Guid.Empty Then Return
        _selectedMeasureId = Guid.Empty
        Dim prev = _selectedMeasureView
        _selectedMeasureView = Nothing
        If prev IsNot Nothing AndAlso Not prev.IsDisposed Then prev.Invalidate()
    End Sub
    Private Sub ClearMeasureSelection()
        If _selectedMeasureView IsNot Me Then Return
        ClearMeasureSelectionGlobal()
    End Sub

    ''' <summary>
    ''' Returns Nothing when no provider is set or the provider throws. Any exception is swallowed,
    ''' so callers must handle Nothing.
    ''' </summary>
    Private Function GetSnapIndexForView() As SnapIndex
        If SnapIndexProvider Is Nothing Then Return Nothing
        Try
            Return SnapIndexProvider.Invoke(_pageIndex)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The pick tolerance is 8 px, scaled up for DPI but never below the 96-DPI size, then
    ''' converted to PDF units by dividing by zoom. For example, 144 DPI at zoom 2 gives 8 × 1.5 / 2
    ''' = 6 pt.
    ''' </summary>
    Private Function PickRadius() As Single
        Return 8.0F * Math.Max(1.0F, Me.DeviceDpi / 96.0F) / Math.Max(0.1F, _zoomFactor)
    End Function

    ''' <summary>
    ''' Projects onto the infinite line through a and b, because t is not clamped, so the result can
    ''' lie beyond the segment. For example, a(0,0), b(10,0) and p(15,3) give t = 1.5 and (15,0).
    ''' When a and b nearly coincide, it returns a.
    ''' </summary>
    Private Shared Function ProjectOnLine(p As PointF, a As PointF, b As PointF) As PointF
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Dim len2 = dx * dx + dy * dy
        If len2 < 0.000001 Then Return a
        Dim t = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len2
        Return New PointF(CSng(a.X + dx * t), CSng(a.Y + dy * t))
    End Function

End Class
