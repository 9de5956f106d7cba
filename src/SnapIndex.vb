''' <summary>
''' Rasterrad-index över PDF-linjer för magnetisk snapping och
''' markering av enskilda linjer i PDFEditorn.
''' Segment lagras platt: {x1, y1, x2, y2, [kurvpunkter...]}
''' </summary>
Public Class SnapIndex
    ''' <summary>
    ''' Side of a square grid cell in the segments' own coordinate units. A point (35, -3) falls in
    ''' cell (2, -1) because Math.Floor rounds negative values down.
    ''' </summary>
    Private Const CellSize As Single = 16.0F

    ''' <summary>
    ''' Each entry is one flat segment array. Its position in this list is the index stored in _grid
    ''' and returned by NearestSegment, so the list must not be reordered after construction.
    ''' </summary>
    Private ReadOnly _segments As List(Of Single())
    ''' <summary>
    ''' Maps a packed cell key to the indices of every segment whose sampled chord touches that
    ''' cell.
    ''' </summary>
    Private ReadOnly _grid As New Dictionary(Of Long, List(Of Integer))()
    ''' <summary>
    ''' Maps a packed cell key to the deduplicated curve centres lying in that cell. FindSnap
    ''' searches these before any segment.
    ''' </summary>
    Private ReadOnly _centers As New Dictionary(Of Long, List(Of PointF))()

    Public Sub New(ByVal segments As List(Of Single()))
        ' A Nothing argument yields an empty index, so every later query finds no candidates.
        _segments = If(segments, New List(Of Single())())
        ' This set is shared across all segments, so two arcs of the same circle contribute only
        ' one centre.
        Dim seen As New HashSet(Of String)()
        For i As Integer = 0 To _segments.Count - 1
            ' Segments are added in ascending index order, which AddCell relies on when it skips
            ' duplicates by checking only the last entry.
            AddToGrid(i)
            Dim s As Single() = _segments(i)
            ' Only arrays with at least four curve points (twelve values) are tested, because
            ' AddCenter reads indices 4 through 11.
            If s.Length >= 12 Then AddCenter(s, seen)
        Next
    End Sub

    ''' <summary>När en kurva har kurvpunkter -> registrera krökningens
    '''  cirkelcentrum som snäppunkt, men bara om cirkeln genom de tre första
    '''  kurvpunkterna även går genom den fjärde. Varje centrum läggs bara in en gång.</summary>
    Private Sub AddCenter(ByVal s As Single(), ByVal seen As HashSet(Of String))
        Dim c As PointF, r As Single
        If Not FitCircle(New PointF(s(4), s(5)), New PointF(s(6), s(7)), New PointF(s(8), s(9)), c, r) Then Return
        ' Radii outside 0.5 to 5000 are discarded even when FitCircle accepted them.
        If r < 0.5F OrElse r > 5000.0F Then Return           ' ej en verklig krökning
        ' Den fjärde kurvpunkten måste ligga på cirkeln, annars är det ingen
        ' sann cirkelbåge och centrumet blir ingen magnet.
        Dim d As Double = Math.Abs(Math.Sqrt(Dist2(New PointF(s(10), s(11)), c)) - r)
        ' The tolerance scales with the radius: r = 100 allows 0.5 units, while r = 4 falls back
        ' to the 0.05 floor.
        If d > Math.Max(0.05, r * 0.005) Then Return

        ' The key rounds each coordinate to twentieths, so centres (10.02, 5) and (10.01, 5) both
        ' become "200:100" and the second is dropped. Invariant culture keeps the text independent
        ' of the user's decimal separator.
        Dim k As String = Math.Round(CDbl(c.X * 20)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" & _
                          Math.Round(CDbl(c.Y * 20)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        If Not seen.Add(k) Then Return
        ' The centre is stored in the grid cell that contains it, not in the cells occupied by the
        ' segment.
        Dim cell As Long = CellKey(CInt(Math.Floor(c.X / CellSize)), CInt(Math.Floor(c.Y / CellSize)))
        Dim lst As List(Of PointF) = Nothing
        If Not _centers.TryGetValue(cell, lst) Then
            lst = New List(Of PointF)()
            _centers(cell) = lst
        End If
        lst.Add(c)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _segments.Count
        End Get
    End Property

    Private Shared Function CellKey(ByVal cx As Integer, ByVal cy As Integer) As Long
        ' Packs cx into the high 32 bits and cy into the low 32. The mask stops a negative cy from
        ' sign-extending over cx, so cy = -1 contributes only 0xFFFFFFFF.
        Return (CLng(cx) << 32) Xor (CLng(cy) And 4294967295L)
    End Function

    ''' <summary>Uppdela ett segment i cellrader genom att walka längs det.</summary>
    Private Sub AddToGrid(ByVal index As Integer)
        Dim s As Single() = _segments(index)
        ' Only the straight chord from (x1, y1) to (x2, y2) is rasterised; curve points do not
        ' affect which cells a segment occupies.
        Dim len As Double = Math.Sqrt(Math.Pow(s(2) - s(0), 2) + Math.Pow(s(3) - s(1), 2))
        Dim sampleStep As Double = 8.0
        ' Samples are at most 8 units apart, half a cell, so no cell along the chord is skipped. A
        ' 20-unit segment gives n = 3 and four samples at t = 0, 1/3, 2/3 and 1; a zero-length
        ' segment still gives n = 1.
        Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(len / sampleStep)))
        Dim lastKey As Long = Long.MinValue
        Dim lastCx As Integer = 0
        Dim lastCy As Integer = 0
        For i As Integer = 0 To n
            Dim tF As Double = CDbl(i) / n
            Dim x As Double = s(0) + (s(2) - s(0)) * tF
            Dim y As Double = s(1) + (s(3) - s(1)) * tF
            Dim cx As Integer = CInt(Math.Floor(x / CellSize))
            Dim cy As Integer = CInt(Math.Floor(y / CellSize))
            Dim key As Long = CellKey(cx, cy)
            ' Consecutive samples in the same cell add nothing new.
            If key = lastKey Then Continue For
            ' A diagonal step between samples may cut the corner of a neighbouring cell, so both
            ' cells beside the step are registered as well.
            If lastKey <> Long.MinValue AndAlso cx <> lastCx AndAlso cy <> lastCy Then
                AddCell(CellKey(lastCx, cy), index)
                AddCell(CellKey(cx, lastCy), index)
            End If
            lastKey = key
            lastCx = cx
            lastCy = cy
            AddCell(key, index)
        Next
    End Sub

    ''' <summary>
    ''' Creates a cell's list on first use. The last-entry check is enough to avoid duplicates
    ''' because all cells of one segment are filled before the next index starts.
    ''' </summary>
    Private Sub AddCell(ByVal key As Long, ByVal index As Integer)
        Dim lst As List(Of Integer) = Nothing
        If Not _grid.TryGetValue(key, lst) Then
            lst = New List(Of Integer)()
            _grid(key) = lst
        End If
        If lst.Count = 0 OrElse lst(lst.Count - 1) <> index Then lst.Add(index)
    End Sub

    ''' <summary>Hitta snäppunkt vid en muspunkt. Prioritering:
    '''  kurvcentrum > ändpunkt/korsning > mittpunkt > linjepunkt.</summary>
    Public Function FindSnap(ByVal p As PointF, ByVal radius As Single, ByRef kind As SnapKind) As PointF
        kind = SnapKind.None
        ' An empty index or a non-positive radius leaves kind as None and returns the mouse point
        ' unchanged.
        If _segments.Count = 0 OrElse radius <= 0 Then Return p

        ' Kurvcentrum — snäpp till cirkelns mittpunkt om musen är nära nog.
        ' Har förtur framför ändpunkter.
        Dim bestC As PointF = p
        ' Starting from radius squared limits matches to the circle around p. Because the test
        ' uses <=, a later centre at exactly equal distance replaces the earlier one.
        Dim bestCd2 As Double = CDbl(radius) * radius
        Dim gotOne As Boolean = False
        ' The searched cells cover the square that bounds the radius circle: p = (20, 20) with
        ' radius 10 gives cells 0..1 on each axis, four cells in all.
        Dim c0x As Integer = CInt(Math.Floor((p.X - radius) / CellSize))
        Dim c1x As Integer = CInt(Math.Floor((p.X + radius) / CellSize))
        Dim c0y As Integer = CInt(Math.Floor((p.Y - radius) / CellSize))
        Dim c1y As Integer = CInt(Math.Floor((p.Y + radius) / CellSize))
        For cx As Integer = c0x To c1x
            For cy As Integer = c0y To c1y
                Dim cl As List(Of PointF) = Nothing
                If _centers.TryGetValue(CellKey(cx, cy), cl) Then
                    For Each ctr In cl
                        Dim d2 As Double = Dist2(p, ctr)
                        If d2 <= bestCd2 Then
                            bestCd2 = d2
                            bestC = ctr
                            gotOne = True
                        End If
                    Next
                End If
            Next
        Next
        If gotOne Then
            kind = SnapKind.Center
            Return bestC
        End If

        ' Kandidatindex från grid
        Dim c As New HashSet(Of Integer)()
        For cx As Integer = c0x To c1x
            For cy As Integer = c0y To c1y
                Dim lst As List(Of Integer) = Nothing
                If _grid.TryGetValue(CellKey(cx, cy), lst) Then
                    For Each i As Integer In lst
                        c.Add(i)
                    Next
                End If
            Next
        Next
        If c.Count = 0 Then Return p

        ' Prioritera: närmaste intresseklass vinner, inom klassen närmaste träff.
        Dim maxD2 As Double = CDbl(radius) * radius
        Dim bestEndD2 As Double = Double.MaxValue
        Dim bestEnd As PointF = p
        Dim bestEndKind As SnapKind = SnapKind.None

        Dim bestMidD2 As Double = Double.MaxValue
        Dim bestMid As PointF = p

        Dim bestSegD2 As Double = Double.MaxValue
        Dim bestSegPt As PointF = p

        Dim closeSegs As New List(Of Integer)()
        For Each i As Integer In c
            Dim s As Single() = _segments(i)
            ' Endpoints (p1 och p2) — endast hörnslut räknas, inte kontrollpunkter
            Dim endpoints() As PointF = {New PointF(s(0), s(1)), New PointF(s(2), s(3))}
            For Each ept As PointF In endpoints
                Dim d2 As Double = Dist2(p, ept)
                ' Endpoints farther than radius are ignored, so an endpoint can win only if it
                ' lies inside the snap circle.
                If d2 <= maxD2 AndAlso d2 < bestEndD2 Then
                    bestEndD2 = d2
                    bestEnd = ept
                    bestEndKind = SnapKind.Endpoint
                End If
            Next
            ' Midpoint av segmentet (räta linjen eller huvudsegmentet)
            Dim mid As New PointF((s(0) + s(2)) * 0.5F, (s(1) + s(3)) * 0.5F)
            Dim dm As Double = Dist2(p, mid)
            If dm <= maxD2 AndAlso dm < bestMidD2 Then
                bestMidD2 = dm
                bestMid = mid
            End If
            ' Närmaste punkt på segmentet
            Dim pt As PointF = ClosestOnSegment(p, s)
            Dim d As Double = Dist2(p, pt)
            ' Only segments whose nearest point lies within radius are tested for intersections
            ' below.
            If d <= maxD2 Then
                closeSegs.Add(i)
                If d < bestSegD2 Then
                    bestSegD2 = d
                    bestSegPt = pt
                End If
            End If
        Next

        ' Korsningar mellan närliggande segment (högst de 60 närmaste)
        If closeSegs.Count >= 2 Then
            If closeSegs.Count > 60 Then
                ' Pairwise testing grows quadratically, so keeping the 60 segments nearest to p
                ' caps the work at 1,770 pairs.
                closeSegs.Sort(Function(i1, i2) Dist2(p, ClosestOnSegment(p, _segments(i1))).CompareTo( _
                                                       Dist2(p, ClosestOnSegment(p, _segments(i2)))))
                closeSegs = closeSegs.GetRange(0, 60)
            End If
            Dim hit As PointF
            For i As Integer = 0 To closeSegs.Count - 2
                For j As Integer = i + 1 To closeSegs.Count - 1
                    If Intersect(_segments(closeSegs(i)), _segments(closeSegs(j)), hit) Then
                        Dim dd As Double = Dist2(p, hit)
                        ' Intersections share the endpoint slot, so an intersection replaces an
                        ' endpoint only if it is strictly nearer. Either one outranks any
                        ' midpoint, even a closer one.
                        If dd <= maxD2 AndAlso dd < bestEndD2 Then
                            bestEndD2 = dd
                            bestEnd = hit
                            bestEndKind = SnapKind.Intersection
                        End If
                    End If
                Next
            Next
        End If

        ' Välj vinnare: ändpunkt/korsning > mittpunkt > linjepunkt
        If bestEndKind <> SnapKind.None Then
            kind = bestEndKind
            Return bestEnd
        End If
        If bestMidD2 < Double.MaxValue Then
            kind = SnapKind.Midpoint
            Return bestMid
        End If
        If bestSegD2 < Double.MaxValue Then
            kind = SnapKind.OnLine
            Return bestSegPt
        End If
        Return p
    End Function

    ''' <summary>Hitta närmaste segment-index vid en muspunkt (inom toleransen).
    '''  Om straightOnly är sant godtas bara segment utan kurvpunkter
    '''  (ren linje), annars även kurvsegment.</summary>
    Private Function NearestSegment(ByVal p As PointF, ByVal radius As Single, ByVal straightOnly As Boolean) As Integer
        ' A result of -1 signals that no segment lies within radius; callers check for it.
        Dim bestIdx As Integer = -1
        Dim r2 As Double = CDbl(radius) * radius
        Dim c0x As Integer = CInt(Math.Floor((p.X - radius) / CellSize))
        Dim c1x As Integer = CInt(Math.Floor((p.X + radius) / CellSize))
        Dim c0y As Integer = CInt(Math.Floor((p.Y - radius) / CellSize))
        Dim c1y As Integer = CInt(Math.Floor((p.Y + radius) / CellSize))
        For cx As Integer = c0x To c1x
            For cy As Integer = c0y To c1y
                Dim lst As List(Of Integer) = Nothing
                If _grid.TryGetValue(CellKey(cx, cy), lst) Then
                    For Each idx As Integer In lst
                        Dim s As Single() = _segments(idx)
                        ' With straightOnly set, any array longer than the four end coordinates
                        ' counts as a curve and is skipped.
                        If straightOnly AndAlso s.Length > 4 Then Continue For
                        Dim d As Double = Dist2(p, ClosestOnSegment(p, s))
                        If d <= r2 Then
                            ' Shrinking r2 to each hit means later candidates pass only if they
                            ' are at least as close, so the loop ends with the nearest segment. A
                            ' segment listed in several cells is simply measured again.
                            r2 = d
                            bestIdx = idx
                        End If
                    Next
                End If
            Next
        Next
        Return bestIdx
    End Function

    ''' <summary>Hitta närmaste enkla (otaggade) linjesegment för enskild markering.</summary>
    Public Function FindLineAt(ByVal p As PointF, ByVal radius As Single, ByRef a As PointF, ByRef b As PointF) As Boolean
        ' Only bare four-value segments qualify, so clicking on a curve returns False here.
        Dim idx As Integer = NearestSegment(p, radius, True)
        If idx < 0 Then Return False
        Dim s As Single() = _segments(idx)
        ' a and b are written only when a segment is found, so callers should rely on the return
        ' value.
        a = New PointF(s(0), s(1))
        b = New PointF(s(2), s(3))
        Return True
    End Function

    ''' <summary>Hitta den cirkel som hör till formen vid muspunkten.
    '''  Har närmaste segment kurvpunkter passas cirkeln genom dem. Annars följs
    '''  kedjan av ändpunktsanslutna segment åt båda håll (högst 12 steg per håll);
    '''  minst 4 punkter krävs och alla måste ligga på cirkeln inom
    '''  max(0,3; 2% av radien).</summary>
    Public Function FindCircleAt(ByVal p As PointF, ByVal radius As Single, ByRef center As PointF, ByRef r As Single) As Boolean
        center = PointF.Empty
        r = 0
        Dim idx As Integer = NearestSegment(p, radius, False)
        If idx < 0 Then Return False

        ' Om segmentet bär kurvpunkter — anpassa cirkel direkt genom dess tre kurvpunkter
        Dim s As Single() = _segments(idx)
        ' This path needs only ten values, enough for three curve points, which is fewer than the
        ' twelve AddCenter requires.
        If s.Length >= 10 Then
            Return FitCircle(New PointF(s(4), s(5)), New PointF(s(6), s(7)), New PointF(s(8), s(9)), center, r)
        End If

        ' Enkel sträcka utan kurvpunkter — följ kedjan av anslutna segment
        ' åt båda håll från valt segment
        Dim pts As New List(Of PointF)
        pts.Add(New PointF(s(0), s(1)))
        pts.Add(New PointF(s(2), s(3)))
        Dim cur As PointF = pts(pts.Count - 1)
        ' The start segment is marked used so the chain walk cannot come back along it.
        Dim used As New HashSet(Of Integer) From {idx}

        ' Åt slutet av kedjan
        Dim count As Integer = 1
        Dim nextPoint As PointF
        While count <= 12 AndAlso FindConnected(cur, used, nextPoint)
            pts.Add(nextPoint)
            cur = nextPoint
            count += 1
        End While

        ' Åt början av kedjan
        cur = pts(0)
        Dim count2 As Integer = 1
        Dim begin As PointF
        While count2 <= 12 AndAlso FindConnected(cur, used, begin)
            ' Inserting at the front keeps pts ordered from one end of the chain to the other,
            ' which the index choice for FitCircle below depends on.
            pts.Insert(0, begin)
            cur = begin
            count2 += 1
        End While

        ' Two chained segments give only three points, and any three non-collinear points fit a
        ' circle, so at least four are required.
        If pts.Count < 4 Then Return False
        ' The three points are spread along the chain: with 9 points the indices are 0, 3 and 6;
        ' with 4 points they are 0, 1 and 2.
        If Not FitCircle(pts(0), pts(pts.Count \ 3), pts(2 * pts.Count \ 3), center, r) Then Return False

        ' Allowed deviation is 0.3 units up to r = 15 and 2% of the radius above that, e.g. 1.0 at
        ' r = 50. A single point off the circle rejects the whole chain.
        Dim tol As Double = Math.Max(0.3, r * 0.02)
        For Each pt In pts
            If Math.Abs(Math.Sqrt(Dist2(pt, center)) - r) > tol Then Return False
        Next
        Return True
    End Function

    Private Function FindConnected(ByVal pt As PointF, ByVal used As HashSet(Of Integer), _
                                   ByRef otherEnd As PointF) As Boolean
        otherEnd = PointF.Empty
        Dim lst As List(Of Integer) = Nothing
        ' Only the cell containing pt is searched. The first unused segment in list order with an
        ' end within 0.05 units on both axes is taken.
        If Not _grid.TryGetValue(CellKey(CInt(Math.Floor(pt.X / CellSize)), _
                                         CInt(Math.Floor(pt.Y / CellSize))), lst) Then Return False
        For Each i As Integer In lst
            If used.Contains(i) Then Continue For
            Dim s As Single() = _segments(i)
            If Math.Abs(s(0) - pt.X) < 0.05F AndAlso Math.Abs(s(1) - pt.Y) < 0.05F Then
                ' Marking the segment used here is what stops FindCircleAt from looping forever
                ' around a closed shape.
                used.Add(i)
                otherEnd = New PointF(s(2), s(3))
                Return True
            ElseIf Math.Abs(s(2) - pt.X) < 0.05F AndAlso Math.Abs(s(3) - pt.Y) < 0.05F Then
                used.Add(i)
                otherEnd = New PointF(s(0), s(1))
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Passa en cirkel genom tre punkter (circumcircle). Ger False på kollineära punkter.</summary>
    Public Shared Function FitCircle(ByVal a As PointF, ByVal b As PointF, ByVal c As PointF, _
                                     ByRef center As PointF, ByRef r As Single) As Boolean
        center = PointF.Empty
        r = 0
        ' d is twice the cross product of the triangle's edges. It is zero when the points are
        ' collinear, which would cause a division by zero below.
        Dim d As Double = 2 * (CDbl(a.X) * (b.Y - c.Y) + CDbl(b.X) * (c.Y - a.Y) + CDbl(c.X) * (a.Y - b.Y))
        If Math.Abs(d) < 0.0001 Then Return False
        Dim aSq As Double = CDbl(a.X) * a.X + CDbl(a.Y) * a.Y
        Dim bSq As Double = CDbl(b.X) * b.X + CDbl(b.Y) * b.Y
        Dim cSq As Double = CDbl(c.X) * c.X + CDbl(c.Y) * c.Y
        ' Worked example: a = (0, 0), b = (2, 0) and c = (0, 2) give d = 8, centre (1, 1) and r =
        ' √2 ≈ 1.414.
        Dim cx As Double = (aSq * (b.Y - c.Y) + bSq * (c.Y - a.Y) + cSq * (a.Y - b.Y)) / d
        Dim cy As Double = (aSq * (c.X - b.X) + bSq * (a.X - c.X) + cSq * (b.X - a.X)) / d
        center = New PointF(CSng(cx), CSng(cy))
        r = CSng(Math.Sqrt(Math.Pow(a.X - cx, 2) + Math.Pow(a.Y - cy, 2)))
        ' Radii at or below 0.1, or at or above 100000, are reported as failures, although center
        ' and r have still been written.
        Return r > 0.1F AndAlso r < 100000.0F
    End Function

    ''' <summary>
    ''' Returns the squared distance in Double; callers compare it against squared radii to avoid
    ''' square roots.
    ''' </summary>
    Private Shared Function Dist2(ByVal a As PointF, ByVal b As PointF) As Double
        Dim dx As Double = CDbl(a.X) - b.X
        Dim dy As Double = CDbl(a.Y) - b.Y
        Return dx * dx + dy * dy
    End Function

    Private Shared Function ClosestOnSegment(ByVal p As PointF, ByVal s As Single()) As PointF
        Dim vx As Double = s(2) - s(0)
        Dim vy As Double = s(3) - s(1)
        Dim l2 As Double = vx * vx + vy * vy
        ' A chord shorter than 0.001 units is treated as its first end point, to avoid dividing by
        ' a near-zero length.
        If l2 < 0.000001 Then Return New PointF(s(0), s(1))
        ' t is the projection of p onto the chord as a fraction of its length, clamped to 0..1.
        ' For segment (0,0)-(10,0) and p = (15, 3), t = 1.5 clamps to 1 and the result is (10, 0).
        Dim t As Double = ((p.X - s(0)) * vx + (p.Y - s(1)) * vy) / l2
        t = Math.Max(0.0, Math.Min(1.0, t))
        Return New PointF(CSng(s(0) + vx * t), CSng(s(1) + vy * t))
    End Function

    ''' <summary>
    ''' Only the first four values of each array are read, so curves are intersected as their
    ''' straight chords.
    ''' </summary>
    Private Shared Function Intersect(ByVal s1 As Single(), ByVal s2 As Single(), ByRef hit As PointF) As Boolean
        hit = PointF.Empty
        Dim x1 As Double = CDbl(s1(0))
        Dim y1 As Double = CDbl(s1(1))
        Dim x2 As Double = CDbl(s1(2))
        Dim y2 As Double = CDbl(s1(3))
        Dim x3 As Double = CDbl(s2(0))
        Dim y3 As Double = CDbl(s2(1))
        Dim x4 As Double = CDbl(s2(2))
        Dim y4 As Double = CDbl(s2(3))
        Dim den As Double = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4)
        ' Parallel or collinear chords have no single crossing and return False, even when they
        ' overlap.
        If Math.Abs(den) < 0.000001 Then Return False
        Dim t As Double = ((x1 - x3) * (y3 - y4) - (y1 - y3) * (x3 - x4)) / den
        Dim u As Double = -((x1 - x2) * (y1 - y3) - (y1 - y2) * (x1 - x3)) / den
        ' t runs along the first chord and u along the second. The 0.0001 slack lets chords that
        ' meet exactly at an end point still count as intersecting.
        If t < -0.0001 OrElse t > 1.0001 OrElse u < -0.0001 OrElse u > 1.0001 Then Return False
        hit = New PointF(CSng(x1 + t * (x2 - x1)), CSng(y1 + t * (y2 - y1)))
        Return True
    End Function
End Class
