Public Class MeasureObject
	Inherits EditorObject

	''' <summary>Measuring-tool kind.</summary>
	Public Const KindLength As String = "Length"
	Public Const KindArea As String = "Area"
	Public Const KindRadius As String = "Radius"
	Public Const KindDiameter As String = "Diameter"
	''' <summary>Angle measurement kind.</summary>
	Public Const KindAngle As String = "Angle"
	''' <summary>Item count kind.</summary>
	Public Const KindCount As String = "Count"

	''' <summary>
	''' Normalizes saved kinds. Unknown values collapse to length.
	''' </summary>
	Public Shared Function NormalizeKind(value As String) As String
		' A null or unrecognised value falls through to Length, so a saved kind never leaves this
		' method outside the six constants.
		Select Case value
			Case KindArea, KindRadius, KindDiameter, KindAngle, KindCount
				Return value
			Case Else
				Return KindLength
		End Select
	End Function

	''' <summary>
	''' The kind of measurement.
	''' </summary>
	Public Property Kind As String

	''' <summary>
	''' The points of the measurement, in the page's coordinate system.
	''' </summary>
	Public Property Points As List(Of PointF)

	''' <summary>
	''' The editable annotation text. An empty text means the measured value.
	''' </summary>
	Public Property Text As String

	''' <summary>Short annotation text; for counts it prefixes the drawn label.</summary>
	Public Property Description As String

	''' <summary>
	''' The rotation angle of the drawn text, in degrees.
	''' </summary>
	Public Property TextRotation As Integer

	''' <summary>
	''' The color of the measured line or area outline.
	''' </summary>
	Public Property LineColor As Color

	''' <summary>
	''' The width of the measured line or area outline.
	''' </summary>
	Public Property LineWidth As Single

	''' <summary>
	''' The font size of the measured text.
	''' </summary>
	Public Property FontSize As Single

	''' <summary>
	''' The fill opacity of measured areas.
	''' </summary>
	Public Property FillOpacity As Integer

	''' <summary>
	''' The length of the arrows at the ends of a measurement.
	''' </summary>
	Public Property ArrowLength As Single

	''' <summary>
	''' The width of the arrows at the ends of a measurement.
	''' </summary>
	Public Property ArrowWidth As Single

	''' <summary>
	''' The scale relation of the measurement.
	''' </summary>
	Public Property ScaleFactor As Single

	''' <summary>
	''' The unit description of the measurement (mm, cm, m).
	''' </summary>
	Public Property Unit As String

	''' <summary>
	''' The number of decimals of the measurement.
	''' </summary>
	Public Property Decimals As Integer

	Public Sub New()

		Kind = KindLength
		Points = New List(Of PointF)
		Text = ""
		Description = ""
		TextRotation = 0
		LineColor = Color.FromArgb(0, 90, 200)
		LineWidth = 1.5F
		FontSize = 10.0F
		FillOpacity = 20
		ArrowLength = 8.0F
		ArrowWidth = 3.0F
		ScaleFactor = 1.0F
		Unit = "mm"
		Decimals = 2
	End Sub

	''' <summary>
	''' Kind checks compare case-sensitively, so a kind read from storage should pass through
	''' NormalizeKind first.
	''' </summary>
	Public ReadOnly Property IsArea As Boolean
		Get
			Return String.Equals(Kind, KindArea, StringComparison.Ordinal)
		End Get
	End Property

	Public ReadOnly Property IsCircle As Boolean
		Get
			Return String.Equals(Kind, KindRadius, StringComparison.Ordinal) OrElse
				String.Equals(Kind, KindDiameter, StringComparison.Ordinal)
		End Get
	End Property

	Public ReadOnly Property IsAngle As Boolean
		Get
			Return String.Equals(Kind, KindAngle, StringComparison.Ordinal)
		End Get
	End Property

	Public ReadOnly Property IsCount As Boolean
		Get
			Return String.Equals(Kind, KindCount, StringComparison.Ordinal)
		End Get
	End Property

	''' <summary>
	''' Radius of a count-marker circle together with its number tag.
	''' </summary>
	Public ReadOnly Property MarkerRadius As Single
		Get
			' The marker is at least 2 units plus half the outline width, so the stroke is inside
			' the radius. Example: FontSize 10 and LineWidth 1.5 give 7.5 + 0.75 = 8.25.
			Return System.Math.Max(2.0F, FontSize * 0.75F) + LineWidth / 2.0F
		End Get
	End Property

	''' <summary>
	''' True for circles and angles, whose drawn geometry is derived from the
	''' recorded points.
	''' </summary>
	Public ReadOnly Property UsesFourPoints As Boolean
		Get
			Return IsCircle OrElse IsAngle
		End Get
	End Property

	''' <summary>
	''' Derives the angle arc geometry from recorded points.
	''' Points(0) and Points(2) are arm tips, Points(1) is the vertex. An optional
	''' fourth point sets the arc radius and the side the arc bulges toward.
	''' </summary>
	Public Function TryGetAngleArc(ByRef startAngle As Double, ByRef sweep As Double,
								   ByRef arcRadius As Single) As Boolean

		startAngle = 0
		sweep = 0
		arcRadius = 0

		If Points.Count < 3 Then Return False

		Dim vertex As PointF = Points(1)
		Dim ax As Double = Points(0).X - vertex.X, ay As Double = Points(0).Y - vertex.Y
		Dim bx As Double = Points(2).X - vertex.X, by As Double = Points(2).Y - vertex.Y
		' An arm shorter than 0.01 has no usable direction, so no arc is produced.
		If Math.Sqrt(ax * ax + ay * ay) < 0.01 OrElse Math.Sqrt(bx * bx + by * by) < 0.01 Then Return False

		Dim angleA As Double = Math.Atan2(ay, ax), angleB As Double = Math.Atan2(by, bx)
		Dim interiorSweep As Double = NormalizeAngle(angleB - angleA)
		' Without a fourth point, the reference is placed 20 units out on the bisector of the
		' smaller angle. This makes the default arc the one of 180 degrees or less, with radius
		' 20.
		Dim referencePoint As PointF = If(Points.Count >= 4, Points(3),
			New PointF(CSng(vertex.X + Math.Cos(angleA + (If(interiorSweep <= Math.PI, interiorSweep, interiorSweep - 2 * Math.PI)) / 2) * 20.0),
					   CSng(vertex.Y + Math.Sin(angleA + (If(interiorSweep <= Math.PI, interiorSweep, interiorSweep - 2 * Math.PI)) / 2) * 20.0)))
		Dim rx As Double = referencePoint.X - vertex.X, ry As Double = referencePoint.Y - vertex.Y
		' The arc radius is never below 2, even when the reference point sits on the vertex.
		arcRadius = CSng(Math.Max(2, Math.Sqrt(rx * rx + ry * ry)))

		' The test checks whether the reference direction lies inside the counter-clockwise sweep
		' from arm A to arm B. If not, the arc is drawn from B over the reflex side. Example: A at
		' 0 and B at 90 degrees; a reference at 45 gives start 0 and sweep 90, while a reference
		' at 180 gives start 90 and sweep 270.
		If NormalizeAngle(Math.Atan2(ry, rx) - angleA) <= interiorSweep Then
			startAngle = angleA
			sweep = interiorSweep
		Else
			startAngle = angleB
			sweep = 2 * Math.PI - interiorSweep
		End If
		' Arms pointing the same way give a zero sweep, which is reported as no arc.
		Return sweep > 0.0001
	End Function

	Private Shared Function NormalizeAngle(value As Double) As Double
		Dim fullTurn As Double = 2 * Math.PI
		' VB Mod on Double keeps the sign of the dividend, so a negative remainder is shifted up.
		' The result is always in [0, 2π).
		Dim r As Double = value Mod fullTurn
		If r < 0 Then r += fullTurn
		Return r
	End Function

	''' <summary>
	''' Derives the purely geometric representation (lines and arrowheads) from
	''' the recorded points of circles and angles.
	''' </summary>
	Public Function GetGraphic(ByRef lines As List(Of PointF()),
							   ByRef arrows As List(Of PointF())) As Boolean
		Dim startAngle As Double, sweep As Double, arcRadius As Single
		lines = New List(Of PointF())
		arrows = New List(Of PointF())

		If IsCircle Then
			Dim circle As List(Of PointF) = Nothing
			If Not CircleGraphic(circle, arrows) Then Return False
			lines.Add(circle.ToArray)
			Return True
		End If

		If Not IsAngle Then Return False
		If Not TryGetAngleArc(startAngle, sweep, arcRadius) Then Return False

		Dim vertex As PointF = Points(1)
		For Each legIndex As Integer In {0, 2}
			Dim dx As Double = Points(legIndex).X - vertex.X, dy As Double = Points(legIndex).Y - vertex.Y
			Dim length As Double = Math.Sqrt(dx * dx + dy * dy)
			' Each leg reaches at least a little past the arc, so the arc ends on the drawn legs
			' even when an arm tip lies inside the arc.
			Dim reach As Double = Math.Max(length, arcRadius + Math.Max(2, FontSize * 0.3))
			lines.Add(New PointF() {vertex,
				New PointF(CSng(vertex.X + dx / length * reach), CSng(vertex.Y + dy / length * reach))})
		Next

		' The arc uses one segment per 3.75 degrees, with at least 8. Example: a 90 degree sweep
		' gives 24 segments, a full turn gives 96. The array holds segments + 1 points.
		Dim segments As Integer = Math.Max(8, CInt(Math.Ceiling(sweep / (2 * Math.PI / 96))))
		Dim arc(segments) As PointF

		For i As Integer = 0 To segments
			Dim t As Double = startAngle + sweep * i / segments

			arc(i) = New PointF(CSng(vertex.X + Math.Cos(t) * arcRadius), CSng(vertex.Y + Math.Sin(t) * arcRadius))
		Next

		lines.Add(arc)

		' The arrow length is capped at half the arc length, so the two heads cannot overlap.
		' Example: radius 20 and sweep 0.5 rad give an arc of 10, so a tip of at most 5.
		Dim tipLength As Single = Math.Max(0, Math.Min(ArrowLength, arcRadius * CSng(sweep) / 2.0F))
		Dim halfWidth As Single = Math.Max(0, ArrowWidth)

		' dirIn must be a unit vector pointing toward the tip. The two base corners sit tipLength
		' behind the tip and halfWidth to either side of it.
		Dim arrowHead =
			Function(tip As PointF, dirIn As PointF) New PointF() {
			tip,
			New PointF(tip.X - dirIn.X * tipLength - dirIn.Y * halfWidth, tip.Y - dirIn.Y * tipLength + dirIn.X * halfWidth),
			New PointF(tip.X - dirIn.X * tipLength + dirIn.Y * halfWidth, tip.Y - dirIn.Y * tipLength - dirIn.X * halfWidth)}

		Dim endAngle As Double = startAngle + sweep
		' Both heads point outward along the tangent. At the start that is the direction of
		' decreasing angle, (sin, −cos); at the end it is increasing angle, (−sin, cos).
		arrows.Add(arrowHead(arc(0), New PointF(CSng(Math.Sin(startAngle)), CSng(-Math.Cos(startAngle)))))
		arrows.Add(arrowHead(arc(segments), New PointF(CSng(-Math.Sin(endAngle)), CSng(Math.Cos(endAngle)))))

		Return True
	End Function

	''' <summary>
	''' Derives center and radius from the three recorded rim points.
	''' </summary>
	Public Function TryGetCircle(ByRef center As PointF, ByRef radius As Single) As Boolean
		center = PointF.Empty
		radius = 0
		If Points.Count < 3 Then Return False

		Dim x1 As Double = Points(0).X, y1 As Double = Points(0).Y
		Dim x2 As Double = Points(1).X, y2 As Double = Points(1).Y
		Dim x3 As Double = Points(2).X, y3 As Double = Points(2).Y
		' A zero denominator means the three rim points are collinear or coincide, so no circle
		' passes through them.
		Dim denominator As Double = 2.0 * (x1 * (y2 - y3) + x2 * (y3 - y1) + x3 * (y1 - y2))
		If Math.Abs(denominator) < 0.0001 Then Return False

		Dim sq2 As Double, sq3 As Double, centerX As Double, centerY As Double
		Dim sq1 As Double = x1 * x1 + y1 * y1
		sq2 = x2 * x2 + y2 * y2
		sq3 = x3 * x3 + y3 * y3
		' This is the circumcenter of the three rim points; the radius is then measured to the
		' first point.
		centerX = (sq1 * (y2 - y3) + sq2 * (y3 - y1) + sq3 * (y1 - y2)) / denominator
		centerY = (sq1 * (x3 - x2) + sq2 * (x1 - x3) + sq3 * (x2 - x1)) / denominator

		center = New PointF(CSng(centerX), CSng(centerY))
		radius = CSng(Math.Sqrt((x1 - centerX) ^ 2 + (y1 - centerY) ^ 2))
		Return radius > 0.01F
	End Function

	Private Function CircleDirection(center As PointF) As PointF

		If Points.Count >= 4 Then
			Dim dx As Double = Points(3).X - center.X
			Dim dy As Double = Points(3).Y - center.Y
			Dim length As Double = Math.Sqrt(dx * dx + dy * dy)
			' A fourth point lying on the center gives no direction, so the default diagonal is
			' used instead.
			If length > 0.001 Then Return New PointF(CSng(dx / length), CSng(dy / length))
		End If

		' The default direction is 45 degrees toward +X and −Y, the side LabelUp treats as up at
		' zero rotation.
		Return New PointF(0.7071F, -0.7071F)
	End Function

	''' <summary>
	''' Builds radius/diameter geometry: the dimension line with its arrowheads,
	''' plus a leader to the fourth point when it lies outside the circle.
	''' </summary>
	Public Function CircleGraphic(ByRef path As List(Of PointF),
								  ByRef arrows As List(Of PointF())) As Boolean
		path = New List(Of PointF)
		arrows = New List(Of PointF())
		Dim center As PointF
		Dim radius As Single
		If Not TryGetCircle(center, radius) Then Return False
		Dim direction As PointF = CircleDirection(center)
		Dim rimPoint As New PointF(center.X + direction.X * radius, center.Y + direction.Y * radius)
		Dim opposite As New PointF(center.X - direction.X * radius, center.Y - direction.Y * radius)
		' The tip is capped at the radius so a radius arrowhead cannot extend past the center.
		Dim tipLength As Single = Math.Max(0, Math.Min(ArrowLength, radius))
		Dim halfWidth As Single = Math.Max(0, ArrowWidth)
		Dim arrowHead =
			Function(tip As PointF, dirIn As PointF) New PointF() {
			tip,
			New PointF(tip.X - dirIn.X * tipLength - dirIn.Y * halfWidth, tip.Y - dirIn.Y * tipLength + dirIn.X * halfWidth),
			New PointF(tip.X - dirIn.X * tipLength + dirIn.Y * halfWidth, tip.Y - dirIn.Y * tipLength - dirIn.X * halfWidth)}

		' A diameter line runs rim to rim with a head at each end. A radius line runs from the
		' center with a single head at the rim.
		If Kind = KindDiameter Then
			path.Add(opposite)
			path.Add(rimPoint)
			arrows.Add(arrowHead(opposite, New PointF(-direction.X, -direction.Y)))
		Else
			path.Add(center)
			path.Add(rimPoint)
		End If

		arrows.Add(arrowHead(rimPoint, direction))

		If Points.Count >= 4 Then
			Dim leaderEnd As PointF = Points(3)
			' A fourth point inside the circle, or within 0.5 of the rim, only sets the direction.
			' Only a point beyond that gets a leader segment.
			If Math.Sqrt((leaderEnd.X - center.X) ^ 2 + (leaderEnd.Y - center.Y) ^ 2) > CDbl(radius) + 0.5 Then path.Add(leaderEnd)
		End If

		Return True
	End Function

	''' <summary>
	''' Length of the polyline (or perimeter for areas) in
	''' page coordinates.
	''' </summary>
	Public ReadOnly Property LengthPoints As Double
		Get
			Dim L As Double = 0.0

			For i As Integer = 1 To Points.Count - 1
				L += Distance(Points(i - 1), Points(i))
			Next

			' The closing edge is counted only for areas, so an area's length is its perimeter.
			If IsArea AndAlso Points.Count > 2 Then
				L += Distance(Points(Points.Count - 1), Points(0))
			End If

			Return L
		End Get
	End Property

	''' <summary>
	''' Area of the closed polygon in page coordinates.
	''' </summary>
	Public ReadOnly Property AreaPoints As Double
		Get
			If Points.Count < 3 Then Return 0.0

			Dim A As Double = 0.0

			For i As Integer = 0 To Points.Count - 1
				Dim p1 As PointF = Points(i)
				Dim p2 As PointF = Points((i + 1) Mod Points.Count)

				' This is the shoelace sum, with the last vertex wrapping to the first. Abs makes
				' the winding order irrelevant. Example: a unit square gives 1.
				A += CDbl(p1.X) * CDbl(p2.Y) - CDbl(p2.X) * CDbl(p1.Y)
			Next

			Return Math.Abs(A) / 2.0
		End Get
	End Property

	Private Shared Function Distance(a As PointF, b As PointF) As Double
		Return Math.Sqrt((CDbl(b.X) - CDbl(a.X)) ^ 2 + (CDbl(b.Y) - CDbl(a.Y)) ^ 2)
	End Function

	''' <summary>
	''' The measured value in the unit of the measurement (the square
	''' unit for areas, in degrees for angles, as a number for counts).
	''' </summary>
	Public Function MeasuredValue() As Double
		' Counts and angles ignore ScaleFactor and Unit.
		If IsCount Then Return Points.Count
		If IsAngle Then
			Dim startAngle As Double, sweep As Double, arcRadius As Single
			If Not TryGetAngleArc(startAngle, sweep, arcRadius) Then Return 0
			Return sweep * 180.0 / Math.PI
		End If

		' u converts page units to the chosen unit; areas scale by u squared. Example: with u =
		' 0.5, a length of 10 gives 5 and an area of 100 gives 25.
		Dim u As Double = MeasureUnits.PointsToUnit(Unit, ScaleFactor)
		If IsCircle Then
			Dim center As PointF, radius As Single
			If Not TryGetCircle(center, radius) Then Return 0
			Return (If(Kind = KindDiameter, 2 * radius, radius)) * u
		ElseIf IsArea Then
			Return AreaPoints * u * u
		End If
		Return LengthPoints * u
	End Function

	''' <summary>
	''' The formatted measured value including the unit, e.g.
	''' "1234,56 mm" or "12,30 m²" or e.g "12,30°".
	''' </summary>
	Public Function MeasuredText() As String
		' Decimals is clamped to 0–4. The "N" format applies the current culture's grouping and
		' decimal separator.
		Dim places As Integer = Math.Max(0, Math.Min(4, Decimals))
		If IsCount Then Return Points.Count.ToString(Globalization.CultureInfo.CurrentCulture) & " " & Localization.Pick("pcs", "st.")
		If IsAngle Then Return MeasuredValue().ToString("N" & places.ToString(Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.CurrentCulture) & "°"

		Dim unitText As String = If(Unit, "")
		' An empty unit gets no squared sign and no separating space.
		If IsArea AndAlso unitText <> "" Then unitText &= "²"
		Dim prefix As String = ""
		If Kind = KindRadius Then
			prefix = "R "
		ElseIf Kind = KindDiameter Then
			prefix = "Ø "
		End If
		Return prefix & MeasuredValue().ToString("N" & places.ToString(Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.CurrentCulture) & If(unitText = "", "", " " & unitText)
	End Function

	''' <summary>
	''' The annotation text to draw: the measured value if the
	''' annotation is empty, otherwise the annotation replacing "<>" by
	''' the measured value.
	''' </summary>
	Public Function DisplayText() As String
		If String.IsNullOrWhiteSpace(Text) Then
			' The description prefix applies only to counts whose Text is empty.
			If IsCount AndAlso Not String.IsNullOrWhiteSpace(Description) Then Return Description.Trim() & ": " & MeasuredText()
			Return MeasuredText()
		End If

		' Every "<>" is replaced. A text without "<>" shows no measured value.
		Return Text.Replace("<>", MeasuredText())
	End Function

	''' <summary>
	''' Center of the drawn label in page coordinates.
	''' </summary>
	Public Function LabelCenter() As PointF
		If Points.Count = 0 Then Return PointF.Empty

		Dim up As PointF = LabelUp()

		If IsCount Then
			Dim radius As Single = MarkerRadius + Math.Max(1.0F, FontSize) * 0.85F
			Return New PointF(Points(0).X + up.X * radius,
							  Points(0).Y + up.Y * radius)
		ElseIf IsAngle Then
			Dim lineStart As Double, lineSweep As Double, lineRadius As Single
			If Not TryGetAngleArc(lineStart, lineSweep, lineRadius) Then Return Points(Points.Count - 1)
			Dim labelAngle As Double = lineStart + lineSweep / 2.0
			Dim labelSize As Double = Math.Max(1.0F, FontSize)
			' This is the same width estimate as LabelRectangle: 0.56 em per character plus 0.6 em
			' of padding. Keep the two in step.
			Dim halfWidth As Double = (Math.Max(1, DisplayText().Length) * labelSize * 0.56 + labelSize * 0.6) / 2.0
			Dim halfHeight As Double = labelSize * 0.65
			If LabelIsSideways() Then
				Dim swap As Double = halfWidth
				halfWidth = halfHeight
				halfHeight = swap
			End If
			' The label center is pushed out along the arc bisector by the label box projected
			' onto that direction, so the label clears the arc.
			Dim reach As Double = lineRadius + LineWidth + 2.0 + Math.Abs(Math.Cos(labelAngle)) * halfWidth + Math.Abs(Math.Sin(labelAngle)) * halfHeight
			Return New PointF(CSng(Points(1).X + Math.Cos(labelAngle) * reach), CSng(Points(1).Y + Math.Sin(labelAngle) * reach))
		ElseIf IsCircle Then
			' The circle label is anchored at the last recorded point, which is the fourth point
			' when present.
			Dim anchor As PointF = Points(Points.Count - 1)
			Dim radius As Single = Math.Max(1.0F, FontSize) * 0.9F + LineWidth
			Return New PointF(anchor.X + up.X * radius, anchor.Y + up.Y * radius)
		ElseIf IsArea AndAlso Points.Count >= 3 Then
			Dim area As Double = 0.0
			Dim cx As Double = 0.0
			Dim cy As Double = 0.0

			For i As Integer = 0 To Points.Count - 1
				Dim p1 As PointF = Points(i)
				Dim p2 As PointF = Points((i + 1) Mod Points.Count)
				Dim cross As Double = CDbl(p1.X) * CDbl(p2.Y) - CDbl(p2.X) * CDbl(p1.Y)

				area += cross
				cx += (CDbl(p1.X) + CDbl(p2.X)) * cross
				cy += (CDbl(p1.Y) + CDbl(p2.Y)) * cross
			Next

			' This is the polygon centroid. For a degenerate polygon with near-zero area, the
			' vertex average is used instead.
			If Math.Abs(area) > 0.0001 Then Return New PointF(CSng(cx / (3.0 * area)), CSng(cy / (3.0 * area)))
			Return New PointF(Points.Average(Function(p) p.X), Points.Average(Function(p) p.Y))
		ElseIf Points.Count = 1 Then
			Return Points(0)
		End If

		' Length measurements and two-point areas land here. There are at least two points at this
		' stage, because one point returned above.
		Dim index As Integer = LongestSegmentEnd()
		Dim start As New PointF((Points(index - 1).X + Points(index).X) / 2.0F,
								(Points(index - 1).Y + Points(index).Y) / 2.0F)
		Dim offset As Single = Math.Max(1.0F, FontSize) * 0.9F + LineWidth
		Return New PointF(start.X + up.X * offset, start.Y + up.Y * offset)
	End Function

	''' <summary>
	''' TextRotation folded into 0/90/180/270 degrees.
	''' </summary>
	Public Function NormalizedTextRotation() As Integer
		' Integer division truncates toward zero before folding into 0–359. Example: −100 gives
		' −90, which becomes 270; 450 becomes 90.
		Return (((TextRotation \ 90) * 90) Mod 360 + 360) Mod 360
	End Function

	Public Function LabelIsSideways() As Boolean
		Dim rotation As Integer = NormalizedTextRotation()
		Return rotation = 90 OrElse rotation = 270
	End Function

	Private Function LongestSegmentEnd() As Integer
		' This returns the end index of the longest segment, keeping the first one on ties. It
		' returns 1 when there are fewer than two points, so callers need at least two.
		Dim index As Integer = 1
		Dim longest As Double = -1
		For i As Integer = 1 To Points.Count - 1
			Dim segmentLength As Double = Distance(Points(i - 1), Points(i))
			If segmentLength > longest Then
				longest = segmentLength
				index = i
			End If
		Next
		Return index
	End Function

	Public Function LabelAngle() As Single
		If Kind = KindLength AndAlso Points.Count >= 2 Then
			Dim index As Integer = LongestSegmentEnd()
			Dim vx As Double = Points(index).X - Points(index - 1).X
			Dim vy As Double = Points(index).Y - Points(index - 1).Y
			If Math.Abs(vx) + Math.Abs(vy) > 0.001 Then
				Dim a As Double = Math.Atan2(vy, vx) * 180.0 / Math.PI
				' The angle is folded into (−90, 90] so the text is never upside down. Example: a
				' segment pointing left, at 180 degrees, gives 0.
				If a > 90.0 Then a -= 180.0
				If a <= -90.0 Then a += 180.0
				' Within half a degree of horizontal, the angle snaps to exactly 0.
				If Math.Abs(a) < 0.5 Then a = 0.0
				Return CSng(a)
			End If
		End If
		Return NormalizedTextRotation()
	End Function

	''' <summary>
	''' Normalized "up" direction of the annotation text in page coordinates,
	''' from the rotation angle of the annotation text.
	''' </summary>
	Private Function LabelUp() As PointF
		Dim a As Double = LabelAngle() * Math.PI / 180.0

		' Rounding removes residues such as cos(90°) ≈ 6e−17 from the direction.
		Return New PointF(CSng(Math.Round(Math.Sin(a), 6)), CSng(Math.Round(-Math.Cos(a), 6)))
	End Function

	''' <summary>
	''' The rectangle of the drawn label in page coordinates — an
	''' approximation based on the font size and the label's rotation.
	''' </summary>
	Public Function LabelRectangle() As RectangleF
		Dim w As Single = Math.Max(1.0F, FontSize)
		Dim txtWidth As Single = Math.Max(1, DisplayText().Length) * w * 0.56F + w * 0.6F
		Dim h As Single = w * 1.3F
		Dim c As PointF = LabelCenter()
		Dim a As Double = LabelAngle() * Math.PI / 180.0
		Dim ca As Single = CSng(Math.Abs(Math.Cos(a)))
		Dim sa As Single = CSng(Math.Abs(Math.Sin(a)))

		' This is the axis-aligned box of the rotated label. At 90 degrees, width and height swap.
		Dim bw As Single = txtWidth * ca + h * sa
		Dim bh As Single = txtWidth * sa + h * ca
		txtWidth = bw
		h = bh

		Return New RectangleF(c.X - txtWidth / 2.0F, c.Y - h / 2.0F, txtWidth, h)
	End Function

	''' <summary>
	''' The bounding rectangle of the whole measurement in page
	''' coordinates (measurement lines plus the drawn label).
	''' </summary>
	Public Function GetRectangle() As RectangleF
		' With no points, the current bounds fields are returned unchanged.
		If Points.Count = 0 Then Return New RectangleF(X, Y, Width, Height)

		Dim pad As Single = If(IsCount, MarkerRadius + LineWidth, Math.Max(1.0F, LineWidth))
		Dim pts As New List(Of PointF)(Points)

		' Derived geometry such as arcs, rim points and arrowheads can extend beyond the recorded
		' points, so it is included.
		If UsesFourPoints Then
			Dim lines As List(Of PointF()) = Nothing, arrows As List(Of PointF()) = Nothing
			If GetGraphic(lines, arrows) Then
				For Each line As PointF() In lines
					pts.AddRange(line)
				Next
				For Each arrow As PointF() In arrows
					pts.AddRange(arrow)
				Next
			End If
		End If

		Dim L As Single = pts.Min(Function(p) p.X) - pad
		Dim T As Single = pts.Min(Function(p) p.Y) - pad
		Dim R As Single = pts.Max(Function(p) p.X) + pad
		Dim B As Single = pts.Max(Function(p) p.Y) + pad

		Dim rc As RectangleF = LabelRectangle()
		Return RectangleF.FromLTRB(Math.Min(L, rc.Left), Math.Min(T, rc.Top),
								   Math.Max(R, rc.Right), Math.Max(B, rc.Bottom))
	End Function

	''' <summary>
	''' Updates the bounding box fields from the current shape.
	''' </summary>
	Public Sub UpdateBounds()
		Dim r As RectangleF = GetRectangle()
		X = r.X : Y = r.Y : Width = r.Width : Height = r.Height
	End Sub

	''' <summary>
	''' Copies the style properties from another measurement.
	''' </summary>
	Public Sub CopyStyleFrom(source As MeasureObject)
		LineColor = source.LineColor : LineWidth = source.LineWidth : FontSize = source.FontSize
		FillOpacity = source.FillOpacity : ArrowLength = source.ArrowLength : ArrowWidth = source.ArrowWidth
		ScaleFactor = source.ScaleFactor : Unit = source.Unit : Decimals = source.Decimals
	End Sub

	''' <summary>
	''' Copies all properties from another measurement.
	''' </summary>
	Public Sub CopyFrom(source As MeasureObject)
		' The point list is copied, so editing one object's list does not change the other's.
		Kind = source.Kind : Points = New List(Of PointF)(source.Points) : Text = source.Text
		Description = source.Description : TextRotation = source.TextRotation
		' Bounds are recomputed last, because they depend on every copied field.
		CopyStyleFrom(source) : UpdateBounds()
	End Sub

	Public Function Clone() As MeasureObject
		' PageIndex and Id are set here because CopyFrom does not copy them.
		Dim obj As New MeasureObject With {
			.PageIndex = Me.PageIndex,
			.Id = Me.Id
		}

		obj.CopyFrom(Me)

		Return obj
	End Function
End Class
