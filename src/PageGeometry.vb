''' <summary>
''' Centralized page coordinate and rotation conversions.
''' Coordinate systems:
''' editor: top-left origin, +Y down, in the visual page space
''' visual: bottom-left origin, +Y up, in the rotated (visual) page space
''' pdf: bottom-left origin, +Y up, in the unrotated page space
''' </summary>
Public NotInheritable Class PageGeometry
    ''' <summary>
    ''' The private constructor prevents instances, so every member is used through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' In VB, Mod keeps the sign of the dividend, so the extra +360 lifts negative remainders into
    ''' range. For example, -90 gives -90, then 270, then 270, and 450 gives 90, then 450, then 90.
    ''' The result is always in 0..359.
    ''' </summary>
    Public Shared Function NormalizeRotation(rotation As Integer) As Integer
        Return ((rotation Mod 360) + 360) Mod 360
    End Function

    ''' <summary>
    ''' CInt rounds halves to even. For example, 135 gives 1.5, which rounds to 2 and yields 180,
    ''' while 45 gives 0.5, which rounds to 0 and yields 0. The value -90 gives -1, then -90, then
    ''' 270. A Double too large for Integer makes CInt throw OverflowException.
    ''' </summary>
    Public Shared Function SnapRotation(rotation As Double) As Integer
        Return NormalizeRotation(CInt(rotation / 90.0R) * 90)
    End Function

    ''' <summary>
    ''' True only for 90 and 270 after normalizing. A value that is not a multiple of 90, such as
    ''' 45, is false.
    ''' </summary>
    Public Shared Function IsQuarterTurn(rotation As Integer) As Boolean
        Dim r = NormalizeRotation(rotation)
        Return r = 90 OrElse r = 270
    End Function

    ''' <summary>
    ''' For quarter turns, width and height are swapped. For example, a 612×792 page at 90 has a
    ''' visual size of 792×612.
    ''' </summary>
    Public Shared Function VisualPageSize(pageWidth As Single, pageHeight As Single, rotation As Integer) As SizeF
        If IsQuarterTurn(rotation) Then
            Return New SizeF(pageHeight, pageWidth)
        End If
        Return New SizeF(pageWidth, pageHeight)
    End Function

    ''' <summary>
    ''' Any normalized rotation other than 90, 180 or 270, including 45, falls through to the
    ''' identity. Example: rotation 90 with pageWidth 612 maps visual (100, 50) to pdf (562, 100).
    ''' </summary>
    Public Shared Function VisualToPdf(x As Single, y As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As PointF
        Select Case NormalizeRotation(rotation)
            Case 90
                Return New PointF(pageWidth - y, x)
            Case 180
                Return New PointF(pageWidth - x, pageHeight - y)
            Case 270
                Return New PointF(y, pageHeight - x)
            Case Else
                Return New PointF(x, y)
        End Select
    End Function

    ''' <summary>
    ''' This is the exact inverse of VisualToPdf for each case. Example: at 90 with pageWidth 612,
    ''' pdf (562, 100) maps back to (100, 50). At 270, VisualToPdf's (y, H−x) is undone by (H−y',
    ''' x').
    ''' </summary>
    Public Shared Function PdfToVisual(x As Single, y As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As PointF
        Select Case NormalizeRotation(rotation)
            Case 90
                Return New PointF(y, pageWidth - x)
            Case 180
                Return New PointF(pageWidth - x, pageHeight - y)
            Case 270
                Return New PointF(pageHeight - y, x)
            Case Else
                Return New PointF(x, y)
        End Select
    End Function

    ''' <summary>
    ''' The flip uses the visual height, so rotation matters. Example: a 612×792 page at 90 has a
    ''' visual height of 612, so editor y 100 becomes visual y 512. The same formula serves both
    ''' directions because the flip is its own inverse.
    ''' </summary>
    Public Shared Function EditorYToVisualY(editorY As Single, pageWidth As Single, pageHeight As Single, rotation As Integer) As Single
        Return VisualPageSize(pageWidth, pageHeight, rotation).Height - editorY
    End Function

    Public Shared Function VisualYToEditorY(visualY As Single, pageWidth As Single, pageHeight As Single, rotation As Integer) As Single
        Return VisualPageSize(pageWidth, pageHeight, rotation).Height - visualY
    End Function

    Public Shared Function EditorRectToPdfRect(x As Single, y As Single, width As Single, height As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As RectangleF
        ' Editor y is the top edge, so the visual top is H−y and the bottom lies one height lower.
        ' Example: rotation 0, H 792, rect (10, 20, 100, 50) gives top 772 and bottom 722, which
        ' yields pdf (10, 722, 100, 50).
        Dim visualTop = EditorYToVisualY(y, pageWidth, pageHeight, rotation)
        Dim visualBottom = visualTop - height
        Return VisualRectToPdfRect(x, visualBottom, x + width, visualTop, rotation, pageWidth, pageHeight)
    End Function

    Public Shared Function VisualRectToPdfRect(left As Single, bottom As Single, right As Single, top As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As RectangleF
        ' Rotation can swap which corner ends up as the minimum, for example at 90 the visual left
        ' edge maps to the larger pdf x. FromCorners therefore re-sorts the corners instead of
        ' trusting their order.
        Dim p1 = VisualToPdf(left, bottom, rotation, pageWidth, pageHeight)
        Dim p2 = VisualToPdf(right, top, rotation, pageWidth, pageHeight)
        Return FromCorners(p1, p2)
    End Function

    Public Shared Function PdfRectToVisualRect(x1 As Single, y1 As Single, x2 As Single, y2 As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As RectangleF
        Dim p1 = PdfToVisual(x1, y1, rotation, pageWidth, pageHeight)
        Dim p2 = PdfToVisual(x2, y2, rotation, pageWidth, pageHeight)
        Return FromCorners(p1, p2)
    End Function

    Public Shared Function PdfRectToEditorRect(x1 As Single, y1 As Single, x2 As Single, y2 As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As RectangleF
        Dim visualRect = PdfRectToVisualRect(x1, y1, x2, y2, rotation, pageWidth, pageHeight)
        ' RectangleF.Bottom is Y+Height, which is the largest visual y and hence the top edge.
        ' Flipping it gives the editor top. Example: pdf (10, 722)–(110, 772) at rotation 0, H 792
        ' gives Bottom 772 and editor y 20, which round-trips EditorRectToPdfRect.
        Dim editorBottom = VisualYToEditorY(visualRect.Bottom, pageWidth, pageHeight, rotation)
        Return New RectangleF(visualRect.X, editorBottom, visualRect.Width, visualRect.Height)
    End Function

    ''' <summary>
    ''' The rectangle spanned by two opposite corners given in any order.
    ''' </summary>
    Public Shared Function NormalizeRect(x1 As Single, y1 As Single, x2 As Single, y2 As Single) As RectangleF
        Return FromCorners(New PointF(x1, y1), New PointF(x2, y2))
    End Function

    Private Shared Function FromCorners(p1 As PointF, p2 As PointF) As RectangleF
        ' "top" here is the smaller y. In the bottom-up pdf and visual spaces it is actually the
        ' lower edge. Width and height are never negative.
        Dim left = Math.Min(p1.X, p2.X)
        Dim top = Math.Min(p1.Y, p2.Y)
        Return New RectangleF(left, top, Math.Max(p1.X, p2.X) - left, Math.Max(p1.Y, p2.Y) - top)
    End Function

    ''' <summary>
    ''' Under the System.Drawing Matrix convention, x' = m11·x + m21·y + dx and y' = m12·x + m22·y +
    ''' dy. For example, case 90 gives (W−y, x), which matches VisualToPdf.
    ''' </summary>
    Public Shared Function VisualToPdfMatrix(rotation As Integer, pageWidth As Single, pageHeight As Single) As Single()
        'Matrix order: m11, m12, m21, m22, dx, dy (as in the Matrix constructor).
        Select Case NormalizeRotation(rotation)
            Case 90
                Return {0.0F, 1.0F, -1.0F, 0.0F, pageWidth, 0.0F}
            Case 180
                Return {-1.0F, 0.0F, 0.0F, -1.0F, pageWidth, pageHeight}
            Case 270
                Return {0.0F, -1.0F, 1.0F, 0.0F, 0.0F, pageHeight}
            Case Else
                Return {1.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F}
        End Select
    End Function

    ''' <summary>
    ''' Rotating clockwise: the new x is the distance from the old bottom edge (oldH−y−height), the
    ''' new y is the old x, and the size swaps. Example: old page 612×792 with rect (10, 20, 100,
    ''' 50) gives (722, 10, 50, 100).
    ''' </summary>
    Public Shared Function RotateEditorRectClockwise(x As Single, y As Single, width As Single, height As Single, oldVisualPageHeight As Single) As RectangleF
        Return New RectangleF(oldVisualPageHeight - y - height, x, height, width)
    End Function

    ''' <summary>
    ''' Rotating counterclockwise: the new y is the distance from the old right edge. Example: old
    ''' width 612 with rect (10, 20, 100, 50) gives (20, 502, 50, 100), which fits the new 792×612
    ''' page.
    ''' </summary>
    Public Shared Function RotateEditorRectCounterClockwise(x As Single, y As Single, width As Single, height As Single, oldVisualPageWidth As Single) As RectangleF
        Return New RectangleF(y, oldVisualPageWidth - x - width, height, width)
    End Function

    ''' <summary>
    ''' This is the point form of the rectangle rotation and has no size term. Example: (10, 20)
    ''' with oldH 792 gives (772, 10).
    ''' </summary>
    Public Shared Function RotateEditorPointClockwise(x As Single, y As Single, oldVisualPageHeight As Single) As PointF
        Return New PointF(oldVisualPageHeight - y, x)
    End Function

    Public Shared Function RotateEditorPointCounterClockwise(x As Single, y As Single, oldVisualPageWidth As Single) As PointF
        Return New PointF(y, oldVisualPageWidth - x)
    End Function

    Public Shared Function ClampToPage(rect As RectangleF, visualPageWidth As Single, visualPageHeight As Single) As RectangleF
        ' The size is kept and only the position is shifted into [0, W−width]. A rect wider than
        ' the page is pinned at 0 and overhangs on the right. Example: W 612 with x 600 and width
        ' 100 gives 512, and a negative x becomes 0.
        Dim x = Math.Max(0.0F, Math.Min(rect.X, Math.Max(0.0F, visualPageWidth - rect.Width)))
        Dim y = Math.Max(0.0F, Math.Min(rect.Y, Math.Max(0.0F, visualPageHeight - rect.Height)))
        Return New RectangleF(x, y, rect.Width, rect.Height)
    End Function

    Public Shared Function RotateTopLeftRect(x As Single, y As Single, width As Single, height As Single, clockwise As Boolean, oldVisualPageWidth As Single, oldVisualPageHeight As Single) As RectangleF
        'Converts an editor/visual top-left rectangle while rotating a page. clockwise=True for 0 -> 90, False for 0 -> 270.
        If clockwise Then
            ' The clockwise turn needs only the old height, and the counterclockwise turn needs
            ' only the old width.
            Return RotateEditorRectClockwise(x, y, width, height, oldVisualPageHeight)
        End If

        Return RotateEditorRectCounterClockwise(x, y, width, height, oldVisualPageWidth)
    End Function

    Public Shared Function RotateBottomLeftPoint(x As Single, y As Single, clockwise As Boolean, oldVisualPageWidth As Single, oldVisualPageHeight As Single) As PointF
        'Converts a bottom-left object coordinate before the page is rotated.
        'The result is rotated, but not clamped.
        If clockwise Then
            ' With y pointing up, a clockwise turn uses the same formula as
            ' RotateEditorPointCounterClockwise, because flipping the y axis reverses the sense of
            ' rotation. Example: oldW 612 maps (10, 20) to (20, 602).
            Return New PointF(y, oldVisualPageWidth - x)
        End If

        Return New PointF(oldVisualPageHeight - y, x)
    End Function

    Public Shared Function RotateBottomLeftRect(x As Single, y As Single, width As Single, height As Single, clockwise As Boolean, oldVisualPageWidth As Single, oldVisualPageHeight As Single) As RectangleF
        'Converts a bottom-left object rectangle before the page is rotated.
        'The result is rotated, but not clamped.
        If clockwise Then
            ' The formulas mirror the editor-space ones with the directions exchanged. Clockwise
            ' here equals RotateEditorRectCounterClockwise, and the counterclockwise branch equals
            ' RotateEditorRectClockwise.
            Return New RectangleF(y, oldVisualPageWidth - x - width, height, width)
        End If

        Return New RectangleF(oldVisualPageHeight - y - height, x, height, width)
    End Function

    Public Shared Function ClampPointToPage(point As PointF, visualPageWidth As Single, visualPageHeight As Single) As PointF
        ' Unlike ClampToPage, no size is subtracted, so a point may sit exactly on the right or
        ' top edge, for example x 612 on a page 612 wide.
        Return New PointF(Math.Max(0.0F, Math.Min(point.X, visualPageWidth)),
                          Math.Max(0.0F, Math.Min(point.Y, visualPageHeight)))
    End Function
End Class
