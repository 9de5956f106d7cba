' Handles mouse input and painting for measurement creation and editing, redaction marks, search
' highlights, point snapping and the shared stamp selection on a page view. Each mouse handler
' returns True when it consumed the event and False to let later handlers see it. Mouse positions
' go to page space through ToPagePoint, and drawing maps page values back by multiplying by the
' zoom factor, floored at 0.1. SnapPagePoint feeds both measurement clicks and vertex drags, and
' it sets the marker that DrawSnapMarker paints and that the drag's mouse-up clears. Results leave
' the view only through shared callback properties, and a Nothing callback skips that step.
Imports System.Drawing.Drawing2D

Partial Public Class PdfPageView
    Inherits Control

#Region "Measure mode"

    ' Id of the selected measurement.
    ' View on which the selected measurement is drawn.

    Private Function HandleMeasureMouseDown(e As MouseEventArgs) As Boolean
        ' While a measurement is being created, every button press is consumed here, so no other
        ' tool reacts to it.
        If IsMeasureCreating Then
            If e.Button = MouseButtons.Right Then
                ' Right-click cancels calibrate and circle-draw, which need exactly two picks, and
                ' finishes every other mode with the points placed so far.
                If MeasureMode = MeasureModeCalibrate OrElse MeasureMode = MeasureModeCircleDraw Then
                    CancelMeasureCreation()
                Else
                    FinishMeasureCreation()
                End If
                Return True
            End If
            If e.Button <> MouseButtons.Left Then Return True

            ' The previous point serves as the constraint origin, except in circle modes and
            ' Count, where points do not chain. SnapAndConstrain then snaps the click and
            ' constrains it against that origin.
            Dim hasOrigin = _measurePoints.Count > 0 AndAlso Not IsCircleMode AndAlso MeasureMode <> "Count"
            Dim pt = SnapAndConstrain(hasOrigin, If(hasOrigin, _measurePoints(_measurePoints.Count - 1), PointF.Empty), ToPagePoint(e.Location))

            If IsCircleMode Then
                ' Before the third point, a click may instead pick geometry from the drawing. When
                ' TryPickFromDrawing accepts it, nothing else happens for this click.
                If _measurePoints.Count < 3 AndAlso TryPickFromDrawing(ToPagePoint(e.Location)) Then Return True
                If MeasureMode <> "Angle" Then
                    If _measurePoints.Count = 1 Then
                        Dim center As PointF
                        Dim radius As Single
                        ' The second click of a circle mode other than Angle turns the two points
                        ' into a circle. The list is replaced by PointsOnCircle's output. If
                        ' CircleFromTwoPoints fails, the first point stays and the view only
                        ' redraws.
                        If CircleFromTwoPoints(MeasureMode, _measurePoints(0), pt, center, radius) Then
                            _measurePoints.Clear()
                            _measurePoints.AddRange(PointsOnCircle(center, radius))
                            _measureMouse = pt
                        End If
                        Invalidate()
                        Return True
                    End If
                    If _measurePoints.Count = 0 Then
                        _measurePoints.Add(pt)
                        _measureMouse = pt
                        Invalidate()
                        Return True
                    End If
                End If
                If _measurePoints.Count > 0 Then
                    Dim last = _measurePoints(_measurePoints.Count - 1)
                    ' A click within 0.5 page units of the last point, summing both axes, is
                    ' dropped so repeated clicks add no duplicate vertex. For example, last
                    ' (10,10) and new (10.2,10.2) give 0.4, so the click is ignored.
                    If Math.Abs(pt.X - last.X) + Math.Abs(pt.Y - last.Y) < 0.5F Then Return True
                End If
                _measurePoints.Add(pt)
                _measureMouse = pt
                ' Circle-mode creation finishes as soon as four or more points are collected.
                If _measurePoints.Count >= 4 Then
                    FinishMeasureCreation()
                Else
                    Invalidate()
                End If
                Return True
            End If

            ' A double-click finishes multi-point modes. The first click of the pair already added
            ' its point, so the second adds none. Calibrate, circle-draw and Count are excluded,
            ' so fast clicks there still place points.
            If e.Clicks >= 2 AndAlso MeasureMode <> MeasureModeCalibrate AndAlso MeasureMode <> MeasureModeCircleDraw AndAlso MeasureMode <> "Count" Then
                FinishMeasureCreation()
                Return True
            End If

            If MeasureMode = "Area" AndAlso _measurePoints.Count >= 3 Then
                Dim first = _measurePoints(0)
                ' An area closes when a click lands within 6 device pixels of its first vertex.
                ' The distance is scaled by DPI and divided by zoom to get page units: at 96 DPI
                ' and zoom 2 that is 3 units, at 192 DPI and zoom 1 it is 12. The closing click is
                ' not added.
                Dim closeTolerance = 6.0F * Math.Max(1.0F, DeviceDpi / 96.0F) / Math.Max(0.1F, _zoomFactor)
                If Math.Abs(pt.X - first.X) <= closeTolerance AndAlso Math.Abs(pt.Y - first.Y) <= closeTolerance Then
                    FinishMeasureCreation()
                    Return True
                End If
            End If

            _measurePoints.Add(pt)
            _measureMouse = pt

            ' In circle-draw mode, the first point is the centre and the second the edge. The list
            ' is cleared and redrawn before the callback runs, so the in-progress preview
            ' disappears either way.
            If MeasureMode = MeasureModeCircleDraw AndAlso _measurePoints.Count >= 2 Then
                Dim center = _measurePoints(0)
                Dim edge = _measurePoints(1)
                _measurePoints.Clear()
                Invalidate()
                Dim radius = CSng(Math.Sqrt(Math.Pow(CDbl(edge.X) - CDbl(center.X), 2.0) + Math.Pow(CDbl(edge.Y) - CDbl(center.Y), 2.0)))
                ' A radius under half a page unit counts as a stray click and fires no callback.
                If radius >= 0.5F AndAlso CircleDrawn IsNot Nothing Then
                    Dim pageHeight = _pageSizePdf.Height
                    ' CircleDrawn gets the two corners of the bounding square, with Y flipped
                    ' against the page height. For height 800, centre (100,100) and radius 10, it
                    ' receives (90,710) and (110,690).
                    CircleDrawn.Invoke(_pageIndex, New PointF(center.X - radius, pageHeight - (center.Y - radius)), New PointF(center.X + radius, pageHeight - (center.Y + radius)))
                End If
                Return True
            ElseIf MeasureMode = MeasureModeCalibrate AndAlso _measurePoints.Count >= 2 Then
                Dim pickA = _measurePoints(0)
                Dim pickB = _measurePoints(1)
                _measurePoints.Clear()
                Invalidate()
                ' Calibration is reported only when the two picks are at least one page unit
                ' apart, summing both axes.
                If Math.Abs(pickB.X - pickA.X) + Math.Abs(pickB.Y - pickA.Y) >= 1.0F AndAlso CalibrationPicked IsNot Nothing Then
                    CalibrationPicked.Invoke(_pageIndex, pickA, pickB)
                End If
                Return True
            Else
                Invalidate()
                Return True
            End If
        End If

        ' Outside creation, text-select, ink and dimension modes leave measurement hits to other
        ' handlers.
        If TextSelectMode OrElse _inkMode OrElse DimensionMode Then Return False

        Dim vertex As Integer
        ' HitTestMeasure returns the measurement under the cursor and a vertex index through
        ' vertex. A negative index means the body was hit, as the drag and cursor code below treat
        ' it.
        Dim hit = HitTestMeasure(e.Location, vertex)
        If hit Is Nothing Then
            ' A press on empty space clears the measurement selection in every view and still
            ' passes the event on.
            ClearMeasureSelectionGlobal()
            Return False
        End If
        ' The drawing tools ignore measurement hits and leave the selection as it was.
        If _rectangleMode OrElse _lineMode OrElse _freeArrowMode Then Return False

        ' Listeners hear of the hit first. Then any selection in other views is cleared and this
        ' view becomes the owner of the new one.
        If MeasureSelected IsNot Nothing Then MeasureSelected.Invoke(hit)
        ClearMeasureSelectionGlobal()
        _selectedMeasureId = hit.Id
        _selectedMeasureView = Me
        Invalidate()

        If e.Button = MouseButtons.Right Then
            ShowMeasureMenu(hit, e.Location)
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return True
        ' A double-click asks for the edit dialog instead of starting a drag.
        If e.Clicks >= 2 Then
            If MeasureEditRequested IsNot Nothing Then MeasureEditRequested.Invoke(hit)
            Return True
        End If

        ' A clone taken before any movement is the fixed base for body drags and vertex
        ' constraints, and MeasureChanged later receives it as the before state. Capture keeps
        ' moves arriving while the cursor is outside the control.
        _draggingMeasure = hit
        _measureDragVertex = vertex
        _measureDragStartMouse = ToPagePoint(e.Location)
        _measureDragBefore = hit.Clone()
        _measureDragMoved = False
        Capture = True
        Return True
    End Function

    Private Function HandleMeasureMouseMove(e As MouseEventArgs) As Boolean
        If IsMeasureCreating Then
            ' During creation, the preview follows the snapped mouse. The angle constraint is
            ' applied only when a click places the point.
            _measureMouse = SnapPagePoint(ToPagePoint(e.Location))
            If IsCircleMode Then UpdatePickHover(ToPagePoint(e.Location))
            Invalidate()
            Cursor = Cursors.Cross
            Return True
        End If

        If _draggingMeasure IsNot Nothing Then
            Dim pt = ToPagePoint(e.Location)
            Dim before = _measureDragBefore
            Dim m = _draggingMeasure
            ' A drag begins only after the mouse moves 3 screen pixels (page delta times zoom) on
            ' an axis, so a plain click only selects. At zoom 2, a 1.4-unit move is 2.8 pixels and
            ' does not start a drag.
            If Not _measureDragMoved AndAlso Math.Abs(pt.X - _measureDragStartMouse.X) * _zoomFactor < 3.0F AndAlso Math.Abs(pt.Y - _measureDragStartMouse.Y) * _zoomFactor < 3.0F Then
                Return True
            End If
            _measureDragMoved = True
            If _measureDragVertex >= 0 AndAlso _measureDragVertex < m.Points.Count Then
                ' The constraint neighbour is the previous vertex. For vertex 0 it is the last
                ' vertex of an area, which closes the ring, or vertex 1 of an open shape. It is
                ' read from the snapshot, not the live points.
                Dim previous = If(_measureDragVertex > 0, _measureDragVertex - 1, If(m.IsArea, m.Points.Count - 1, 1))
                ' Four-point, count and single-point measurements are only snapped, never
                ' angle-constrained.
                m.Points(_measureDragVertex) = If(m.UsesFourPoints OrElse m.IsCount OrElse m.Points.Count < 2, SnapPagePoint(pt), SnapAndConstrain(True, before.Points(previous), pt))
            Else
                ' Body drags add the total offset from the press point to the snapshot points, so
                ' offsets never accumulate across move events.
                Dim dx = pt.X - _measureDragStartMouse.X
                Dim dy = pt.Y - _measureDragStartMouse.Y
                m.Points = before.Points.Select(Function(q) New PointF(q.X + dx, q.Y + dy)).ToList()
            End If
            m.UpdateBounds()
            Invalidate()
            Return True
        End If

        ' Hover feedback runs only with no button held and only outside the modes that own the
        ' pointer.
        If e.Button <> MouseButtons.None OrElse TextSelectMode OrElse _inkMode OrElse DimensionMode Then Return False

        Dim vertex As Integer
        If HitTestMeasure(e.Location, vertex) IsNot Nothing Then
            _measureHover = True
            ' The cursor shows a hand over a vertex and a move cursor over the body.
            Cursor = If(vertex >= 0, Cursors.Hand, Cursors.SizeAll)
            Return True
        End If
        ' The cursor is reset only when this code set it, so cursors chosen by other handlers are
        ' left alone.
        If _measureHover Then
            _measureHover = False
            Cursor = Cursors.Default
        End If
        Return False
    End Function

    Private Function HandleMeasureMouseUp(e As MouseEventArgs) As Boolean
        ' Releases during creation are swallowed, since points are placed on mouse-down.
        If IsMeasureCreating Then Return True
        If _draggingMeasure Is Nothing Then Return False

        Dim m = _draggingMeasure
        _draggingMeasure = Nothing
        _measureDragVertex = -1
        ClearSnapMarker()
        Capture = False
        ' MeasureChanged fires only after a real drag. It receives the edited object together with
        ' its snapshot.
        If _measureDragMoved Then
            _measureDragMoved = False
            If MeasureChanged IsNot Nothing Then MeasureChanged.Invoke(m, _measureDragBefore)
        End If
        Return True
    End Function

    Private Sub ShowMeasureMenu(m As MeasureObject, location As Point)
        Dim menu As New ContextMenuStrip()
        menu.Items.Add(If(m.IsCount, Localization.Pick("Count Properties...", "Eigenschappen telling..."), Localization.Pick("Measurement Properties...", "Eigenschappen meting...")), Nothing, Sub(s, a) MeasureEditRequested?.Invoke(m))
        menu.Items.Add(Localization.Tr("Open Comment"), Nothing, Sub(s, a) MeasureOpenCommentRequested?.Invoke(m))
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(If(m.IsCount, Localization.Pick("Delete Count", "Telling verwijderen"), Localization.Pick("Delete Measurement", "Meting verwijderen")), Nothing, Sub(s, a) MeasureDeleteRequested?.Invoke(m))
        ' Disposal is deferred with BeginInvoke so the menu is not disposed inside its own Closed
        ' event.
        AddHandler menu.Closed, Sub(s, a) BeginInvoke(Sub() menu.Dispose())
        ' The click location is shifted by the view offset before the menu is shown relative to
        ' this control.
        menu.Show(Me, New Point(location.X - _viewOffset.X, location.Y - _viewOffset.Y))
    End Sub

#End Region

#Region "Redaction (zwartlakken)"

    ' While the mode is active a drag on the page draws a redaction mark in
    ' page space; RedactionMarksAdded hands the marks on. Existing marks are
    ' drawn hatched and can be removed via the right-click menu.

    Public Shared Property RedactMode As Boolean
    ''' <summary>
    ''' Returns the redaction marks of a page.
    ''' </summary>
    Public Shared Property RedactionMarksProvider As Func(Of Integer, List(Of RectangleF))
    ''' <summary>
    ''' It receives the page index and the new rectangles in page units.
    ''' </summary>
    Public Shared Property RedactionMarksAdded As Action(Of Integer, List(Of RectangleF))
    Public Shared Property RedactionMarkRemoveRequested As Action(Of Integer, RectangleF)
    Public Shared Property RedactionApplyRequested As Action
    Public Shared Property RedactionClearRequested As Action

    ''' <summary>
    ''' Provider exceptions are swallowed. Callers read Nothing as a page with no marks.
    ''' </summary>
    Private Function GetRedactionMarks() As List(Of RectangleF)
        If RedactionMarksProvider Is Nothing Then Return Nothing
        Try
            Return RedactionMarksProvider.Invoke(_pageIndex)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function HitTestRedactionMark(location As Point, ByRef mark As RectangleF) As Boolean
        Dim marks = GetRedactionMarks()
        If marks Is Nothing Then Return False
        Dim pt = ToPagePoint(location)
        ' The search runs from last to first. Marks are drawn in list order, so the topmost of
        ' overlapping marks wins.
        For i = marks.Count - 1 To 0 Step -1
            If marks(i).Contains(pt) Then
                mark = marks(i)
                Return True
            End If
        Next
        Return False
    End Function

    Private Function HandleRedactMouseDown(e As MouseEventArgs) As Boolean
        Dim mark As RectangleF
        ' Right-click on a mark opens its menu in any mode. Elsewhere, it is consumed only in
        ' redact mode.
        If e.Button = MouseButtons.Right Then
            If HitTestRedactionMark(e.Location, mark) Then
                ShowRedactionMarkMenu(mark, e.Location)
                Return True
            End If
            Return RedactMode
        End If
        If Not RedactMode Then Return False
        ' Only the left button starts a rubber band. Other buttons are consumed without effect
        ' while redact mode is on.
        If e.Button = MouseButtons.Left Then
            _redactStart = ToPagePoint(e.Location)
            _redactCurrent = _redactStart.Value
            Capture = True
            Invalidate()
        End If
        Return True
    End Function

    Private Function HandleRedactMouseMove(e As MouseEventArgs) As Boolean
        If Not RedactMode Then Return False
        Cursor = Cursors.Cross
        If _redactStart.HasValue Then
            _redactCurrent = ToPagePoint(e.Location)
            Invalidate()
        End If
        Return True
    End Function

    Private Function HandleRedactMouseUp(e As MouseEventArgs) As Boolean
        If Not RedactMode Then Return False
        If _redactStart.HasValue Then
            Dim startPt = _redactStart.Value
            Dim endPt = ToPagePoint(e.Location)
            ' The drag state is cleared and the view redrawn before the callback, so the preview
            ' is gone whatever the host does.
            _redactStart = Nothing
            Capture = False
            Invalidate()
            ' The rectangle is normalised, so dragging in any direction gives a positive size.
            Dim rect = RectangleF.FromLTRB(Math.Min(startPt.X, endPt.X), Math.Min(startPt.Y, endPt.Y), Math.Max(startPt.X, endPt.X), Math.Max(startPt.Y, endPt.Y))
            ' Rectangles under 2 page units on either side are discarded. A click without a drag
            ' produces no mark.
            If rect.Width >= 2.0F AndAlso rect.Height >= 2.0F AndAlso RedactionMarksAdded IsNot Nothing Then
                RedactionMarksAdded.Invoke(_pageIndex, New List(Of RectangleF) From {rect})
            End If
        End If
        Return True
    End Function

    Private Sub ShowRedactionMarkMenu(mark As RectangleF, location As Point)
        Dim menu As New ContextMenuStrip()
        Dim removeItem As New ToolStripMenuItem(Localization.Pick("&Remove This Mark", "Deze markering &weghalen"))
        ' The handler captures the mark's value, so removal names the exact rectangle that was
        ' hit.
        AddHandler removeItem.Click, Sub(s, a) RedactionMarkRemoveRequested?.Invoke(_pageIndex, mark)
        Dim applyItem As New ToolStripMenuItem(Localization.Pick("&Apply All Redactions...", "Alle zwartlakkingen &toepassen..."))
        AddHandler applyItem.Click, Sub() RedactionApplyRequested?.Invoke()
        Dim clearItem As New ToolStripMenuItem(Localization.Pick("Remove All &Marks", "Alle markeringen weg&halen"))
        AddHandler clearItem.Click, Sub() RedactionClearRequested?.Invoke()
        menu.Items.AddRange(New ToolStripItem() {applyItem, New ToolStripSeparator(), removeItem, clearItem})
        AddHandler menu.Closed, Sub(s, a) BeginInvoke(Sub() menu.Dispose())
        menu.Show(PointToScreen(location))
    End Sub

    Private Sub RedactTextSelection()
        If Not HasTextSelection Then Return
        ' Each selection rectangle grows by one unit on every side. A 10×5 rect at (20,30) becomes
        ' 12×7 at (19,29). The selection is cleared before the marks are handed on.
        Dim marks = _textSelRects.Select(Function(r) RectangleF.Inflate(r, 1.0F, 1.0F)).ToList()
        ClearTextSelection()
        If marks.Count > 0 AndAlso RedactionMarksAdded IsNot Nothing Then
            RedactionMarksAdded.Invoke(_pageIndex, marks)
        End If
    End Sub

    Private Sub DrawRedactionMarks(g As Graphics)
        Dim marks = GetRedactionMarks()
        Dim zoom = Math.Max(0.1F, _zoomFactor)
        If marks IsNot Nothing AndAlso marks.Count > 0 Then
            ' Saved marks are filled with a translucent black hatch and outlined in red.
            Using hatch As New HatchBrush(HatchStyle.WideUpwardDiagonal, Color.FromArgb(200, 0, 0, 0), Color.FromArgb(150, 0, 0, 0))
                Using border As New Pen(Color.FromArgb(220, 30, 30), 1.5F)
                    For Each r In marks
                        Dim viewRect As New RectangleF(r.X * zoom, r.Y * zoom, r.Width * zoom, r.Height * zoom)
                        g.FillRectangle(hatch, viewRect)
                        g.DrawRectangle(border, viewRect.X, viewRect.Y, viewRect.Width, viewRect.Height)
                    Next
                End Using
            End Using
        End If

        ' The in-progress drag is previewed as a dashed, translucent rectangle, using the same
        ' normalisation as the mouse-up.
        If _redactStart.HasValue Then
            Dim startPt = _redactStart.Value
            Dim endPt = _redactCurrent
            Dim viewRect = RectangleF.FromLTRB(Math.Min(startPt.X, endPt.X) * zoom, Math.Min(startPt.Y, endPt.Y) * zoom, Math.Max(startPt.X, endPt.X) * zoom, Math.Max(startPt.Y, endPt.Y) * zoom)
            Using fill As New SolidBrush(Color.FromArgb(120, 0, 0, 0))
                Using dash As New Pen(Color.FromArgb(220, 30, 30), 1.5F) With {.DashPattern = New Single() {4.0F, 3.0F}}
                    g.FillRectangle(fill, viewRect)
                    g.DrawRectangle(dash, viewRect.X, viewRect.Y, viewRect.Width, viewRect.Height)
                End Using
            End Using
        End If
    End Sub

#End Region

#Region "Search highlights"

    ' Rects in page space of the current search highlights; the current
    ' match is drawn in a stronger tone.

    Public Sub SetSearchHighlights(allRects As List(Of RectangleF), currentRects As List(Of RectangleF))
        ' A redraw happens only when highlights were or will be visible. Nothing arguments become
        ' empty lists, so clearing an empty set skips Invalidate.
        Dim hadAny = _searchRects.Count > 0 OrElse _searchCurrentRects.Count > 0
        _searchRects = If(allRects, New List(Of RectangleF))
        _searchCurrentRects = If(currentRects, New List(Of RectangleF))
        If hadAny OrElse _searchRects.Count > 0 OrElse _searchCurrentRects.Count > 0 Then
            Invalidate()
        End If
    End Sub

    Private Sub DrawSearchHighlights(g As Graphics)
        If _searchRects.Count = 0 AndAlso _searchCurrentRects.Count = 0 Then Return
        Dim zoom = Math.Max(0.1F, _zoomFactor)
        Using fill As New SolidBrush(Color.FromArgb(90, 255, 200, 0))
            For Each r In _searchRects
                ' All matches get 1 pixel of padding. The current match gets 2 pixels plus a
                ' border, so it stands out even when it overlaps another match.
                g.FillRectangle(fill, r.X * zoom - 1.0F, r.Y * zoom - 1.0F, r.Width * zoom + 2.0F, r.Height * zoom + 2.0F)
            Next
        End Using
        Using currentFill As New SolidBrush(Color.FromArgb(120, 255, 120, 0))
            Using border As New Pen(Color.FromArgb(230, 120, 0), 2.0F)
                For Each r In _searchCurrentRects
                    Dim viewRect As New RectangleF(r.X * zoom - 2.0F, r.Y * zoom - 2.0F, r.Width * zoom + 4.0F, r.Height * zoom + 4.0F)
                    g.FillRectangle(currentFill, viewRect)
                    g.DrawRectangle(border, viewRect.X, viewRect.Y, viewRect.Width, viewRect.Height)
                Next
            End Using
        End Using
    End Sub

#End Region

#Region "Snapping"

    Public Shared Property SnapEnabled As Boolean
    Public Shared Property SnapIndexProvider As Func(Of Integer, SnapIndex)

    Private Function SnapPagePoint(p As PointF) As PointF
        _snapMarkerKind = SnapKind.None
        ' The marker is reset first so a stale one is not drawn. Snapping is skipped when
        ' disabled, when no index provider is set, or while Ctrl is held.
        If Not SnapEnabled OrElse SnapIndexProvider Is Nothing OrElse (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Return p
        End If
        Dim index As SnapIndex = Nothing
        Try
            index = SnapIndexProvider.Invoke(_pageIndex)
        Catch ex As Exception
            index = Nothing
        End Try
        If index Is Nothing Then Return p
        ' The tolerance is 8 device pixels converted to page units. At 144 DPI and zoom 1.5, 8 ×
        ' 1.5 / 1.5 gives 8 units.
        Dim tolerance = 8.0F * Math.Max(1.0F, DeviceDpi / 96.0F) / Math.Max(0.1F, _zoomFactor)
        Dim kind As SnapKind = SnapKind.None
        ' FindSnap returns the snapped point and reports its kind through kind. Both are kept for
        ' DrawSnapMarker.
        Dim snapped = index.FindSnap(p, tolerance, kind)
        _snapMarkerKind = kind
        _snapMarker = snapped
        Return snapped
    End Function

    Private Function SnapAndConstrain(hasOrigin As Boolean, origin As PointF, p As PointF) As PointF
        Dim snapped = SnapPagePoint(p)
        If Not hasOrigin Then Return snapped
        Dim constrained = ConstrainDimensionPoint(origin, snapped)
        ' When the constraint moved the point off the snap target, the marker is hidden so it does
        ' not show a spot the point no longer sits on.
        If constrained <> snapped Then
            _snapMarkerKind = SnapKind.None
        End If
        Return constrained
    End Function

    Private Sub ClearSnapMarker()
        ' The view is redrawn only when a marker was actually showing.
        If _snapMarkerKind <> SnapKind.None Then
            _snapMarkerKind = SnapKind.None
            Invalidate()
        End If
    End Sub

    Private Sub DrawSnapMarker(g As Graphics)
        If _snapMarkerKind = SnapKind.None Then Return
        Dim zoom = Math.Max(0.1F, _zoomFactor)
        Dim pt As New PointF(_snapMarker.X * zoom, _snapMarker.Y * zoom)
        ' The marker size scales with DPI but not with zoom, so it stays the same size on screen.
        Dim size = 5.0F * Math.Max(1.0F, DeviceDpi / 96.0F)
        ' The caller's smoothing mode is restored in Finally, even if a draw call throws.
        Dim oldMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Try
            Using markerPen As New Pen(Color.FromArgb(255, 110, 0), 2.0F)
                Select Case _snapMarkerKind
                    Case SnapKind.Endpoint
                        g.DrawRectangle(markerPen, pt.X - size, pt.Y - size, size * 2.0F, size * 2.0F)
                    Case SnapKind.Intersection
                        g.DrawLine(markerPen, pt.X - size, pt.Y - size, pt.X + size, pt.Y + size)
                        g.DrawLine(markerPen, pt.X - size, pt.Y + size, pt.X + size, pt.Y - size)
                    Case SnapKind.Center
                        g.DrawEllipse(markerPen, pt.X - size, pt.Y - size, size * 2.0F, size * 2.0F)
                        g.DrawLine(markerPen, pt.X - size * 1.4F, pt.Y, pt.X + size * 1.4F, pt.Y)
                        g.DrawLine(markerPen, pt.X, pt.Y - size * 1.4F, pt.X, pt.Y + size * 1.4F)
                    Case SnapKind.Midpoint
                        g.DrawPolygon(markerPen, New PointF() {New PointF(pt.X, pt.Y - size), New PointF(pt.X + size, pt.Y + size * 0.8F), New PointF(pt.X - size, pt.Y + size * 0.8F)})
                    ' Any other snap kind gets a small plain circle.
                    Case Else
                        g.DrawEllipse(markerPen, pt.X - size * 0.7F, pt.Y - size * 0.7F, size * 1.4F, size * 1.4F)
                End Select
            End Using
        Finally
            g.SmoothingMode = oldMode
        End Try
    End Sub

#End Region

#Region "Annotation selection (stamps)"

    ' Selection is kept in shared fields, not per PdfPageView instance.

    ' Interaction callbacks.

    Public Shared Property StampSelected As Action(Of StampObject)
    Public Shared Property StampOpenRequested As Action(Of StampObject)
    Public Shared Property StampEditRequested As Action(Of StampObject)
    Public Shared Property StampDeleteRequested As Action(Of StampObject)
    Public Shared Property StampChanged As Action(Of StampObject, StampState)
    ' Id of the selected stamp (Guid.Empty if none).
    Public Shared ReadOnly Property SelectedStampId As Guid
        Get
            ' The value is shared by all views, so only one stamp is selected at a time.
            Return _selectedStampId
        End Get
    End Property
    ' The view on which the selection is drawn.

    Public Shared Sub ClearStampSelectionGlobal()
        ' Nothing is done when no stamp is selected.
        If _selectedStampId = Guid.Empty Then Return
        _selectedStampId = Guid.Empty
        ' The owner is detached before repainting so its redraw no longer shows the selection.
        ' Disposed views are skipped.
        Dim view = _selectedStampView
        _selectedStampView = Nothing
        If view IsNot Nothing AndAlso Not view.IsDisposed Then view.Invalidate()
    End Sub

    Private Sub ClearStampSelection()
        ' The global selection is cleared only when this view owns it, so one view cannot clear a
        ' selection shown in another.
        If ReferenceEquals(_selectedStampView, Me) Then ClearStampSelectionGlobal()
    End Sub

#End Region

End Class
