Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Partial Public Class PdfPageView
    Inherits Control

    ''' <summary>Intersection of two line segments (infinite lines) if they are not parallel.</summary>
    Private Shared Function IntersectLines(ByVal a1 As PointF, ByVal b1 As PointF, ByVal a2 As PointF, ByVal b2 As PointF, ByRef hit As PointF) As Boolean
        hit = PointF.Empty
        Dim d1x As Double = b1.X - a1.X
        Dim d1y As Double = b1.Y - a1.Y
        Dim d2x As Double = b2.X - a2.X
        Dim d2y As Double = b2.Y - a2.Y
        Dim cross As Double = d1x * d2y - d1y * d2x
        Dim len1 As Double = Math.Sqrt(d1x * d1x + d1y * d1y)
        Dim len2 As Double = Math.Sqrt(d2x * d2x + d2y * d2y)
        ' Normalizing the cross product by both lengths gives the sine of the angle between the
        ' lines, so the parallel test does not depend on segment length. Below 0.001 (about 0.06°)
        ' the lines count as parallel, and near-zero-length segments are rejected too. On False,
        ' hit stays Empty.
        If len1 < 0.0001 OrElse len2 < 0.0001 OrElse Math.Abs(cross) / (len1 * len2) < 0.001 Then Return False
        ' t is measured along the first line, and the lines are treated as infinite, so the vertex
        ' may lie outside both segments. Example: (0,0)-(2,0) against (1,-1)-(1,1) gives cross 4,
        ' t = 0.5 and hit (1,0).
        Dim t As Double = ((a2.X - a1.X) * d2y - (a2.Y - a1.Y) * d2x) / cross
        hit = New PointF(CSng(a1.X + d1x * t), CSng(a1.Y + d1y * t))
        Return True
    End Function

    ''' <summary>The point of the leg: the picked point, or, if it lies at the vertex, the end (A or B)
    ''' farther from the vertex.</summary>
    Private Shared Function LegPoint(ByVal clicked As PointF, ByVal a As PointF, ByVal b As PointF, ByVal vertex As PointF) As PointF
        Dim dx As Double = clicked.X - vertex.X
        Dim dy As Double = clicked.Y - vertex.Y
        ' A click within 1 page unit of the vertex gives no usable leg direction. In that case the
        ' end of the side farther from the vertex is used instead.
        If Math.Sqrt(dx * dx + dy * dy) >= 1 Then Return clicked
        Dim la As Double = Math.Sqrt((a.X - vertex.X) ^ 2 + (a.Y - vertex.Y) ^ 2)
        Dim lb As Double = Math.Sqrt((b.X - vertex.X) ^ 2 + (b.Y - vertex.Y) ^ 2)
        Return If(la >= lb, a, b)
    End Function

    ''' <summary>Three points on the circle (at 90°/210°/330°).</summary>
    Private Shared Function PointsOnCircle(ByVal center As PointF, ByVal r As Single) As List(Of PointF)
        Dim pts As New List(Of PointF)
        ' The three points are 120° apart. Example: center (0,0) and r = 2 give (0,2), (-1.732,-1)
        ' and (1.732,-1).
        For Each degrees As Double In {90, 210, 330}
            Dim a As Double = degrees * Math.PI / 180
            pts.Add(New PointF(CSng(center.X + Math.Cos(a) * r), CSng(center.Y + Math.Sin(a) * r)))
        Next
        Return pts
    End Function

    ''' <summary>Hover highlight of the pick.</summary>
    Private Sub UpdatePickHover(ByVal p As PointF)
        ' Hover state is reset first, so every early return leaves no stale highlight.
        _hoverLine = Nothing
        _hoverCircleValid = False
        ' Ctrl suppresses the pick highlight, matching TryPickFromDrawing.
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then Return

        Dim index As SnapIndex = GetSnapIndexForView()
        If index Is Nothing Then Return

        ' Angle: possible first side (hover).
        If MeasureMode = "Angle" AndAlso _measurePoints.Count <= 0 Then
            Dim pa, pb As PointF
            If index.FindLineAt(p, PickRadius(), pa, pb) Then _hoverLine = New PointF() {pa, pb}
        End If
    End Sub

    ''' <summary>Direct pick in measure creation: a click on a vector line picks a side of an angle.</summary>
    ''' <returns>True if consumed.</returns>
    Private Function TryPickFromDrawing(ByVal raw As PointF) As Boolean
        ' With Ctrl held, picking is bypassed and the click is left to normal point placement.
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then Return False

        Dim index As SnapIndex = GetSnapIndexForView()
        If index Is Nothing Then
            ' Without a pick base, the click is consumed only while a first side is picked.
            Return _angleLine1 IsNot Nothing
        End If

        If MeasureMode = "Angle" Then
            ' Once points exist, clicks are not taken as line picks.
            If _measurePoints.Count > 0 Then Return False
            ' Angle: the first click picks the first side, the second click the second side; the vertex
            ' is the intersection of the sides.
            Dim p1, p2 As PointF
            Dim onLine As Boolean = index.FindLineAt(raw, PickRadius(), p1, p2)
            If _angleLine1 Is Nothing Then
                If Not onLine Then Return False
                _angleLine1 = New PointF() {p1, p2}
                _angleClick1 = ProjectOnLine(raw, p1, p2)
                Invalidate()
            ElseIf Not onLine Then
                ' A click off any line while waiting for the second side is swallowed, and the
                ' first side stays picked.
                Return True
            Else
                Dim vertex As PointF
                ' For parallel sides, the new line becomes the first side and the user picks
                ' again.
                If Not IntersectLines(_angleLine1(0), _angleLine1(1), p1, p2, vertex) Then
                    ' Parallel: replace the pick.
                    _angleLine1 = New PointF() {p1, p2}
                    _angleClick1 = ProjectOnLine(raw, p1, p2)
                    Invalidate()
                    Return True
                End If
                ' The stored order leg, vertex, leg puts the vertex in the middle of the three
                ' angle points.
                Dim leg1 As PointF = LegPoint(_angleClick1, _angleLine1(0), _angleLine1(1), vertex)
                Dim leg2 As PointF = LegPoint(ProjectOnLine(raw, p1, p2), p1, p2, vertex)
                _measurePoints.Clear()
                _measurePoints.Add(leg1)
                _measurePoints.Add(vertex)
                _measurePoints.Add(leg2)
                ' Starting the rubber band at the click avoids a preview jump to a stale mouse
                ' position.
                _measureMouse = raw
                _angleLine1 = Nothing
                _hoverLine = Nothing
                Invalidate()
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>A circle defined by two points (center = midpoint, r = distance/2).</summary>
    Private Shared Function CircleFromTwoPoints(ByVal kind As String, ByVal p1 As PointF, ByVal p2 As PointF, ByRef center As PointF, ByRef r As Single) As Boolean
        ' The arithmetic is done in Double to limit Single rounding on large page coordinates.
        Dim d As Double = Math.Sqrt((CDbl(p2.X) - CDbl(p1.X)) ^ 2 + (CDbl(p2.Y) - CDbl(p1.Y)) ^ 2)

        center = New PointF((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
        r = CSng(d / 2)

        ' Points closer than 0.5 page units give no circle. Example: (0,0) and (6,8) give center
        ' (3,4) and r = 5.
        Return r > 0.25F
    End Function

    ''' <summary>Highlight of the current pick (angle: first side/circle).</summary>
    Private Sub DrawPickHighlights(ByVal g As Graphics, ByVal scale As Single)
        ' Half-transparent orange, at least 3 pixels wide (4 pixels at 96 DPI, scaled with DPI),
        ' so the line underneath stays visible.
        Using pen As New Pen(Color.FromArgb(150, 255, 110, 0), Math.Max(3F, 4F * DeviceDpi / 96))
            If _angleLine1 IsNot Nothing Then g.DrawLine(pen, Scaled(_angleLine1(0), scale), Scaled(_angleLine1(1), scale))
            If _hoverLine IsNot Nothing Then g.DrawLine(pen, Scaled(_hoverLine(0), scale), Scaled(_hoverLine(1), scale))
            If _hoverCircleValid Then
                g.DrawEllipse(pen,
                    (_hoverCircleCenter.X - _hoverCircleRadius) * scale, (_hoverCircleCenter.Y - _hoverCircleRadius) * scale,
                    _hoverCircleRadius * 2 * scale, _hoverCircleRadius * 2 * scale)
            End If
        End Using
    End Sub

    ''' <summary>True if there is a measure in progress (points or a first angle side).</summary>
    Public ReadOnly Property HasMeasureInProgress As Boolean
        Get
            Return _measurePoints.Count > 0 OrElse _angleLine1 IsNot Nothing
        End Get
    End Property

    ''' <summary>Cancels the measure creation (e.g. by mode change via menu or via clicking away); the
    ''' drawing mode of the view is set back to "None" by the caller.</summary>
    Public Sub CancelMeasureCreation()
        ClearSnapMarker()
        ' This is computed before clearing, so the view repaints only when something visible was
        ' removed.
        Dim changed As Boolean = _measurePoints.Count > 0 OrElse _angleLine1 IsNot Nothing OrElse
            _hoverLine IsNot Nothing OrElse _hoverCircleValid
        _measurePoints.Clear()
        _angleLine1 = Nothing
        _hoverLine = Nothing
        _hoverCircleValid = False
        If changed Then Invalidate()
    End Sub

    ''' <summary>Removes the last point of the measure in progress (e.g. via context menu).</summary>
    ''' <returns>False if there was no point.</returns>
    Public Function RemoveLastMeasurePoint() As Boolean
        ' With only a pending first angle side, undo drops that side.
        If _measurePoints.Count = 0 AndAlso _angleLine1 IsNot Nothing Then
            _angleLine1 = Nothing
            Invalidate()
            Return True
        End If
        ' Outside Angle mode, a circle measure with three points is removed as a whole rather than
        ' point by point.
        If IsCircleMode AndAlso MeasureMode <> "Angle" AndAlso _measurePoints.Count = 3 Then
            _measurePoints.Clear()
            Invalidate()
            Return True
        End If
        If _measurePoints.Count = 0 Then Return False

        _measurePoints.RemoveAt(_measurePoints.Count - 1)
        Invalidate()
        Return True
    End Function

    ''' <summary>Completes the measure creation with the points picked so far; a click that completes the
    ''' measure is swallowed, so that no new selection is added.</summary>
    ''' <returns>True if consumed.</returns>
    Public Function FinishMeasureCreation() As Boolean
        ' Finishing while only a first angle side is picked just drops the side and swallows the
        ' click.
        If _angleLine1 IsNot Nothing AndAlso _measurePoints.Count = 0 Then
            _angleLine1 = Nothing
            Invalidate()
            Return True
        End If
        If _measurePoints.Count = 0 Then Return False

        Dim kind As String = MeasureMode
        Dim needed As Integer
        ' Minimum point counts: Count 1, Area 3, circle and angle kinds 4, every other kind 2.
        Select Case kind
            Case "Count"
                needed = 1
            Case "Area"
                needed = 3
            Case "Radius", "Diameter", "Angle"
                needed = 4
            Case Else
                needed = 2
        End Select

        ' Vertices deduplicated: while measuring, snapping is toggled on/off, probably setting a point
        ' twice accidentally.
        Dim pts As New List(Of PointF)
        For Each m As PointF In _measurePoints
            ' This compares only against the last kept point, using the sum of the X and Y
            ' offsets. Example: (10,10) then (10.2,10.2) differ by 0.4 and the second point is
            ' dropped. A repeat that is not consecutive is kept.
            If pts.Count = 0 OrElse Math.Abs(m.X - pts(pts.Count - 1).X) +
               Math.Abs(m.Y - pts(pts.Count - 1).Y) > 0.5F Then
                pts.Add(m)
            End If
        Next

        ' The points are cleared before the count check, so a measure with too few points is
        ' discarded. The click is still reported as consumed.
        _measurePoints.Clear()
        Invalidate()
        ' Calibrating ("Calibrate") or circle graphic ("CircleDraw") generate no measure objects and can be
        ' closed at any number of points.
        If pts.Count < needed OrElse kind = MeasureModeCalibrate OrElse kind = MeasureModeCircleDraw Then Return True

        ' Handlers receive the deduplicated copy, not _measurePoints.
        If MeasureCreated IsNot Nothing Then MeasureCreated.Invoke(_pageIndex, kind, pts)
        Return True
    End Function

    ''' <summary>The possibly calibrated scale of the current page (Nothing ⇒ no page).</summary>
    Private Function GetPageScaleForView() As PageScaleObject
        If PageScaleProvider Is Nothing Then Return Nothing

        ' Any exception from the provider is treated as no scale, so painting continues.
        Try
            Return PageScaleProvider.Invoke(_pageIndex)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>The object list of the page.</summary>
    Private Function GetMeasures() As List(Of MeasureObject)
        ' With no page, an empty list lets callers iterate without a null check.
        If _editorPage Is Nothing Then Return New List(Of MeasureObject)

        Return _editorPage.Objects.OfType(Of MeasureObject).ToList
    End Function

    ''' <summary>Draws all measures of the view and the object being measured (points and dimension).</summary>
    Private Sub DrawMeasures(ByVal g As Graphics)
        ' Zoom is clamped to at least 0.1, so a zero or negative zoom cannot collapse the drawing.
        Dim scale As Single = Math.Max(0.1F, _zoomFactor)
        Dim oldSmoothingMode As SmoothingMode = g.SmoothingMode
        Dim oldInterpolationMode As TextRenderingHint = g.TextRenderingHint
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        Try
            ' Draw order: stored measures, then the preview, pick highlights and snap marker, so
            ' the interaction feedback stays on top.
            For Each m As MeasureObject In GetMeasures()
                DrawMeasureGraphic(g, m, scale)
                If m.Id = _selectedMeasureId Then
                    DrawMeasureHandles(g, m, scale)
                End If
            Next

            If IsMeasureCreating AndAlso _measurePoints.Count > 0 Then
                DrawMeasurePreview(g, scale)
            End If
            If IsMeasureCreating Then DrawPickHighlights(g, scale)
            DrawSnapMarker(g)
        Finally
            ' Restored in Finally so an exception while drawing does not leave anti-aliasing set
            ' on the shared Graphics.
            g.SmoothingMode = oldSmoothingMode
            g.TextRenderingHint = oldInterpolationMode
        End Try
    End Sub

    ''' <summary>Preview of the measure being created: rubber-band dimension/point to the cursor plus the
    ''' dimension of the measure as finished so far.</summary>
    Private Sub DrawMeasurePreview(ByVal g As Graphics, ByVal scale As Single)
        ' Circle and count points follow the raw cursor; other kinds are constrained relative to
        ' the last placed point. DrawMeasures calls this only with at least one point, so the
        ' index is valid.
        Dim mouse As PointF = If(IsCircleMode OrElse MeasureMode = "Count",
            _measureMouse, ConstrainDimensionPoint(_measurePoints(_measurePoints.Count - 1), _measureMouse))

        ' The list is copied so that adding the cursor point does not alter the points in
        ' progress.
        Dim pts As New List(Of PointF)(_measurePoints)
        pts.Add(mouse)

        If MeasureMode = MeasureModeCircleDraw Then
            ' Circle graphic: circle around the first point through the cursor plus the dashed radius.
            Dim r As Single = CSng(Math.Sqrt((CDbl(mouse.X) - CDbl(pts(0).X)) ^ 2 + (CDbl(mouse.Y) - CDbl(pts(0).Y)) ^ 2))
            Using pen As New Pen(Color.FromArgb(0, 103, 192), 1.5F)
                g.DrawEllipse(pen, (pts(0).X - r) * scale, (pts(0).Y - r) * scale, r * 2 * scale, r * 2 * scale)
            End Using
            Using dash As New Pen(Color.FromArgb(0, 103, 192), 1.0F)
                dash.DashPattern = New Single() {4.0F, 3.0F}
                g.DrawLine(dash, Scaled(pts(0), scale), Scaled(mouse, scale))
            End Using
        ElseIf MeasureMode = MeasureModeCalibrate Then
            ' Calibration has no measure object; only the current line (red).
            Using pen As New Pen(Color.FromArgb(220, 30, 30), 2.0F)
                pen.DashPattern = New Single() {4.0F, 3.0F}
                g.DrawLine(pen, Scaled(pts(0), scale), Scaled(pts(pts.Count - 1), scale))
            End Using
        Else
            ' A temporary object is built on each paint only for drawing; it is never added to the
            ' page.
            Dim measure As MeasureObject = If(MeasureDefaults IsNot Nothing,
                MeasureDefaults.Invoke(MeasureMode), New MeasureObject())
            measure.Kind = MeasureMode
            measure.Points = pts
            Dim pageScale As PageScaleObject = GetPageScaleForView()
            If pageScale IsNot Nothing Then
                measure.ScaleFactor = pageScale.ScaleFactor
                measure.Unit = pageScale.Unit
            End If

            ' Second circle point: preview of the circle through both points and the line between them.
            Dim previewCenter As PointF
            Dim previewRadius As Single
            ' With one point placed, the dashed circle uses the first point and the cursor as the
            ' ends of a diameter.
            If measure.IsCircle AndAlso _measurePoints.Count = 1 AndAlso
               CircleFromTwoPoints(MeasureMode, _measurePoints(0), mouse, previewCenter, previewRadius) Then
                Using pen As New Pen(Color.FromArgb(160, 0, 103, 192), 1.0F)
                    pen.DashPattern = New Single() {4.0F, 3.0F}
                    g.DrawEllipse(pen, (previewCenter.X - previewRadius) * scale, (previewCenter.Y - previewRadius) * scale, previewRadius * 2 * scale, previewRadius * 2 * scale)
                End Using
                Using line As New Pen(measure.LineColor, Math.Max(1.0F, measure.LineWidth * scale))
                    g.DrawLine(line, Scaled(_measurePoints(0), scale), Scaled(mouse, scale))
                End Using
            End If

            If measure.IsCircle AndAlso _measurePoints.Count >= 3 Then
                Dim circleCenter As PointF
                Dim circleRadius As Single
                If measure.TryGetCircle(circleCenter, circleRadius) Then
                    Using pen As New Pen(Color.FromArgb(160, 0, 103, 192), 1.0F)
                        pen.DashPattern = New Single() {4.0F, 3.0F}
                        g.DrawEllipse(pen, (circleCenter.X - circleRadius) * scale, (circleCenter.Y - circleRadius) * scale, circleRadius * 2 * scale, circleRadius * 2 * scale)
                    End Using
                End If
            End If
            DrawMeasureGraphic(g, measure, scale)
        End If

        Using brush As New SolidBrush(Color.FromArgb(0, 103, 192))
            For Each p As PointF In _measurePoints
                ' The point dots are a fixed 6 pixels regardless of zoom.
                g.FillEllipse(brush, p.X * scale - 3, p.Y * scale - 3, 6, 6)
            Next
        End Using
    End Sub

    ''' <summary>Draws the graphic of a measure (points, dimension) in the current zoom onto the page
    ''' view. Does not maintain/reset the graphics state.</summary>
    ''' <param name="g">Graphics of the page view.</param>
    ''' <param name="m">The measure object.</param>
    ''' <param name="scale">Display zoom factor (page unit → view pixel).</param>
    Public Shared Sub DrawMeasureGraphic(ByVal g As Graphics, ByVal m As MeasureObject, ByVal scale As Single)
        If m.IsCount Then
            DrawCountGraphic(g, m, scale)
            Return
        End If

        If m.Points.Count >= 2 Then
            If m.UsesFourPoints Then
                DrawCircleMeasureGraphic(g, m, scale)
                Return
            End If

            Dim pts As PointF() = m.Points.Select(Function(p) Scaled(p, scale)).ToArray()
            Using pen As New Pen(m.LineColor, Math.Max(1.0F, m.LineWidth * scale))
                pen.LineJoin = LineJoin.Round
                If m.IsArea AndAlso pts.Length >= 3 Then
                    ' FillOpacity is a percentage clamped to 0–100 and mapped to alpha 0–255.
                    ' Example: 40 gives 102, and 0 skips the fill.
                    Dim alpha As Integer = CInt(Math.Max(0, Math.Min(100, m.FillOpacity)) * 2.55)
                    If alpha > 0 Then
                        Using brush As New SolidBrush(Color.FromArgb(alpha, m.LineColor))
                            g.FillPolygon(brush, pts)
                        End Using
                    End If
                    g.DrawPolygon(pen, pts)
                Else
                    g.DrawLines(pen, pts)
                End If
            End Using

            If Not m.IsArea Then
                ' Measure end marking: short dash perpendicular to the dimension line at the end points.
                Using tick As New Pen(m.LineColor, Math.Max(1.0F, m.LineWidth * scale))
                    ' Each end tick is oriented by its neighbouring point: the first point toward
                    ' the second, the last toward the second-to-last. With two points, both use
                    ' the same segment.
                    Dim ends As Integer()() = New Integer()() {New Integer() {0, 1}, New Integer() {pts.Length - 1, pts.Length - 2}}
                    For Each pair As Integer() In ends
                        Dim p1 As PointF = pts(pair(0))
                        Dim p2 As PointF = pts(pair(1))
                        Dim dx As Double = p2.X - p1.X
                        Dim dy As Double = p2.Y - p1.Y
                        Dim lenSeg As Double = Math.Sqrt(dx * dx + dy * dy)
                        If lenSeg > 0.001 Then
                            ' Half the tick length is at least 3 pixels. Example: FontSize 12 at
                            ' zoom 1 gives 4.8 pixels.
                            Dim h As Double = Math.Max(3.0, m.FontSize * 0.4 * scale)
                            Dim px As Double = -dy / lenSeg * h
                            Dim py As Double = dx / lenSeg * h
                            g.DrawLine(tick, CSng(p1.X - px), CSng(p1.Y - py), CSng(p1.X + px), CSng(p1.Y + py))
                        End If
                    Next
                End Using
            End If

            DrawMeasureLabel(g, m, scale)
        End If
    End Sub

    ''' <summary>Draws a measure built from its graphic: segments, filled marks and, for circles, a
    ''' center cross.</summary>
    Private Shared Sub DrawCircleMeasureGraphic(ByVal g As Graphics, ByVal m As MeasureObject, ByVal scale As Single)
        Dim gc As PointF, gr As Single
        Dim gv As List(Of PointF()) = Nothing
        Dim pins As List(Of PointF()) = Nothing
        ' Angles are drawable from 3 points; the other kinds here need 4.
        If m.Points.Count >= If(m.IsAngle, 3, 4) AndAlso m.GetGraphic(gv, pins) Then
            Using pen As New Pen(m.LineColor, Math.Max(1.0F, m.LineWidth * scale))
                pen.LineJoin = LineJoin.Round
                For Each seg As PointF() In gv
                    If seg.Length >= 2 Then g.DrawLines(pen, seg.Select(Function(p) Scaled(p, scale)).ToArray())
                Next
            End Using

            Using brush As New SolidBrush(m.LineColor)
                For Each pin As PointF() In pins
                    g.FillPolygon(brush, pin.Select(Function(p) Scaled(p, scale)).ToArray())
                Next
            End Using

            If m.IsCircle AndAlso m.TryGetCircle(gc, gr) Then
                Dim pc As PointF = Scaled(gc, scale)
                ' The center cross uses the same half-length rule as the end ticks.
                Dim cx As Single = Math.Max(3.0F, m.FontSize * 0.4F * scale)
                Using pen As New Pen(m.LineColor, 1.0F)
                    g.DrawLine(pen, pc.X - cx, pc.Y, pc.X + cx, pc.Y)
                    g.DrawLine(pen, pc.X, pc.Y - cx, pc.X, pc.Y + cx)
                End Using
            End If

            DrawMeasureLabel(g, m, scale)
        End If
    End Sub

    ''' <summary>Count markers as circles with a consecutive number; the label shows the total count.</summary>
    Private Shared Sub DrawCountGraphic(ByVal g As Graphics, ByVal m As MeasureObject, ByVal scale As Single)
        If m.Points.Count = 0 Then Return

        Dim rScaled As Single = m.MarkerRadius * scale
        Using ringPen As New Pen(m.LineColor, Math.Max(1.0F, m.LineWidth * scale))
            ' The nearly opaque white fill keeps the numbers readable over the page drawing.
            Using fill As New SolidBrush(Color.FromArgb(225, 255, 255, 255)), text As New SolidBrush(m.LineColor)
                Using font As New Font("Arial", Math.Max(1.0F, m.FontSize * 0.8F * scale), FontStyle.Bold, GraphicsUnit.Pixel)
                    Using fmt As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
                        For i As Integer = 0 To m.Points.Count - 1
                            Dim c As PointF = Scaled(m.Points(i), scale)
                            g.FillEllipse(fill, c.X - rScaled, c.Y - rScaled, rScaled * 2, rScaled * 2)
                            g.DrawEllipse(ringPen, c.X - rScaled, c.Y - rScaled, rScaled * 2, rScaled * 2)
                            ' Numbers are drawn only when the marker radius is at least 5 pixels,
                            ' below which they would not fit.
                            If rScaled >= 5.0F Then
                                g.DrawString((i + 1).ToString(), font, text, c.X, c.Y + 0.5F, fmt)
                            End If
                        Next
                    End Using
                End Using
            End Using
        End Using

        DrawMeasureLabel(g, m, scale)
    End Sub

    ''' <summary>Draws the value text in a box at the label position of the measure.</summary>
    Private Shared Sub DrawMeasureLabel(ByVal g As Graphics, ByVal m As MeasureObject, ByVal scale As Single)
        Dim text As String = m.DisplayText()
        ' Empty text draws no label box at all.
        If text.Length = 0 Then Return

        Dim center As PointF = Scaled(m.LabelCenter(), scale)
        ' The state is saved so the translation and rotation do not leak into later drawing. The
        ' text is centered on the new origin.
        Dim state As GraphicsState = g.Save()
        g.TranslateTransform(center.X, center.Y)
        Dim angle As Single = m.LabelAngle()
        If angle <> 0.0F Then g.RotateTransform(angle)

        Dim origin As PointF = PointF.Empty
        Using font As New Font("Arial", Math.Max(1.0F, m.FontSize * scale), FontStyle.Regular, GraphicsUnit.Pixel)
            Dim size As SizeF = g.MeasureString(text, font)
            ' 2 pixels of horizontal padding on each side of the text.
            Dim rect As New RectangleF(origin.X - size.Width / 2 - 2, origin.Y - size.Height / 2, size.Width + 4, size.Height)
            Using fill As New SolidBrush(Color.FromArgb(215, 255, 255, 255))
                g.FillRectangle(fill, rect)
            End Using

            Using fmt As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoClip}
                Using text_brush As New SolidBrush(m.LineColor)
                    g.DrawString(text, font, text_brush, origin.X, origin.Y, fmt)
                End Using
            End Using
        End Using

        g.Restore(state)
    End Sub

    ''' <summary>Small handles over the picked points of the selected measure (resize handles).</summary>
    Private Sub DrawMeasureHandles(ByVal g As Graphics, ByVal m As MeasureObject, ByVal scale As Single)
        Dim s As Single = DimensionHandleSize()
        Using pen As New Pen(Color.FromArgb(0, 103, 192), 1.5F)
            For Each p As PointF In m.Points
                Dim d As PointF = Scaled(p, scale)
                g.FillRectangle(Brushes.White, d.X - s / 2, d.Y - s / 2, s, s)
                g.DrawRectangle(pen, d.X - s / 2, d.Y - s / 2, s, s)
            Next
        End Using
    End Sub

    ''' <summary>The measure under the location.</summary>
    ''' <param name="location">Location in view pixels.</param>
    ''' <param name="vertex">Index of the picked point of the selected measure (moved directly); otherwise -1.</param>
    ''' <returns>The measure hit; otherwise Nothing.</returns>
    Private Function HitTestMeasure(ByVal location As Point, ByRef vertex As Integer) As MeasureObject
        vertex = -1
        ' This must use the same clamp as DrawMeasures, or hit-testing would no longer line up
        ' with the drawn measures.
        Dim scale As Single = Math.Max(0.1F, _zoomFactor)
        Dim pt As New PointF(CSng(location.X), CSng(location.Y))

        ' Hit tolerance (5 pixels at 96 DPI).
        Dim tol As Single = 5 * Math.Max(1.0F, DeviceDpi / 96.0F)
        Dim handle As Single = DimensionHandleSize()
        Dim measures As List(Of MeasureObject) = GetMeasures()
        ' Measures later in the list are drawn on top, so testing in reverse makes the topmost
        ' measure win.
        For i As Integer = measures.Count - 1 To 0 Step -1
            Dim m As MeasureObject = measures(i)
            ' Measures with too few points to draw cannot be hit.
            If m.Points.Count < If(m.IsCount, 1, 2) Then Continue For

            ' Vertices in the current zoom (view pixels).
            Dim v As PointF() = m.Points.Select(Function(p) Scaled(p, scale)).ToArray()

            ' The resize handles of the selected measure have precedence.
            If m.Id = _selectedMeasureId Then
                For j As Integer = 0 To v.Length - 1
                    ' The hit box reaches a full handle size from the point, while the drawn
                    ' handle reaches only half of it. The grab area is therefore twice as wide as
                    ' the visible square.
                    If Math.Abs(pt.X - v(j).X) <= handle AndAlso Math.Abs(pt.Y - v(j).Y) <= handle Then
                        vertex = j
                        Return m
                    End If
                Next
            End If

            If m.IsCount Then
                ' Consecutive number: just in the circle.
                Dim rad As Single = m.MarkerRadius * scale + tol
                For Each p As PointF In v
                    If (pt.X - p.X) ^ 2 + (pt.Y - p.Y) ^ 2 <= rad * rad Then Return m
                Next
            ElseIf m.UsesFourPoints Then
                ' Measure drawn from its graphic: hit on one of its segments.
                Dim gv As List(Of PointF()) = Nothing
                ' When GetGraphic fails, only the label and area tests below remain.
                If m.GetGraphic(gv, Nothing) Then
                    For Each seg As PointF() In gv
                        Dim sp As PointF() = seg.Select(Function(p) Scaled(p, scale)).ToArray()
                        For j As Integer = 0 To sp.Length - 2
                            If DistanceToSegment(pt, sp(j), sp(j + 1)) <= tol Then Return m
                        Next
                    Next
                End If
            Else
                ' Line chain (closed for areas).
                Dim upper As Integer = If(m.IsArea, v.Length, v.Length - 1) - 1
                For j As Integer = 0 To upper
                    If DistanceToSegment(pt, v(j), v((j + 1) Mod v.Length)) <= tol Then Return m
                Next
            End If

            ' Label info field.
            Dim fld As RectangleF = m.LabelRectangle()
            ' The label rectangle is in page units and scaled here to view pixels.
            Dim screen As New RectangleF(fld.X * scale, fld.Y * scale, fld.Width * scale, fld.Height * scale)
            If screen.Contains(pt) Then Return m

            ' Inside the area polygon.
            If m.IsArea AndAlso v.Length >= 3 Then
                Using path As New GraphicsPath()
                    path.AddPolygon(v)
                    If path.IsVisible(pt) Then Return m
                End Using
            End If
        Next

        Return Nothing
    End Function

End Class
