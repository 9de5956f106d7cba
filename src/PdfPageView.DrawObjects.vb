' Paints the editor's overlay objects onto a zoomed PDF page preview in pixel space, and maps
' mouse positions back to PDF page coordinates. DrawEditorObjects walks the page's object list in
' three passes, so arrows, lines, free arrows, rectangles and images are painted first, text boxes
' next and notes last; each kind has its own Draw method. Every method reads the shared
' _zoomFactor, clamped to at least 0.1, and _pageSizePdf. Note, text and arrow-owner boxes are
' scaled as stored, while line, free-arrow, arrow-end and rectangle coordinates have Y measured
' upward and are flipped against the page height. Selection is tracked in nullable id fields, one
' per object kind, and each Draw method paints its own selection marks after the object itself.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public Class PdfPageView
    Inherits Control

    ''' <summary>
    ''' Draws the rubber-band arrow while a free arrow is being dragged, using a fixed thin blue pen
    ''' and the pen's built-in arrow cap instead of any object style. Y is flipped against the page
    ''' height: with a page height of 792, Y 700 and zoom 1.5, the pixel Y is (792 - 700) * 1.5 =
    ''' 138.
    ''' </summary>
    Private Sub DrawFreeArrowPreview(g As Graphics, startPdf As PointF, endPdf As PointF)
        ' The same 0.1 floor is used by every method, including ScreenToPdfPoint, so drawing and
        ' hit mapping stay consistent and the division there never sees zero.
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim p1 As New PointF(startPdf.X * zoom, (_pageSizePdf.Height - startPdf.Y) * zoom)
        Dim p2 As New PointF(endPdf.X * zoom, (_pageSizePdf.Height - endPdf.Y) * zoom)

        Using previewPen As New Pen(Color.DodgerBlue, 1.5F)
            previewPen.EndCap = LineCap.ArrowAnchor
            g.DrawLine(previewPen, p1, p2)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a sticky-note box in its stored box, which is scaled by zoom without a Y flip, and
    ''' rotates its body and text by whole quarter turns.
    ''' </summary>
    Private Sub DrawNote(g As Graphics, note As NoteObject)
        If g Is Nothing OrElse note Is Nothing Then
            Return
        End If

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim baseLeft As Single = note.X * zoom
        Dim baseTop As Single = note.Y * zoom
        Dim baseWidth As Single = note.Width * zoom
        Dim baseHeight As Single = note.Height * zoom

        ' VB's Mod keeps the sign of the dividend, so the +360 brings negatives into range: -90
        ' gives -90, then 270, then 270, and 450 gives 90. Angles that are not multiples of 90
        ' reach Case Else and are drawn unrotated.
        Dim normalizedRotation As Integer = ((note.Rotation Mod 360) + 360) Mod 360
        Dim drawWidth As Single
        Dim drawHeight As Single
        ' At a quarter turn the local width and height swap so the rotated body still covers the
        ' stored box exactly. For a 100 by 40 box at 90 degrees, the local body is 40 wide and 100
        ' tall, and after rotation it spans 100 across and 40 down.
        If normalizedRotation = 90 OrElse normalizedRotation = 270 Then
            drawWidth = baseHeight
            drawHeight = baseWidth
        Else
            drawWidth = baseWidth
            drawHeight = baseHeight
        End If

        ' Saving the state keeps the translation, rotation and smoothing from leaking into later
        ' objects; Restore sits in Finally so a drawing exception still unwinds them.
        Dim gState As GraphicsState = g.Save
        Try
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' Each case moves the origin to the corner of the stored box that becomes the local
            ' top-left after rotating clockwise. For example, at 180 degrees that corner is the
            ' bottom-right.
            Select Case normalizedRotation
                Case 0
                    g.TranslateTransform(baseLeft, baseTop)
                Case 90
                    g.TranslateTransform(baseLeft + baseWidth, baseTop)
                    g.RotateTransform(90.0F)
                Case 180
                    g.TranslateTransform(baseLeft + baseWidth, baseTop + baseHeight)
                    g.RotateTransform(180.0F)
                Case 270
                    g.TranslateTransform(baseLeft, baseTop + baseHeight)
                    g.RotateTransform(270.0F)
                Case Else
                    g.TranslateTransform(baseLeft, baseTop)
            End Select

            Dim bodyRect As New RectangleF(0.0F, 0.0F, drawWidth, drawHeight)
            Using backBrush As New SolidBrush(note.BackgroundColor)
                g.FillRectangle(backBrush, bodyRect)
            End Using

            ' The border pen scales with zoom but never drops below 1 pixel, so it stays visible
            ' at low zoom.
            Using borderPen As New Pen(note.BorderColor, Math.Max(1.0F, zoom))
                g.DrawRectangle(borderPen, bodyRect.X, bodyRect.Y, bodyRect.Width, bodyRect.Height)
            End Using

            Dim paddingPx As Single = note.Padding * zoom
            ' Width and height are floored at 1 pixel so padding larger than half the box cannot
            ' produce a negative layout rectangle.
            Dim textRect As New RectangleF(
                bodyRect.X + paddingPx,
                bodyRect.Y + paddingPx,
                Math.Max(1.0F, bodyRect.Width - (paddingPx * 2.0F)),
                Math.Max(1.0F, bodyRect.Height - (paddingPx * 2.0F)))

            Dim previewFontSize As Single = Math.Max(1.0F, note.FontSize * zoom)
            ' A pixel-unit font makes the zoomed size map directly to screen pixels.
            ' GenericTypographic drops GDI+'s extra glyph padding, and ellipsis trimming marks
            ' text that overflows the box.
            Using noteFont As New Font("Arial", previewFontSize, FontStyle.Regular, GraphicsUnit.Pixel)
                Using textBrush As New SolidBrush(note.ForeColor)
                    Using textFormat As New StringFormat(StringFormat.GenericTypographic)
                        textFormat.Alignment = StringAlignment.Near
                        textFormat.LineAlignment = StringAlignment.Near
                        textFormat.Trimming = StringTrimming.EllipsisCharacter
                        g.DrawString(If(note.Text, String.Empty), noteFont, textBrush, textRect, textFormat)
                    End Using
                End Using
            End Using
        Finally
            g.Restore(gState)
        End Try

        ' The selection frame is drawn after Restore, in unrotated page space around the stored
        ' box. It is inset by 1 pixel so the 2-pixel pen stays inside the box.
        Dim isSelected As Boolean = _selectedNoteId.HasValue AndAlso _selectedNoteId.Value = note.Id
        If isSelected Then
            Dim bounds As New RectangleF(baseLeft, baseTop, baseWidth, baseHeight)
            Using selectionPen As New Pen(Color.DodgerBlue, 2.0F)
                g.DrawRectangle(selectionPen, bounds.X + 1.0F, bounds.Y + 1.0F, Math.Max(1.0F, bounds.Width - 2.0F), Math.Max(1.0F, bounds.Height - 2.0F))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws an arrow anchored to a note. The owner note is found by a linear scan of the page
    ''' objects, and the arrow is skipped when it has no owner id or no note carries that id. The
    ''' shaft runs from the point GetRectangleEdgePoint returns for the note's pixel rectangle
    ''' toward the Y-flipped end point.
    ''' </summary>
    Private Sub DrawArrow(g As Graphics, arrow As ArrowObject)
        If _editorPage Is Nothing OrElse arrow Is Nothing OrElse Not arrow.IsVisible Then
            Return
        End If

        Dim ownerNote As NoteObject = Nothing
        If arrow.OwnerObjectId.HasValue Then
            For Each editorObj As EditorObject In _editorPage.Objects
                Dim note As NoteObject = TryCast(editorObj, NoteObject)
                If note IsNot Nothing AndAlso note.Id = arrow.OwnerObjectId.Value Then
                    ownerNote = note
                    Exit For
                End If
            Next
        End If

        If ownerNote Is Nothing Then
            Return
        End If

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim noteRect As New RectangleF(ownerNote.X * zoom, ownerNote.Y * zoom, ownerNote.Width * zoom, ownerNote.Height * zoom)
        Dim endPointPreview As New PointF(arrow.EndX * zoom, (_pageSizePdf.Height - arrow.EndY) * zoom)
        Dim startPoint As PointF = GetRectangleEdgePoint(noteRect, endPointPreview)

        Dim lineWidth As Single = Math.Max(1.0F, arrow.LineWidth * zoom)
        Using shaftPen As New Pen(arrow.LineColor, lineWidth)
            shaftPen.StartCap = LineCap.Round
            ' A flat end cap keeps the shaft from extending past its end point, so it does not
            ' poke through the tip of the head drawn afterward.
            shaftPen.EndCap = LineCap.Flat
            g.DrawLine(shaftPen, startPoint, endPointPreview)
        End Using

        DrawArrowHead(g, startPoint, endPointPreview, arrow)
    End Sub

    ''' <summary>
    ''' Builds a triangle whose tip is at toPoint. For a shaft from (0,0) to (100,0) with zoom 1,
    ''' HeadLength 10 and HeadWidth 6, the unit vector is (1,0), the base is (90,0), the
    ''' perpendicular is (0,1), and the wings are (90,6) and (90,-6). HeadWidth is offset to each
    ''' side, so the base spans twice its value.
    ''' </summary>
    Private Sub DrawArrowHead(g As Graphics, fromPoint As PointF, toPoint As PointF, arrow As ArrowObject)
        Dim dirX As Double = toPoint.X - fromPoint.X
        Dim dirY As Double = toPoint.Y - fromPoint.Y
        Dim length As Double = Math.Sqrt(dirX * dirX + dirY * dirY)
        ' Below 1 pixel the direction is unreliable and the division that follows would amplify
        ' rounding, so no head is drawn.
        If length < 1.0 Then
            Return
        End If

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' Head sizes are floored at 1 pixel so a zero or tiny setting still yields a visible head.
        Dim headLength As Double = Math.Max(1.0, CDbl(arrow.HeadLength * zoom))
        Dim headWidth As Double = Math.Max(1.0, CDbl(arrow.HeadWidth * zoom))

        Dim unitX As Double = dirX / length
        Dim unitY As Double = dirY / length
        Dim baseX As Double = toPoint.X - unitX * headLength
        Dim baseY As Double = toPoint.Y - unitY * headLength
        Dim perpX As Double = -unitY
        Dim perpY As Double = unitX

        Dim leftX As Double = baseX + perpX * headWidth
        Dim leftY As Double = baseY + perpY * headWidth
        Dim rightX As Double = baseX - perpX * headWidth
        Dim rightY As Double = baseY - perpY * headWidth

        Dim headPoints(2) As PointF
        headPoints(0) = toPoint
        headPoints(1) = New PointF(CSng(leftX), CSng(leftY))
        headPoints(2) = New PointF(CSng(rightX), CSng(rightY))

        ' OpenArrow strokes only the two sides from the tip with the shaft's width. Every other
        ' style fills the triangle in the line colour.
        Select Case arrow.HeadStyle
            Case ArrowHeadStyle.OpenArrow
                Using headPen As New Pen(arrow.LineColor, Math.Max(1.0F, arrow.LineWidth * zoom))
                    headPen.StartCap = LineCap.Round
                    headPen.EndCap = LineCap.Round
                    g.DrawLine(headPen, toPoint, New PointF(CSng(leftX), CSng(leftY)))
                    g.DrawLine(headPen, toPoint, New PointF(CSng(rightX), CSng(rightY)))
                End Using
            Case Else
                Using headBrush As New SolidBrush(arrow.LineColor)
                    g.FillPolygon(headBrush, headPoints)
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' Paint order sets stacking: first-pass shapes sit beneath text, and notes sit on top of
    ''' everything. Anchored arrows are drawn before their notes, so a note covers the start of any
    ''' arrow that overlaps it. Anti-aliasing set here stays on for every object drawn afterward.
    ''' </summary>
    Private Sub DrawEditorObjects(g As Graphics)
        If _editorPage Is Nothing Then Return
        g.SmoothingMode = SmoothingMode.AntiAlias

        For Each editorObj As EditorObject In _editorPage.Objects
            Dim arrowObj As ArrowObject = TryCast(editorObj, ArrowObject)
            ' Continue For stops further type checks once an object has matched a kind, so an
            ' object is drawn at most once in this pass.
            If arrowObj IsNot Nothing AndAlso arrowObj.IsVisible Then
                DrawArrow(g, arrowObj)
                Continue For
            End If
            Dim lineObj As LineObject = TryCast(editorObj, LineObject)
            If lineObj IsNot Nothing AndAlso lineObj.IsVisible Then
                DrawLineObject(g, lineObj)
                Continue For
            End If
            Dim freeArrowObj As FreeArrowObject = TryCast(editorObj, FreeArrowObject)
            If freeArrowObj IsNot Nothing AndAlso freeArrowObj.IsVisible Then
                DrawFreeArrowObject(g, freeArrowObj)
                Continue For
            End If
            Dim rectObj As RectangleObject = TryCast(editorObj, RectangleObject)
            If rectObj IsNot Nothing AndAlso rectObj.IsVisible Then
                DrawRectangleObject(g, rectObj)
                Continue For
            End If
            Dim imageObj As ImageObject = TryCast(editorObj, ImageObject)
            If imageObj IsNot Nothing AndAlso imageObj.IsVisible Then
                DrawImageObject(g, imageObj)
            End If
        Next

        For Each editorObj As EditorObject In _editorPage.Objects
            Dim textObj As TextObject = TryCast(editorObj, TextObject)
            If textObj IsNot Nothing AndAlso textObj.IsVisible Then
                DrawTextObject(g, textObj)
            End If
        Next

        For Each editorObj As EditorObject In _editorPage.Objects
            Dim noteObj As NoteObject = TryCast(editorObj, NoteObject)
            If noteObj IsNot Nothing AndAlso noteObj.IsVisible Then
                DrawNote(g, noteObj)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws a text box in its stored box, scaled by zoom without a Y flip, optionally rotated by a
    ''' quarter turn, with an optional inset border and, when selected, a dashed frame and resize
    ''' handles.
    ''' </summary>
    Private Sub DrawTextObject(g As Graphics, textObj As TextObject)
        If textObj Is Nothing Then
            Return
        End If

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim rect As New RectangleF(textObj.X * zoom, textObj.Y * zoom, textObj.Width * zoom, textObj.Height * zoom)
        ' Zero or negative sizes are skipped before any font or transform work.
        If rect.Width <= 0.0F OrElse rect.Height <= 0.0F Then
            Return
        End If

        Dim normalizedRotation As Integer = ((textObj.Rotation Mod 360) + 360) Mod 360
        Dim style As FontStyle = FontStyle.Regular
        If textObj.Bold Then style = style Or FontStyle.Bold
        If textObj.Italic Then style = style Or FontStyle.Italic
        If textObj.Underline Then style = style Or FontStyle.Underline

        Dim fontSize As Single = Math.Max(1.0F, textObj.FontSize * zoom)
        Dim familyName As String = textObj.FontFamily
        ' A blank family name falls back to Segoe UI before the font is built.
        If String.IsNullOrWhiteSpace(familyName) Then
            familyName = "Segoe UI"
        End If

        Dim drawWidth As Single
        Dim drawHeight As Single
        ' The width and height swap for quarter turns so the local layout rectangle fills the
        ' stored box after rotation.
        If normalizedRotation = 90 OrElse normalizedRotation = 270 Then
            drawWidth = rect.Height
            drawHeight = rect.Width
        Else
            drawWidth = rect.Width
            drawHeight = rect.Height
        End If
        Dim drawRect As New RectangleF(0.0F, 0.0F, drawWidth, drawHeight)

        Dim gState As GraphicsState = g.Save
        Try
            ' Matrix mapping so that at 90°, the top edge points to the right and reading is left→right
            Dim mx As Matrix = Nothing
            Try
                Select Case normalizedRotation
                    Case 0
                        ' Each matrix maps local (x, y) to (x*m11 + y*m21 + dx, x*m12 + y*m22 +
                        ' dy). For rect (10,20,100,40) at 90 degrees, the point is (110 - y, 20 +
                        ' x). Local (0,0) lands at (110,20) and local (40,100) lands at (10,60),
                        ' covering the box.
                        mx = New Matrix(1.0F, 0.0F, 0.0F, 1.0F, rect.Left, rect.Top)
                    Case 90
                        mx = New Matrix(0.0F, 1.0F, -1.0F, 0.0F, rect.Right, rect.Top)
                    Case 180
                        mx = New Matrix(-1.0F, 0.0F, 0.0F, -1.0F, rect.Right, rect.Bottom)
                    Case 270
                        mx = New Matrix(0.0F, -1.0F, 1.0F, 0.0F, rect.Left, rect.Bottom)
                    Case Else
                        mx = New Matrix(1.0F, 0.0F, 0.0F, 1.0F, rect.Left, rect.Top)
                End Select
                ' MultiplyTransform combines the matrix with the current transform. The matrix is
                ' disposed in Finally whichever case built it.
                g.MultiplyTransform(mx)
            Finally
                If mx IsNot Nothing Then mx.Dispose()
            End Try

            ' Draw text inside local region [0,0,drawWidth,drawHeight]
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Near
                sf.LineAlignment = StringAlignment.Near
                sf.Trimming = StringTrimming.EllipsisCharacter
                ' LineLimit keeps partial lines out of the box, so only whole lines are shown, and
                ' trimming adds the ellipsis.
                sf.FormatFlags = StringFormatFlags.LineLimit
                Try
                    Using textFont As New Font(familyName, fontSize, style, GraphicsUnit.Pixel)
                        Using textBrush As New SolidBrush(textObj.TextColor)
                            g.DrawString(If(textObj.Text, String.Empty), textFont, textBrush, drawRect, sf)
                        End Using
                    End Using
                Catch ex As ArgumentException
                    ' Fallback: render with a generic font when the stored font cannot be created.
                    Using fallbackFont As New Font("Segoe UI", fontSize, style, GraphicsUnit.Pixel)
                        Using textBrush As New SolidBrush(textObj.TextColor)
                            g.DrawString(If(textObj.Text, String.Empty), fallbackFont, textBrush, drawRect, sf)
                        End Using
                    End Using
                End Try
            End Using

            ' An inset pen keeps the border stroke inside the local rectangle, so thick borders do
            ' not spill past the box. The border rotates along with the text.
            If textObj.BorderEnabled AndAlso textObj.BorderWidth > 0.0F Then
                Dim strokeWidth As Single = Math.Max(1.0F, textObj.BorderWidth * zoom)
                Using borderPen As New Pen(textObj.BorderColor, strokeWidth)
                    borderPen.Alignment = PenAlignment.Inset
                    g.DrawRectangle(borderPen, drawRect.X, drawRect.Y, drawRect.Width, drawRect.Height)
                End Using
            End If
        Finally
            g.Restore(gState)
        End Try

        ' The selection frame uses the unrotated pixel rect after Restore, so it frames the stored
        ' box at any rotation.
        Dim isSelected As Boolean = _selectedTextId.HasValue AndAlso _selectedTextId.Value = textObj.Id
        If isSelected Then
            Using selectionPen As New Pen(Color.DodgerBlue, 1.5F)
                selectionPen.DashStyle = DashStyle.Dash
                g.DrawRectangle(selectionPen, rect.X, rect.Y, rect.Width, rect.Height)
            End Using
            DrawTextResizeHandles(g, textObj)
        End If
    End Sub

    ''' <summary>
    ''' Unlike DrawArrowHead, this takes sizes already in pixels and a half-width that is offset to
    ''' each side. It also applies no 1-pixel floor, so zero sizes collapse the head onto the tip.
    ''' </summary>
    Private Sub DrawFreeArrowHead(g As Graphics, tip As PointF, fromPoint As PointF, style As ArrowHeadStyle, headColor As Color, headLength As Single, headHalfWidth As Single, lineWidth As Single)
        Dim dx As Single = tip.X - fromPoint.X
        Dim dy As Single = tip.Y - fromPoint.Y
        Dim dist As Single = CSng(Math.Sqrt(CDbl(dx * dx + dy * dy)))
        ' Coincident points give no direction, and dividing by a near-zero distance would produce
        ' huge or invalid coordinates.
        If dist < 0.01F Then Return
        Dim ux As Single = dx / dist
        Dim uy As Single = dy / dist
        Dim px As Single = -uy
        Dim py As Single = ux
        Dim base As New PointF(tip.X - ux * headLength, tip.Y - uy * headLength)
        Dim wing1 As New PointF(base.X + px * headHalfWidth, base.Y + py * headHalfWidth)
        Dim wing2 As New PointF(base.X - px * headHalfWidth, base.Y - py * headHalfWidth)

        If style = ArrowHeadStyle.OpenArrow Then
            Using p As New Pen(headColor, lineWidth)
                p.StartCap = LineCap.Round : p.EndCap = LineCap.Round
                g.DrawLine(p, tip, wing1)
                g.DrawLine(p, tip, wing2)
            End Using
        Else
            Using b As New SolidBrush(headColor)
                g.FillPolygon(b, New PointF() {tip, wing1, wing2})
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws a free-standing arrow whose two endpoints are both stored with Y measured upward. The
    ''' shaft is drawn first and then the heads, so each head sits over the shaft end.
    ''' </summary>
    Private Sub DrawFreeArrowObject(g As Graphics, arrow As FreeArrowObject)
        If arrow Is Nothing Then Return

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' Both endpoints use the same flip as DrawFreeArrowPreview, so the finished arrow lands
        ' where the preview was.
        Dim startPoint As New PointF(arrow.StartX * zoom, (_pageSizePdf.Height - arrow.StartY) * zoom)
        Dim endPoint As New PointF(arrow.EndX * zoom, (_pageSizePdf.Height - arrow.EndY) * zoom)
        Dim lineWidthPx As Single = Math.Max(1.0F, arrow.LineWidth * zoom)

        ' Draw the shaft line first
        Using shaftPen As New Pen(arrow.LineColor, lineWidthPx)
            shaftPen.StartCap = LineCap.Round
            shaftPen.EndCap = LineCap.Round
            g.DrawLine(shaftPen, startPoint, endPoint)
        End Using

        ' Draw end-point arrowhead
        DrawFreeArrowHead(g, endPoint, startPoint, arrow.HeadStyle, arrow.LineColor,
            arrow.HeadLength * zoom, arrow.HeadWidth * zoom / 2.0F, lineWidthPx)

        ' Draw start-point arrowhead when configured
        If arrow.HasStartHead Then
            ' The start head points back toward the start by swapping tip and origin. It uses
            ' StartHeadStyle but the same length and width as the end head.
            DrawFreeArrowHead(g, startPoint, endPoint, arrow.StartHeadStyle, arrow.LineColor,
                arrow.HeadLength * zoom, arrow.HeadWidth * zoom / 2.0F, lineWidthPx)
        End If

        ' Selection handles: draw endpoint circles
        Dim isSelected As Boolean = _selectedFreeArrowId.HasValue AndAlso _selectedFreeArrowId.Value = arrow.Id
        If isSelected Then
            ' Handle circles are a fixed 11 pixels at every zoom, centred on each endpoint.
            Dim hs As Single = 11.0F
            Using bg As New SolidBrush(Color.White), handlePen As New Pen(Color.DodgerBlue, 1.5F)
                Dim r1 As New RectangleF(startPoint.X - hs / 2.0F, startPoint.Y - hs / 2.0F, hs, hs)
                Dim r2 As New RectangleF(endPoint.X - hs / 2.0F, endPoint.Y - hs / 2.0F, hs, hs)
                g.FillEllipse(bg, r1)
                g.DrawEllipse(handlePen, r1)
                g.FillEllipse(bg, r2)
                g.DrawEllipse(handlePen, r2)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws a plain segment with both endpoints Y-flipped against the page height, with round caps
    ''' at both ends.
    ''' </summary>
    Private Sub DrawLineObject(g As Graphics, line As LineObject)
        If line Is Nothing Then
            Return
        End If

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim startPdf As New PointF(line.StartX, line.StartY)
        Dim endPdf As New PointF(line.EndX, line.EndY)

        Dim startPoint As New PointF(startPdf.X * zoom, (_pageSizePdf.Height - startPdf.Y) * zoom)
        Dim endPoint As New PointF(endPdf.X * zoom, (_pageSizePdf.Height - endPdf.Y) * zoom)
        Dim lineWidthPx As Single = Math.Max(1.0F, line.LineWidth * zoom)

        Using linePen As New Pen(line.LineColor, lineWidthPx)
            linePen.StartCap = LineCap.Round
            linePen.EndCap = LineCap.Round
            g.DrawLine(linePen, startPoint, endPoint)
        End Using

        ' When selected, a thin dashed line is laid over the segment, and circular handles like
        ' the free arrow's mark the two endpoints.
        Dim isSelected As Boolean = _selectedLineId.HasValue AndAlso _selectedLineId.Value = line.Id
        If isSelected Then
            Using selectionPen As New Pen(Color.DodgerBlue, 1.0F)
                selectionPen.DashStyle = DashStyle.Dash
                g.DrawLine(selectionPen, startPoint, endPoint)
            End Using
            Dim handleSize As Single = 11.0F
            Using handleBrush As New SolidBrush(Color.White), handlePen As New Pen(Color.DodgerBlue, 1.5F)
                Dim rect1 As New RectangleF(startPoint.X - handleSize / 2.0F, startPoint.Y - handleSize / 2.0F, handleSize, handleSize)
                Dim rect2 As New RectangleF(endPoint.X - handleSize / 2.0F, endPoint.Y - handleSize / 2.0F, handleSize, handleSize)
                g.FillEllipse(handleBrush, rect1)
                g.DrawEllipse(handlePen, rect1)
                g.FillEllipse(handleBrush, rect2)
                g.DrawEllipse(handlePen, rect2)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws a rectangle or ellipse whose stored X and Y are the lower-left corner with Y measured
    ''' upward. Fill, border and selection are painted in that order.
    ''' </summary>
    Private Sub DrawRectangleObject(g As Graphics, rectObject As RectangleObject)
        If rectObject Is Nothing Then
            Return
        End If

        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' The pixel top comes from the top edge in PDF terms. With page height 792, Y 100, Height
        ' 50 and zoom 2, the top is (792 - 100 - 50) * 2 = 1284.
        Dim rectPx As New RectangleF(
            rectObject.X * zoom,
            (_pageSizePdf.Height - rectObject.Y - rectObject.Height) * zoom,
            rectObject.Width * zoom,
            rectObject.Height * zoom)

        If rectObject.FillEnabled Then
            ' Opacity is clamped to 0–100 and scaled to 0–255. 50 gives 127.5, which CInt rounds
            ' half to even as 128, and 100 gives 255.
            Dim opacityPercent As Integer = Math.Max(0, Math.Min(100, rectObject.FillOpacity))
            Dim fillAlpha As Integer = CInt(CDbl(opacityPercent) / 100.0 * 255.0)
            Dim fillColor As Color = Color.FromArgb(fillAlpha, rectObject.FillColor)
            Using fillBrush As New SolidBrush(fillColor)
                If rectObject.IsEllipse Then
                    ' Anti-aliasing is switched on only around the ellipse and then restored to
                    ' the caller's mode.
                    Dim prevSmoothing As SmoothingMode = g.SmoothingMode
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.FillEllipse(fillBrush, rectPx)
                    g.SmoothingMode = prevSmoothing
                Else
                    g.FillRectangle(fillBrush, rectPx)
                End If
            End Using
        End If

        Dim lineWidthPx As Single = Math.Max(1.0F, rectObject.LineWidth * zoom)
        Using borderPen As New Pen(rectObject.LineColor, lineWidthPx)
            borderPen.LineJoin = LineJoin.Round
            If rectObject.IsEllipse Then
                ' The ellipse is shrunk by half the pen width on each side so its stroke stays
                ' inside the box. A rectangle border is instead centred on the box edge.
                Dim inset As Single = lineWidthPx / 2.0F
                Dim ellipseRect As New RectangleF(
                    rectPx.X + inset,
                    rectPx.Y + inset,
                    Math.Max(1.0F, rectPx.Width - lineWidthPx),
                    Math.Max(1.0F, rectPx.Height - lineWidthPx))
                Dim prevSmoothing As SmoothingMode = g.SmoothingMode
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.DrawEllipse(borderPen, ellipseRect)
                g.SmoothingMode = prevSmoothing
            Else
                g.DrawRectangle(borderPen, rectPx.X, rectPx.Y, rectPx.Width, rectPx.Height)
            End If
        End Using

        Dim isSelected As Boolean = _selectedRectangleId.HasValue AndAlso _selectedRectangleId.Value = rectObject.Id
        If isSelected Then
            Using selectionPen As New Pen(Color.DodgerBlue, 1.0F)
                selectionPen.DashStyle = DashStyle.Dash
                g.DrawRectangle(selectionPen, rectPx.X, rectPx.Y, rectPx.Width, rectPx.Height)
            End Using

            ' Eight square handles sit at the corners and edge midpoints, sized by
            ' GetHandleVisualSize rather than by zoom.
            Dim handleSize As Single = GetHandleVisualSize()
            Dim half As Single = handleSize / 2.0F
            Dim cx As Single = rectPx.Left + rectPx.Width / 2.0F
            Dim cy As Single = rectPx.Top + rectPx.Height / 2.0F
            Dim handlePoints(7) As PointF
            handlePoints(0) = New PointF(rectPx.Left, rectPx.Top)
            handlePoints(1) = New PointF(cx, rectPx.Top)
            handlePoints(2) = New PointF(rectPx.Right, rectPx.Top)
            handlePoints(3) = New PointF(rectPx.Left, cy)
            handlePoints(4) = New PointF(rectPx.Right, cy)
            handlePoints(5) = New PointF(rectPx.Left, rectPx.Bottom)
            handlePoints(6) = New PointF(cx, rectPx.Bottom)
            handlePoints(7) = New PointF(rectPx.Right, rectPx.Bottom)

            Using handleBrush As New SolidBrush(Color.White)
                Using handlePen As New Pen(Color.DodgerBlue, 1.5F)
                    For Each pt As PointF In handlePoints
                        Dim hr As New RectangleF(pt.X - half, pt.Y - half, handleSize, handleSize)
                        g.FillRectangle(handleBrush, hr)
                        g.DrawRectangle(handlePen, hr.X, hr.Y, hr.Width, hr.Height)
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Inverts the Y-flipped mapping used for lines, arrows and rectangles, then clamps the result
    ''' to the page. At zoom 2 on a 612 by 792 page, screen (100,300) gives x = 50 and y = 792 - 150
    ''' = 642. Points past the page edge snap onto it.
    ''' </summary>
    Private Function ScreenToPdfPoint(screenPoint As Point) As PointF
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim xPdf As Single = screenPoint.X / zoom
        Dim yScreenPdf As Single = screenPoint.Y / zoom
        Dim yPdf As Single = _pageSizePdf.Height - yScreenPdf
        xPdf = Math.Max(0.0F, Math.Min(xPdf, _pageSizePdf.Width))
        yPdf = Math.Max(0.0F, Math.Min(yPdf, _pageSizePdf.Height))
        Return New PointF(xPdf, yPdf)
    End Function

End Class
