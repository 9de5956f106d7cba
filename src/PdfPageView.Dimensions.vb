' Lets the user create dimension annotations on a page, draws them, and lets the user select, drag
' and edit them; it also holds the shared hooks for form fields. Creation is driven by the stage
' value _dimStage. Each left click in HandleDimensionMouseDown moves it from 0 to 1 to 2, then
' back to 0, or to 3 when a chain mode is on. HandleDimensionMouseMove keeps _dimMouse current so
' DrawDimensions can draw a live preview. Editing an existing dimension starts in mouse down,
' which records a clone and the start point; mouse move changes the live object, and mouse up
' raises DimensionChanged with the clone as the "before" state. The form members hold
' host-supplied delegates and flags shared by every view, and hit-test each page's widgets in page
' coordinates.
Partial Public Class PdfPageView
    Inherits Control

    ' ── Bemaatlijning tool (annotatie) ──────────────────────────────────────
    ' Fase-machine voor het interactief maken van een maatlijn:
    '   0 = niets actief, 1 = eerste punt geplaatst, 2 = tweede punt geplaatst,
    '   3 = ketenmaatlijn: de volgende maatlijn start vanaf het vorige punt.

    ' Ketenmaatlijn: het toegevoegde deel is 'Chain' (Doorgaande maatlijn) of
    ' 'Baseline' (Basislijn).
    ' Ketenmaatlijn: na het voltooien van een maatlijn (fase 3) start een
    ' volgende maatlijn vanaf _chainOrigin. In de doorgaande modus is dat
    ' het eindpunt van de vorige maatlijn; in de basismodus het beginpunt ervan.

    ' Objectselectie van maatlijnen, gedeeld over alle pagina's.

    Private Shared _FormWidgetProvider As Func(Of Integer, List(Of PdfFormWidget))
    ''' <summary>
    ''' These backing fields for the form properties further down are Shared, so one assignment
    ''' applies to every page view at once.
    ''' </summary>
    Private Shared _FormValueChanged As Action(Of PdfFormField)
    Private Shared _FormEditAllowed As Func(Of Boolean)
    Private Shared _FormNavigate As Action(Of PdfFormWidget, Boolean)
    Private Shared _FormFillEnabled As Boolean
    Private Shared _ShowFormFieldHighlight As Boolean

    ''' <summary>
    ''' Beëindigt een lopende ketenmaatlijn. Geeft True terug als er een lopende
    ''' ketenmaatlijn werd beëindigd.
    ''' </summary>
    Public Function EndDimensionChain() As Boolean
        ' Only stage 3 counts as a running chain, so a dimension whose first or second point is
        ' placed is left alone and the caller gets False.
        If _dimStage <> 3 Then Return False
        _dimStage = 0
        ' Clearing the snap marker and repainting removes the chain preview that DrawDimensions
        ' draws while the stage is 3.
        ClearSnapMarker()
        Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Bouwt een ketenmaatlijn vanaf _chainOrigin naar het opgegeven punt. Geeft
    ''' het gebruikte lijnpunt via lineUsed terug.
    ''' </summary>
    Private Function CreateChainProbe(target As PointF, ByRef lineUsed As PointF) As DimensionObject
        ' Starts from DimensionDefaults when it is set, so the FontSize used for the baseline step
        ' below matches the style the preview shows.
        Dim probe As DimensionObject = If(DimensionDefaults IsNot Nothing, DimensionDefaults.Invoke(), New DimensionObject())
        probe.P1X = _chainOrigin.X
        probe.P1Y = _chainOrigin.Y
        probe.P2X = target.X
        probe.P2Y = target.Y
        ' Sluit aan op de orientatie van de vorige maatlijn.
        probe.Orientation = _chainOrientation
        ' In continue mode the probe reuses the stored line point, so every dimension in the chain
        ' sits on one shared line.
        lineUsed = _chainLinePoint
        If DimensionChainMode = DimensionChainBaseline Then
            ' Basislijn: de lijn verschuift met de hoogte van de vorige maatlijn
            ' zodat de tekst er nooit overheen valt.
            Dim [step] As Single = Math.Max(1.0F, probe.FontSize) * 2.2F + 4.0F
            lineUsed = New PointF(_chainLinePoint.X + _chainOutward.X * [step], _chainLinePoint.Y + _chainOutward.Y * [step])
        End If
        ' The offset is derived from lineUsed, so the new dimension line passes through that point
        ' whatever the target is.
        probe.Offset = probe.OffsetForPoint(lineUsed)
        Return probe
    End Function

    ''' <summary>
    ''' Geeft alle maatlijnen van de pagina, in paginacoördinaten.
    ''' </summary>
    Private Function GetDimensions() As List(Of DimensionObject)
        ' Returns an empty list instead of Nothing when there is no editor page, so callers can
        ' loop without a check. The list keeps the objects' order, which HitTestDimension uses for
        ' top-most first.
        If _editorPage Is Nothing Then Return New List(Of DimensionObject)()
        Return _editorPage.Objects.OfType(Of DimensionObject)().ToList()
    End Function

    ''' <summary>
    ''' Zet een scherm-positie terug in paginacoördinaten.
    ''' </summary>
    Private Function ToPagePoint(location As Point) As PointF
        ' The zoom is clamped to 0.1 so the division can never be by zero. Example: zoom 2 turns
        ' screen (200, 100) into page (100, 50); no view offset is taken into account here.
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Return New PointF(location.X / zoom, location.Y / zoom)
    End Function

    ''' <summary>
    ''' Houdt met Shift de maatlijn horizontaal of verticaal.
    ''' </summary>
    Private Shared Function ConstrainDimensionPoint(origin As PointF, p As PointF) As PointF
        ' The point is only changed while Shift is held down.
        If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then Return p
        ' Keeps the axis with the larger movement. Example: origin (0,0) and p (10,3) give (10,0).
        ' On a tie the line snaps horizontal.
        If Math.Abs(p.X - origin.X) >= Math.Abs(p.Y - origin.Y) Then
            Return New PointF(p.X, origin.Y)
        End If
        Return New PointF(origin.X, p.Y)
    End Function

    ''' <summary>
    ''' Kiest de maatlijn-orientatie op basis van de muis-positie. Zonder
    ''' DimensionLinear is de maatlijn altijd uitgelijnd; anders horizontaal of
    ''' verticaal, afhankelijk van waar de muis buiten de punten staat.
    ''' </summary>
    Private Shared Function ChooseOrientation(p1 As PointF, p2 As PointF, mouse As PointF) As String
        If Not DimensionLinear Then Return "Aligned"

        Dim minX As Single = Math.Min(p1.X, p2.X)
        Dim maxX As Single = Math.Max(p1.X, p2.X)
        Dim minY As Single = Math.Min(p1.Y, p2.Y)
        Dim maxY As Single = Math.Max(p1.Y, p2.Y)
        ' Each value is how far the mouse lies beyond the points' bounding box on that axis, and
        ' is 0 while the mouse is within that axis's range.
        Dim dxOutside As Single = Math.Max(0.0F, Math.Max(minX - mouse.X, mouse.X - maxX))
        Dim dyOutside As Single = Math.Max(0.0F, Math.Max(minY - mouse.Y, mouse.Y - maxY))
        ' With the mouse inside the box, the longer side of the box decides.
        If dxOutside <= 0 AndAlso dyOutside <= 0 Then
            Return If(maxX - minX >= maxY - minY, "Horizontal",
                      "Vertical")
        End If
        ' Example: p1 (0,0), p2 (100,50) and mouse (50,80) give dxOutside 0 and dyOutside 30, so
        ' the result is Horizontal. Pulling above or below measures along X. A tie also gives
        ' Horizontal.
        Return If(dyOutside >= dxOutside, "Horizontal", "Vertical")
    End Function

    ''' <summary>
    ''' Berekent de offset van de muislijn ten opzichte van de lijn P1-P2.
    ''' </summary>
    Private Shared Function OffsetFor(p1 As PointF, p2 As PointF, p As PointF) As Single
        ' Gives the signed distance of p from the line P1-P2 along the normal (-dy, dx)/len.
        ' Example: p1 (0,0), p2 (10,0) and p (5,4) give the normal (0,1) and a result of 4.
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
        ' Coincident points have no direction, so 0 is returned rather than dividing by a zero
        ' length.
        If len < 0.0001 Then Return 0.0F
        ' loodrechte eenheidsvector op de lijn P1-P2
        Dim nx As Double = -dy / len
        Dim ny As Double = dx / len
        Return CSng((p.X - p1.X) * nx + (p.Y - p1.Y) * ny)
    End Function

    ''' <summary>
    ''' Tekent alle maatlijnen en het voorbeeld van de maatlijn die gemaakt
    ''' wordt.
    ''' </summary>
    Private Sub DrawDimensions(g As Graphics)
        ' Uses the same 0.1 clamp as ToPagePoint, so the drawn positions match the hit-test
        ' positions.
        Dim scale As Single = Math.Max(0.1F, _zoomFactor)
        ' The previous modes are put back in Finally, which also runs on the early Return further
        ' down, so later painting is not left anti-aliased.
        Dim previousSmoothing = g.SmoothingMode
        Dim previousTextRendering = g.TextRenderingHint
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        Try

            ' Alle maatlijnen van de pagina (bv. geïmporteerde).
            For Each dimension As DimensionObject In GetDimensions()
                DrawDimensionGraphic(g, dimension, scale)
                ' Handvatten van de geselecteerde maatlijn.
                If dimension.Id = _selectedDimensionId Then DrawDimensionHandles(g, dimension, scale)
            Next

            ' Voorbeeld van de maatlijn die net gemaakt wordt.
            If Not DimensionMode OrElse _dimStage <= 0 Then Return

            Dim probe As DimensionObject =
                If(DimensionDefaults IsNot Nothing, DimensionDefaults.Invoke(), New DimensionObject())
            ' Schaal en eenheid van de pagina.
            Dim pageScale As PageScaleObject = GetPageScaleForView()
            If pageScale IsNot Nothing Then
                probe.ScaleFactor = pageScale.ScaleFactor
                probe.Unit = pageScale.Unit
            End If
            ' Stage 3 previews the next chain link from _chainOrigin to the mouse, using the same
            ' CreateChainProbe call that the click uses.
            If _dimStage = 3 Then
                ' Vervolgfase: een nieuwe maatlijn vanaf het eindpunt (doorgaand)
                ' of beginpunt (basislijn) van de vorige.
                Dim lineUsed As PointF
                Dim chainProbe = CreateChainProbe(_dimMouse, lineUsed)
                probe.CopyFrom(chainProbe)
                ' Set again after CopyFrom so the page scale wins over whatever the chain probe
                ' carried.
                If pageScale IsNot Nothing Then
                    probe.ScaleFactor = pageScale.ScaleFactor
                    probe.Unit = pageScale.Unit
                End If
            ElseIf _dimStage = 1 Then
                ' Eerste punt staat: de lijn naar de muis (met Shift rechthoekig).
                Dim target As PointF = ConstrainDimensionPoint(_dimP1, _dimMouse)
                probe.P1X = _dimP1.X : probe.P1Y = _dimP1.Y
                probe.P2X = target.X : probe.P2Y = target.Y
                probe.Offset = 0.0F
            Else
                ' Beide punten staan: de punten als lijn, de muis als offset.
                probe.P1X = _dimP1.X : probe.P1Y = _dimP1.Y
                probe.P2X = _dimP2.X : probe.P2Y = _dimP2.Y
                ' Uses the same ChooseOrientation and OffsetForPoint calls as the final click, so
                ' the preview matches the result.
                probe.Orientation = ChooseOrientation(_dimP1, _dimP2, _dimMouse)
                probe.Offset = probe.OffsetForPoint(_dimMouse)
            End If

            ' Skips the preview for lines under 0.5 points, for example right after the first
            ' click, before the mouse has moved.
            If probe.LengthPoints > 0.5F Then DrawDimensionGraphic(g, probe, scale)

            ' Punt(en) van de huidige maatlijn.
            Using borderBrush As New SolidBrush(Color.FromArgb(0, 103, 192))
                ' The dots are a fixed 6 px in screen space at any zoom. In stage 3 the start dot
                ' sits on the chain origin instead of _dimP1.
                Dim startPoint As PointF = If(_dimStage = 3, _chainOrigin, _dimP1)
                g.FillEllipse(borderBrush, startPoint.X * scale - 3, startPoint.Y * scale - 3, 6, 6)
                If _dimStage = 2 Then g.FillEllipse(borderBrush, _dimP2.X * scale - 3, _dimP2.Y * scale - 3, 6, 6)
            End Using
        Finally
            g.SmoothingMode = previousSmoothing
            g.TextRenderingHint = previousTextRendering
        End Try
    End Sub

    ''' <summary>
    ''' Converts page units to screen pixels; every geometry point goes through here before drawing.
    ''' </summary>
    Private Shared Function Scaled(p As PointF, scale As Single) As PointF
        Return New PointF(p.X * scale, p.Y * scale)
    End Function

    ''' <summary>
    ''' Tekent één maatlijn: de hulplijnen, de maatlijn met pijlen en de
    ''' waarde, in de lijndikte, tekstgrootte en kleur van de maatlijn.
    ''' </summary>
    Public Shared Sub DrawDimensionGraphic(g As Graphics, d As DimensionObject, scale As Single)
        ' The geometry is in page units, and every point is scaled right before it is drawn.
        Dim geometry = DimensionGeometry.Calculate(d)
        ' The pen is never thinner than 1 px, even at low zoom.
        Dim lineWidth As Single = Math.Max(1.0F, d.LineWidth * scale)

        ' Uiterste hulplijnen zijn iets dunner dan de hoofdmaatlijn.
        If geometry.HasExtensions Then
            ' Extension lines use 80% of the width. The dash pattern 4/3 is in multiples of the
            ' pen width, so the dashes grow with the zoom.
            Using extensionPen As New Pen(d.LineColor, Math.Max(1.0F, d.LineWidth * 0.8F * scale))
                extensionPen.DashPattern = {4.0F, 3.0F}
                g.DrawLine(extensionPen, Scaled(geometry.Ext1Start, scale), Scaled(geometry.Ext1End, scale))
                g.DrawLine(extensionPen, Scaled(geometry.Ext2Start, scale), Scaled(geometry.Ext2End, scale))
            End Using
        End If

        Using mainPen As New Pen(d.LineColor, lineWidth)
            g.DrawLine(mainPen, Scaled(geometry.D1, scale), Scaled(geometry.D2, scale))
        End Using
        Using brush As New SolidBrush(d.LineColor)
            g.FillPolygon(brush, geometry.Arrow1.Select(Function(p) Scaled(p, scale)).ToArray())
            g.FillPolygon(brush, geometry.Arrow2.Select(Function(p) Scaled(p, scale)).ToArray())
        End Using

        Dim text As String = d.DisplayText()
        ' A dimension with empty display text draws no label.
        If text.Length > 0 Then
            ' Save/Restore keeps the translate and rotate from leaking into the drawing of the
            ' next dimension.
            Dim previousState = g.Save()
            Try
                Dim textCenter As PointF = Scaled(geometry.TextCenter, scale)
                ' Moving the origin to the text center and drawing at (0,0) with centered
                ' alignment makes the rotation turn around the label's own center.
                g.TranslateTransform(textCenter.X, textCenter.Y)
                g.RotateTransform(geometry.TextAngle)
                ' The font is sized in pixels at FontSize times scale, and never below 1, so the
                ' label grows with the zoom.
                Using font As New Font("Arial", Math.Max(1.0F, d.FontSize * scale), FontStyle.Regular, GraphicsUnit.Pixel)
                    Dim stringFormat = New StringFormat() With {
                        .Alignment = StringAlignment.Center,
                        .LineAlignment = StringAlignment.Center,
                        .FormatFlags = StringFormatFlags.NoWrap
                    }
                    Using format = stringFormat
                        Using textBrush As New SolidBrush(d.LineColor)
                            g.DrawString(text, font, textBrush, 0.0F, 0.0F, format)
                        End Using
                    End Using
                End Using
            Finally
                g.Restore(previousState)
            End Try
        End If
    End Sub

    Private Function DimensionHandleSize() As Single
        ' 8 px at 96 DPI, scaled up on denser screens but never below 8. Example: 144 DPI gives
        ' 12.
        Return 8.0F * Math.Max(1.0F, DeviceDpi / 96.0F)
    End Function

    ''' <summary>
    ''' Tekent de handvatten van de geselecteerde maatlijn: vierkanten op
    ''' beide eindpunten en een rond handvat in het midden (offset).
    ''' </summary>
    Private Sub DrawDimensionHandles(g As Graphics, d As DimensionObject, scale As Single)
        Dim geometry = DimensionGeometry.Calculate(d)
        Dim handleSize As Single = DimensionHandleSize()
        Using pen As New Pen(Color.FromArgb(0, 103, 192), 1.5F)
            ' The square handles sit on the measured points P1/P2, not on the dimension line
            ' itself.
            For Each point In {New PointF(d.P1X, d.P1Y), New PointF(d.P2X, d.P2Y)}
                Dim scaledPoint As PointF = Scaled(point, scale)
                g.FillRectangle(Brushes.White, scaledPoint.X - handleSize / 2, scaledPoint.Y - handleSize / 2, handleSize, handleSize)
                g.DrawRectangle(pen, scaledPoint.X - handleSize / 2, scaledPoint.Y - handleSize / 2, handleSize, handleSize)
            Next
            ' The round handle sits at the middle of the dimension line D1-D2; dragging it changes
            ' the offset.
            Dim centerPoint As PointF = Scaled(New PointF((geometry.D1.X + geometry.D2.X) / 2.0F, (geometry.D1.Y + geometry.D2.Y) / 2.0F), scale)
            g.FillEllipse(Brushes.White, centerPoint.X - handleSize / 2, centerPoint.Y - handleSize / 2, handleSize, handleSize)
            g.DrawEllipse(pen, centerPoint.X - handleSize / 2, centerPoint.Y - handleSize / 2, handleSize, handleSize)
        End Using
    End Sub

    ''' <summary>
    ''' Projects p onto the segment with t clamped to [0,1]. Example: a (0,0), b (10,0) and p (15,3)
    ''' give t 1.5, clamped to 1, so the nearest point is (10,0) and the distance is about 5.83.
    ''' </summary>
    Private Shared Function DistanceToSegment(p As PointF, a As PointF, b As PointF) As Single
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Dim lengthSquared As Double = dx * dx + dy * dy
        ' A segment of near-zero length is treated as the single point a.
        If lengthSquared < 0.000001 Then
            Return CSng(Math.Sqrt(Math.Pow(p.X - a.X, 2) + Math.Pow(p.Y - a.Y, 2)))
        End If
        Dim t As Double = Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / lengthSquared))
        Dim x As Double = a.X + t * dx
        Dim y As Double = a.Y + t * dy
        Return CSng(Math.Sqrt(Math.Pow(p.X - x, 2) + Math.Pow(p.Y - y, 2)))
    End Function

    ''' <summary>
    ''' Zoekt de bovenste maatlijn onder scherm-positie en geeft het soort
    ''' muiseffect terug. Als er geen maatlijn wordt gevonden, is het resultaat
    ''' Nothing.
    ''' </summary>
    Private Function HitTestDimension(location As Point, ByRef mode As DimensionDragMode) As DimensionObject
        mode = DimensionDragMode.None
        Dim scale As Single = Math.Max(0.1F, _zoomFactor)
        ' Hit testing runs in screen pixels. The geometry is scaled up instead of the mouse being
        ' divided down, so the padding stays a fixed pixel size.
        Dim point As New PointF(location.X, location.Y)
        ' The line tolerance is 5 px at 96 DPI and grows with the DPI.
        Dim padding As Single = 5.0F * Math.Max(1.0F, DeviceDpi / 96.0F)
        Dim handleRadius As Single = DimensionHandleSize()
        Dim dimensions = GetDimensions()

        ' Walks the list backwards because later dimensions are drawn on top, so the visible one
        ' wins.
        For index As Integer = dimensions.Count - 1 To 0 Step -1
            Dim dimension = dimensions(index)
            Dim geometry = DimensionGeometry.Calculate(dimension)
            ' De handvatten van de geselecteerde maatlijn gaan voor.
            If dimension.Id = _selectedDimensionId Then
                Dim p1 As PointF = Scaled(New PointF(dimension.P1X, dimension.P1Y), scale)
                Dim p2 As PointF = Scaled(New PointF(dimension.P2X, dimension.P2Y), scale)
                Dim offsetPoint As PointF = Scaled(New PointF((geometry.D1.X + geometry.D2.X) / 2.0F, (geometry.D1.Y + geometry.D2.Y) / 2.0F), scale)
                If Math.Abs(point.X - p1.X) <= handleRadius AndAlso Math.Abs(point.Y - p1.Y) <= handleRadius Then
                    mode = DimensionDragMode.Point1 : Return dimension
                End If
                If Math.Abs(point.X - p2.X) <= handleRadius AndAlso Math.Abs(point.Y - p2.Y) <= handleRadius Then
                    mode = DimensionDragMode.Point2 : Return dimension
                End If
                If Math.Abs(point.X - offsetPoint.X) <= handleRadius AndAlso Math.Abs(point.Y - offsetPoint.Y) <= handleRadius Then
                    mode = DimensionDragMode.Offset : Return dimension
                End If
            End If

            ' A hit on the dimension line or on either extension line, within the padding.
            Dim hitLine As Boolean = DistanceToSegment(point, Scaled(geometry.D1, scale), Scaled(geometry.D2, scale)) <= padding OrElse
                (geometry.HasExtensions AndAlso
                (DistanceToSegment(point, Scaled(geometry.Ext1Start, scale), Scaled(geometry.Ext1End, scale)) <= padding OrElse
                 DistanceToSegment(point, Scaled(geometry.Ext2Start, scale), Scaled(geometry.Ext2End, scale)) <= padding))

            Dim textCenter As PointF = Scaled(geometry.TextCenter, scale)
            Dim angle As Double = geometry.TextAngle * Math.PI / 180.0
            Dim dx As Double = point.X - textCenter.X
            Dim dy As Double = point.Y - textCenter.Y
            ' Rotates the mouse offset into the label's frame, undoing TextAngle, so an
            ' axis-aligned check against the text box works for rotated labels.
            Dim localX As Double = dx * Math.Cos(angle) + dy * Math.Sin(angle)
            Dim localY As Double = -dx * Math.Sin(angle) + dy * Math.Cos(angle)
            ' The half-width and half-height of the text box plus a 2 px margin.
            Dim hitText As Boolean = Math.Abs(localX) <= geometry.TextWidth * scale / 2.0 + 2.0 AndAlso Math.Abs(localY) <= geometry.TextHeight * scale / 2.0 + 2.0
            ' A hit on the body or the label always means moving the whole dimension.
            If hitLine OrElse hitText Then mode = DimensionDragMode.Move : Return dimension
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Behandelt een klik: in de maatlijn-modus plaatst een klik het volgende
    ''' punt van de maatlijn. Anders selecteert een klik een maatlijn; een
    ''' dubbelklik opent de maatlijn-eigenschappen.
    ''' </summary>
    Private Function HandleDimensionMouseDown(e As MouseEventArgs) As Boolean
        ' While in dimension mode every click is consumed (True), so other tools never see it.
        If DimensionMode Then
            If e.Button = MouseButtons.Right Then
                ' Rechtermuisklik breekt het maken van de maatlijn af.
                CancelDimensionCreation()
                Return True
            End If
            If e.Button <> MouseButtons.Left Then Return True

            Dim pagePoint = ToPagePoint(e.Location)
            ' Points are snapped, but the offset click in stage 2 is not, so the line can be
            ' placed freely.
            If _dimStage <> 2 Then pagePoint = SnapPagePoint(pagePoint) ' geen snap bij het kiezen van de offset
            Select Case _dimStage
                Case 0 ' eerste punt
                    _dimP1 = pagePoint
                    _dimMouse = pagePoint
                    _dimStage = 1
                Case 1 ' tweede punt, met Shift rechthoekig
                    Dim target = ConstrainDimensionPoint(_dimP1, pagePoint)
                    ' A second point less than 1 page unit away (Manhattan distance) is ignored,
                    ' and the stage stays at 1.
                    If Math.Abs(target.X - _dimP1.X) + Math.Abs(target.Y - _dimP1.Y) < 1.0F Then
                        Return True
                    End If
                    _dimP2 = target
                    _dimStage = 2
                Case 3 ' tweede punt van de volgende maatlijn
                    Dim lineUsed As PointF
                    Dim probe = CreateChainProbe(pagePoint, lineUsed)
                    ' A chain click too close to the origin makes no dimension and the stage stays
                    ' at 3.
                    If probe.LengthPoints >= 0.5F Then
                        ' Reports the clicked point, not lineUsed, as the second measured point.
                        ' The line position only goes in through the offset.
                        DimensionCreated?.Invoke(_pageIndex, _chainOrigin, pagePoint, probe.Offset, _chainOrientation)
                        ' In baseline mode the origin stays and the line moves outward. In
                        ' continue mode the origin moves to the click and the line stays, so the
                        ' links line up end to end.
                        If DimensionChainMode = DimensionChainBaseline Then
                            ' Basislijn: de volgende start vanaf hetzelfde beginpunt; de lijn verschuift.
                            _chainLinePoint = lineUsed
                        Else
                            _chainOrigin = pagePoint
                        End If
                    End If
                Case Else ' offset: kies orientatie en offset
                    Dim orientation As String = ChooseOrientation(_dimP1, _dimP2, pagePoint)
                    ' A fresh object that only exists to compute the offset and geometry for the
                    ' chosen orientation.
                    Dim finished As New DimensionObject() With {.P1X = _dimP1.X, .P1Y = _dimP1.Y, .P2X = _dimP2.X, .P2Y = _dimP2.Y, .Orientation = orientation}
                    Dim finishedOffset As Single = finished.OffsetForPoint(pagePoint)
                    finished.Offset = finishedOffset
                    ' The stage is reset before DimensionCreated runs, and set to 3 below only in
                    ' a chain mode.
                    _dimStage = 0
                    DimensionCreated?.Invoke(_pageIndex, _dimP1, _dimP2, finishedOffset, orientation)
                    If DimensionChainMode = DimensionChainContinue OrElse DimensionChainMode = DimensionChainBaseline Then
                        ' Fase 3: de volgende maatlijn start vanaf het tweede
                        ' punt (doorgaand) of vanaf het eerste punt (basislijn).
                        Dim probeGeometry As DimensionGeometry = DimensionGeometry.Calculate(finished)
                        ' The direction from P1 to the dimension line's start is the side the
                        ' dimension was pulled to; baseline steps follow it.
                        Dim outX As Double = probeGeometry.D1.X - _dimP1.X
                        Dim outY As Double = probeGeometry.D1.Y - _dimP1.Y
                        Dim len As Double = Math.Sqrt(outX * outX + outY * outY)
                        ' When the offset is zero there is no direction, so (0,-1) is used, which
                        ' is upward on screen.
                        _chainOutward = If(len > 0.001, New PointF(CSng(outX / len), CSng(outY / len)), New PointF(0, -1))
                        _chainOrientation = orientation
                        _chainLinePoint = probeGeometry.D1
                        _chainOrigin = If(DimensionChainMode = DimensionChainBaseline, _dimP1, _dimP2)
                        _dimStage = 3
                    End If
            End Select
            Invalidate()
            Return True
        End If

        ' Geen maatlijn-modus: klik selecteert.
        If TextSelectMode OrElse _inkMode Then Return False

        Dim mode As DimensionDragMode
        Dim dimension As DimensionObject = HitTestDimension(e.Location, mode)
        If dimension Is Nothing Then
            ' A click that hits nothing clears the dimension selection in every view and passes
            ' the click on.
            ClearDimensionSelectionGlobal() : Return False
        End If
        ' With a shape tool active, a hit dimension is neither selected nor consumed, so the tool
        ' gets the click.
        If _rectangleMode OrElse _lineMode OrElse _freeArrowMode Then Return False

        DimensionSelected?.Invoke(dimension)

        ' Selection is cleared in every view first, so only this view ends up owning the selected
        ' dimension.
        ClearDimensionSelectionGlobal()
        _selectedDimensionId = dimension.Id
        _selectedDimensionView = Me
        Invalidate()
        If e.Button = MouseButtons.Right Then
            ShowDimensionMenu(dimension, e.Location)
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return True
        ' A double click asks for the properties and starts no drag.
        If e.Clicks >= 2 Then
            DimensionEditRequested?.Invoke(dimension)
            Return True
        End If

        _draggingDimension = dimension
        _dimensionDragMode = mode
        _dimensionDragStartMouse = ToPagePoint(e.Location)
        ' The clone is the "before" state handed to DimensionChanged on mouse up. Capture keeps
        ' the mouse events coming when the pointer leaves the control.
        _dimensionDragBefore = dimension.Clone()
        _dimensionDragMoved = False
        Capture = True
        Return True
    End Function

    Private Function HandleDimensionMouseMove(e As MouseEventArgs) As Boolean
        If DimensionMode Then
            ' Keeps the preview point current; snapping is skipped in stage 2, where the mouse
            ' picks the offset.
            _dimMouse = ToPagePoint(e.Location)
            ' Bij het plaatsen van punten wordt gesnapt; bij het kiezen van de
            ' offset niet.
            If _dimStage <> 2 Then
                _dimMouse = SnapPagePoint(_dimMouse)
            Else
                ClearSnapMarker()
            End If
            Invalidate()
            Cursor = Cursors.Cross
            Return True
        End If

        If _draggingDimension IsNot Nothing Then
            ' Versleep de geselecteerde maatlijn: de eindpunten, het midden of
            ' de volledige maatlijn (inclusief tekst).
            Dim current As PointF = ToPagePoint(e.Location)
            Dim before As DimensionObject = _dimensionDragBefore
            Dim dimension As DimensionObject = _draggingDimension
            ' The drag only starts after 3 screen pixels of movement on some axis. Example: at
            ' zoom 2 a page delta of 1 is 2 px and is ignored. After the first real move the
            ' threshold no longer applies.
            If Not _dimensionDragMoved AndAlso Math.Abs(current.X - _dimensionDragStartMouse.X) * _zoomFactor < 3.0F AndAlso Math.Abs(current.Y - _dimensionDragStartMouse.Y) * _zoomFactor < 3.0F Then Return True
            _dimensionDragMoved = True
            Select Case _dimensionDragMode
                Case DimensionDragMode.Point1
                    ' Eindpunt verslepen ten opzichte van het andere punt.
                    Dim p = SnapAndConstrain(True, New PointF(before.P2X, before.P2Y), current)
                    dimension.P1X = p.X : dimension.P1Y = p.Y
                Case DimensionDragMode.Point2
                    Dim p = SnapAndConstrain(True, New PointF(before.P1X, before.P1Y), current)
                    dimension.P2X = p.X : dimension.P2Y = p.Y
                Case DimensionDragMode.Offset
                    ' Alleen de afstand van de maatlijn tot de punten wijzigen.
                    dimension.Offset = dimension.OffsetForPoint(current)
                Case Else ' het hele ding verplaatsen, met tekst en al
                    ' The total movement from the start is added to the snapshot, not to the live
                    ' object, so repeated moves do not add up errors.
                    Dim dx As Single = current.X - _dimensionDragStartMouse.X
                    Dim dy As Single = current.Y - _dimensionDragStartMouse.Y
                    dimension.P1X = before.P1X + dx : dimension.P1Y = before.P1Y + dy
                    dimension.P2X = before.P2X + dx : dimension.P2Y = before.P2Y + dy
            End Select
            ' Bounds are refreshed after every change.
            dimension.UpdateBounds()
            Invalidate()
            Return True
        End If

        ' Hover feedback only applies while no button is pressed and no text or ink tool is
        ' active.
        If e.Button <> MouseButtons.None OrElse TextSelectMode OrElse _inkMode Then Return False

        Dim mode As DimensionDragMode
        If HitTestDimension(e.Location, mode) IsNot Nothing Then
            _dimensionHover = True
            ' The body shows a move cursor; the handles (points and offset) show a hand.
            Cursor = If(mode = DimensionDragMode.Move, Cursors.SizeAll, Cursors.Hand)
            Return True
        End If
        ' The cursor is reset only if this code set it, so cursors set by other tools are left
        ' alone.
        If _dimensionHover Then
            _dimensionHover = False
            Cursor = Cursors.Default
        End If
        Return False
    End Function

    Private Function HandleDimensionMouseUp(e As MouseEventArgs) As Boolean
        ' Creation happens on mouse down, so in dimension mode mouse up is only consumed.
        If DimensionMode Then Return True
        If _draggingDimension Is Nothing Then Return False

        Dim dimension As DimensionObject = _draggingDimension
        _draggingDimension = Nothing
        _dimensionDragMode = DimensionDragMode.None
        ClearSnapMarker()
        Capture = False
        ' A click without movement raises no change, so no change is recorded for it.
        If _dimensionDragMoved Then
            _dimensionDragMoved = False
            DimensionChanged?.Invoke(dimension, _dimensionDragBefore)
        End If
        Return True
    End Function

    Private Sub ShowDimensionMenu(d As DimensionObject, location As Point)
        Dim menu As New ContextMenuStrip()
        menu.Items.Add(Localization.Tr("Dimension Properties..."), Nothing, Sub(s, a) DimensionEditRequested?.Invoke(d))
        ' The label offers the opposite of the current placement. Each edit clones first and
        ' reports (d, before), the same pattern the drag uses.
        menu.Items.Add(If(d.TextBelow, Localization.Tr("Text Above the Line"), Localization.Tr("Text Below the Line")), Nothing, Sub(s, a)
                                                                                                                Dim before = d.Clone()
                                                                                                                d.TextBelow = Not d.TextBelow
                                                                                                                DimensionChanged?.Invoke(d, before)
                                                                                                            End Sub)

        Dim typeMenu As New ToolStripMenuItem(Localization.Pick("Dimension Type", "Soort maatlijn"))
        For Each item In {
            New String() {"Horizontal", Localization.Pick("Horizontal", "Horizontaal")},
            New String() {"Vertical", Localization.Pick("Vertical", "Verticaal")},
            New String() {"Aligned", Localization.Pick("Aligned", "Uitgelijnd")}}
            ' kind is declared inside the loop, so each Click handler keeps its own orientation
            ' value.
            Dim kind As String = item(0)
            ' The current orientation is checked by an exact, case-sensitive match.
            Dim [option] As New ToolStripMenuItem(item(1)) With {.Checked = String.Equals(d.Orientation, kind, StringComparison.Ordinal)}
            AddHandler [option].Click, Sub(s, a)
                                           Dim before = d.Clone()
                                           d.Orientation = kind
                                           DimensionChanged?.Invoke(d, before)
                                       End Sub
            typeMenu.DropDownItems.Add([option])
        Next
        menu.Items.Add(typeMenu)
        menu.Items.Add(Localization.Tr("Open Comment"), Nothing, Sub(s, a) DimensionOpenCommentRequested?.Invoke(d))
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(Localization.Tr("Delete Dimension"), Nothing, Sub(s, a)
                                                                         ' The selection is cleared before the delete
                                                                         ' request, so no view keeps a handle on a removed
                                                                         ' dimension.
                                                                         ClearDimensionSelectionGlobal()
                                                                         DimensionDeleteRequested?.Invoke(d)
                                                                     End Sub)
        AddHandler menu.Closed, Sub(s, a) DimensionMenuClosed?.Invoke(d)
        ' Disposal is posted with BeginInvoke, so the menu is not disposed inside its own Closed
        ' event. DimensionMenuClosed was added first and runs before it.
        AddHandler menu.Closed, Sub(s, a) BeginInvoke(Sub() menu.Dispose())
        ' The menu position is the given location minus _viewOffset, relative to this control.
        menu.Show(Me, New Point(location.X - _viewOffset.X, location.Y - _viewOffset.Y))

    End Sub

    ' ── Formuliervelden ─────────────────────────────────────────────────────

    Public Shared Property FormWidgetProvider As Func(Of Integer, List(Of PdfFormWidget))
        Get
            ' Host-supplied; maps a page index to that page's widgets. GetFormWidgets calls it
            ' with this view's _pageIndex.
            Return _FormWidgetProvider
        End Get
        Set(value As Func(Of Integer, List(Of PdfFormWidget)))
            _FormWidgetProvider = value
        End Set
    End Property

    Public Shared Property FormValueChanged As Action(Of PdfFormField)
        Get
            ' Host callback taking a changed form field; being Shared, one handler serves every
            ' view.
            Return _FormValueChanged
        End Get
        Set(value As Action(Of PdfFormField))
            _FormValueChanged = value
        End Set
    End Property

    Public Shared Property FormEditAllowed As Func(Of Boolean)
        Get
            ' Host predicate read through this shared property.
            Return _FormEditAllowed
        End Get
        Set(value As Func(Of Boolean))
            _FormEditAllowed = value
        End Set
    End Property

    Public Shared Property FormNavigate As Action(Of PdfFormWidget, Boolean)
        Get
            ' Host callback taking a widget and a Boolean flag, shared by all views.
            Return _FormNavigate
        End Get
        Set(value As Action(Of PdfFormWidget, Boolean))
            _FormNavigate = value
        End Set
    End Property

    Public Shared Property FormFillEnabled As Boolean
        Get
            ' Shared flag, so turning form filling on or off affects every page view at once.
            Return _FormFillEnabled
        End Get
        Set(value As Boolean)
            _FormFillEnabled = value
        End Set
    End Property

    Public Shared Property ShowFormFieldHighlight As Boolean
        Get
            ' Shared flag for highlighting form fields in every view.
            Return _ShowFormFieldHighlight
        End Get
        Set(value As Boolean)
            _ShowFormFieldHighlight = value
        End Set
    End Property

    ''' <summary>
    ''' Legt de waarde van de actieve formulier-editor vast.
    ''' </summary>
    Public Shared Sub CommitActiveFormEditor()
        ' The shared field is copied to a local first, so the check and the call use the same
        ' view. When no editor is active this does nothing.
        Dim view As PdfPageView = _activeFormEditorView
        If view IsNot Nothing Then
            view.CloseFormEditor(True)
        End If
    End Sub

    Public Shared ReadOnly Property IsFormEditorActive As Boolean
        Get
            ' True only when a view owns an editor and that editor currently has the focus.
            Return _activeFormEditorView IsNot Nothing AndAlso _activeFormEditorView._formEditor IsNot Nothing AndAlso _activeFormEditorView._formEditor.Focused
        End Get
    End Property

    Private Function GetFormWidgets() As List(Of PdfFormWidget)
        ' A missing provider, or one that throws, yields Nothing, which callers treat as a page
        ' without widgets.
        If FormWidgetProvider Is Nothing Then Return Nothing
        Try
            Return FormWidgetProvider.Invoke(_pageIndex)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Zoekt het bovenste formulierveld onder scherm-positie.
    ''' </summary>
    Private Function HitTestFormWidget(location As Point) As PdfFormWidget
        Dim widgets As List(Of PdfFormWidget) = GetFormWidgets()
        If widgets Is Nothing OrElse widgets.Count = 0 Then Return Nothing
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' The same zoom clamp and division as ToPagePoint, so widgets are matched in page units.
        Dim pagePoint As New PointF(location.X / zoom, location.Y / zoom)
        ' Walks backwards so the widget listed last, which is on top, wins where widgets overlap.
        For index As Integer = widgets.Count - 1 To 0 Step -1
            If widgets(index).VisualRect.Contains(pagePoint) Then Return widgets(index)
        Next
        Return Nothing
    End Function

    Private Function GetFormScreenRect(widget As PdfFormWidget) As RectangleF
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' Scales every side of the page-space rectangle by the clamped zoom to get its screen
        ' rectangle.
        Return New RectangleF(widget.VisualRect.X * zoom, widget.VisualRect.Y * zoom, widget.VisualRect.Width * zoom, widget.VisualRect.Height * zoom)
    End Function

    Private Shared Function GetFormFontSize(widget As PdfFormWidget) As Single
        Dim field As PdfFormField = widget.Field
        ' An explicit field size above 0 always wins.
        If field.FontSize > 0.0F Then Return field.FontSize
        If field.IsMultiline Then Return 10.0F
        ' Otherwise 65% of the widget height, clamped to 6..12. Example: a height of 14 gives 9.1;
        ' a height of 30 gives 19.5, which is capped at 12.
        Return Math.Max(6.0F, Math.Min(12.0F, widget.VisualRect.Height * 0.65F))
    End Function
End Class
