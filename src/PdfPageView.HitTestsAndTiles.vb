' Hit-tests and draws selection handles for editor objects on a rendered PDF page, and manages the
' page bitmap plus a cache of zoom-specific render tiles. Image and text objects map to screen as
' coordinate times zoom with Y growing downward, while rectangles, arrows and lines flip Y against
' the page height first, so PageSizePdf must be set before those hit tests give sensible results.
' The finders scan the page's object list from last to first and return the first visible match.
' Tiles are stored by a packed 64-bit key, and on a zoom change the current tiles move to a stale
' set that survives until ClearStaleTiles or ClearTiles.
Imports System.ComponentModel

Partial Public Class PdfPageView
    Inherits Control

    ''' <summary>
    ''' AllPaintingInWmPaint with UserPaint makes the control do all its drawing in the paint pass,
    ''' and ResizeRedraw repaints the whole client area on every resize.
    ''' </summary>
    Public Sub New()
        DoubleBuffered = False
        BackColor = Color.White
        Cursor = Cursors.Default
        Margin = New Padding(20)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        ' Disable OptimizedDoubleBuffer to avoid allocating a back buffer on every paint.
        SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
    End Sub

    ''' <summary>
    ''' The setter only stores the index; it neither resizes nor repaints the control.
    ''' </summary>
    Public Property PageIndex As Integer
        Get
            Return _pageIndex
        End Get
        Set(value As Integer)
            _pageIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The page height stored here is also the reference for the Y flip used by the rectangle,
    ''' arrow and line hit tests.
    ''' </summary>
    Public Property PageSizePdf As SizeF
        Get
            Return _pageSizePdf
        End Get
        Set(value As SizeF)
            _pageSizePdf = value
            UpdateControlSize()
        End Set
    End Property

    Public Property ZoomFactor As Single
        Get
            Return _zoomFactor
        End Get
        Set(value As Single)
            ' Zero or negative zoom falls back to 1, so a value of -2 becomes 1.0.
            If value <= 0 Then value = 1.0F

            ' The tolerance check means setting the same zoom again does not close the form
            ' editor, resize or repaint.
            If Math.Abs(_zoomFactor - value) < 0.0001F Then Return

            ' When zoom changes, close any open form editor
            CloseFormEditor(True)

            _zoomFactor = value
            UpdateControlSize()

            Invalidate()
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' Skipping an unchanged value avoids a needless repaint.
            If _isSelected = value Then Return
            _isSelected = value
            Invalidate()
        End Set
    End Property

    ' Returns the ImageObject selected on the current page, or Nothing
    Private Function GetSelectedImage() As ImageObject
        ' Nothing is returned both when no image is selected and when the stored Id no longer
        ' matches any ImageObject on the page.
        If Not _selectedImageId.HasValue Then Return Nothing
        If _editorPage Is Nothing Then Return Nothing
        For Each obj As EditorObject In _editorPage.Objects
            Dim imgO = TryCast(obj, ImageObject)
            If imgO IsNot Nothing AndAlso imgO.Id = _selectedImageId.Value Then Return imgO
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tests eight square handle zones in a fixed order and returns the first hit, so on a small
    ''' image where zones overlap the corners win over the edge centers. Example at zoom 2 for X=10,
    ''' Y=20, W=50, H=30: left 20, top 40, right 120, bottom 100, center (70, 70).
    ''' </summary>
    Private Function GetImageDragHandle(imageObject As ImageObject, screenPoint As Point) As ImageDragHandle
        If imageObject Is Nothing Then Return ImageDragHandle.None

        ' Zoom is floored at 0.1 here as in every geometry method in this class, so the geometry
        ' never collapses to zero size.
        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim left As Single = imageObject.X * sx
        Dim top As Single = imageObject.Y * sx
        Dim width As Single = imageObject.Width * sx
        Dim height As Single = imageObject.Height * sx

        Dim right As Single = left + width
        Dim bottom As Single = top + height
        Dim centerX As Single = left + width / 2.0F
        Dim centerY As Single = top + height / 2.0F

        ' The clickable size comes from GetHandleHitSize while drawing uses GetHandleVisualSize,
        ' so the grab area and the drawn square can be tuned separately.
        Dim s = GetHandleHitSize()
        Dim half = s / 2.0F

        Dim r As RectangleF

        r = New RectangleF(left - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.TopLeft

        r = New RectangleF(centerX - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.TopCenter

        r = New RectangleF(right - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.TopRight

        r = New RectangleF(left - half, centerY - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.MiddleLeft

        r = New RectangleF(right - half, centerY - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.MiddleRight

        r = New RectangleF(left - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.BottomLeft

        r = New RectangleF(centerX - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.BottomCenter

        r = New RectangleF(right - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return ImageDragHandle.BottomRight

        Return ImageDragHandle.None
    End Function

    Private Sub DrawImageResizeHandles(g As Graphics, imageObject As ImageObject)
        If g Is Nothing OrElse imageObject Is Nothing Then Return

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim left As Single = imageObject.X * sx
        Dim top As Single = imageObject.Y * sx
        Dim width As Single = imageObject.Width * sx
        Dim height As Single = imageObject.Height * sx

        Dim right As Single = left + width
        Dim bottom As Single = top + height
        Dim centerX As Single = left + width / 2.0F
        Dim centerY As Single = top + height / 2.0F

        Dim s = GetHandleVisualSize()
        Dim half = s / 2.0F

        ' The handle points are listed in the same order as the zones tested in
        ' GetImageDragHandle.
        Dim [handles] As PointF() = {
        New PointF(left, top),
        New PointF(centerX, top),
        New PointF(right, top),
        New PointF(left, centerY),
        New PointF(right, centerY),
        New PointF(left, bottom),
        New PointF(centerX, bottom),
        New PointF(right, bottom)
    }

        For Each p As PointF In [handles]
            Dim r As New RectangleF(p.X - half, p.Y - half, s, s)
            ' Each handle is filled white before its blue outline is drawn, so it stays visible
            ' over the image content.
            g.FillRectangle(Brushes.White, r)
            g.DrawRectangle(Pens.DodgerBlue, r.X, r.Y, r.Width, r.Height)
        Next
    End Sub

    ''' <summary>
    ''' Walking the list from the end means that when images overlap, the one latest in the Objects
    ''' list is returned; hidden images are skipped.
    ''' </summary>
    Private Function FindImageAtPoint(screenPoint As Point) As ImageObject
        If _editorPage Is Nothing Then Return Nothing

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)

        For i As Integer = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim imgO = TryCast(_editorPage.Objects(i), ImageObject)
            If imgO Is Nothing OrElse Not imgO.IsVisible Then Continue For
            Dim r As New RectangleF(imgO.X * sx, imgO.Y * sx, imgO.Width * sx, imgO.Height * sx)
            If r.Contains(screenPoint) Then Return imgO
        Next

        Return Nothing
    End Function

    Private Sub DrawSelectedImage(g As Graphics)
        ' Nothing is drawn when there is no selection, no page, or the selected Id matches no
        ' ImageObject.
        If Not _selectedImageId.HasValue OrElse _editorPage Is Nothing Then Return
        Dim imgObj As ImageObject = Nothing
        For Each obj As EditorObject In _editorPage.Objects
            Dim im = TryCast(obj, ImageObject)
            If im IsNot Nothing AndAlso im.Id = _selectedImageId.Value Then
                imgObj = im : Exit For
            End If
        Next
        If imgObj Is Nothing Then Return

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim rect As New RectangleF(imgObj.X * sx, imgObj.Y * sx, imgObj.Width * sx, imgObj.Height * sx)
        ' The dashed outline is drawn first and the resize handles after it, so the handles sit on
        ' top of the border.
        Using pen As New Pen(Color.DodgerBlue, 2.0F)
            pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
            g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
        End Using
        DrawImageResizeHandles(g, imgObj)
    End Sub

    Private Sub DrawImageObject(g As Graphics, imageObject As ImageObject)
        ' Images with missing or empty data are skipped silently, as are those whose scaled size
        ' is not positive.
        If imageObject Is Nothing OrElse imageObject.ImageData Is Nothing OrElse imageObject.ImageData.Length = 0 Then Return

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim rect As New RectangleF(imageObject.X * sx, imageObject.Y * sx, imageObject.Width * sx, imageObject.Height * sx)
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return

        ' Any failure while decoding or drawing the image data is swallowed, so one bad image does
        ' not stop the rest of the page from painting.
        Try
            Using ms As New IO.MemoryStream(imageObject.ImageData)
                Using img As Image = Image.FromStream(ms)
                    ' The transform is cloned and restored in Finally, so the rotation never leaks
                    ' into later drawing, even if DrawImage throws.
                    Dim state As Drawing2D.Matrix = g.Transform.Clone()
                    Try
                        ' For 90 and 270 the target size is drawn with width and height swapped,
                        ' so that after the rotation it covers rect. Example for 90 with rect 100
                        ' wide and 40 tall at the origin: translate to (100, 0), draw 40 by 100,
                        ' and the rotation maps it back onto x 0 to 100, y 0 to 40. Any other
                        ' angle draws unrotated.
                        Select Case imageObject.Rotation
                            Case 90
                                g.TranslateTransform(rect.Right, rect.Top)
                                g.RotateTransform(90.0F)
                                g.DrawImage(img, New RectangleF(0, 0, rect.Height, rect.Width))
                            Case 180
                                g.TranslateTransform(rect.Right, rect.Bottom)
                                g.RotateTransform(180.0F)
                                g.DrawImage(img, New RectangleF(0, 0, rect.Width, rect.Height))
                            Case 270
                                g.TranslateTransform(rect.Left, rect.Bottom)
                                g.RotateTransform(270.0F)
                                g.DrawImage(img, New RectangleF(0, 0, rect.Height, rect.Width))
                            Case Else
                                g.DrawImage(img, rect)
                        End Select
                    Finally
                        g.Transform = state
                        state.Dispose()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Invalid image data: skip
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same eight-zone layout and first-hit order as the image handles, with top-down text
    ''' coordinates.
    ''' </summary>
    Private Function GetTextDragHandle(textObject As TextObject, screenPoint As Point) As TextDragHandle
        If textObject Is Nothing Then Return TextDragHandle.None

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim left As Single = textObject.X * sx
        Dim top As Single = textObject.Y * sx
        Dim width As Single = textObject.Width * sx
        Dim height As Single = textObject.Height * sx

        Dim right As Single = left + width
        Dim bottom As Single = top + height
        Dim centerX As Single = left + width / 2.0F
        Dim centerY As Single = top + height / 2.0F

        Dim s = GetHandleHitSize()
        Dim half = s / 2.0F

        Dim r As RectangleF

        ' TopLeft
        r = New RectangleF(left - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.TopLeft

        ' TopCenter
        r = New RectangleF(centerX - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.TopCenter

        ' TopRight
        r = New RectangleF(right - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.TopRight

        ' MiddleLeft
        r = New RectangleF(left - half, centerY - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.MiddleLeft

        ' MiddleRight
        r = New RectangleF(right - half, centerY - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.MiddleRight

        ' BottomLeft
        r = New RectangleF(left - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.BottomLeft

        ' BottomCenter
        r = New RectangleF(centerX - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.BottomCenter

        ' BottomRight
        r = New RectangleF(right - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return TextDragHandle.BottomRight

        Return TextDragHandle.None
    End Function


    ''' <summary>
    ''' Tests the plain bounding box only, with no tolerance and no ellipse shape, after flipping Y.
    ''' </summary>
    Private Function IsPointInsideRectangle(
        rectangle As RectangleObject,
        screenPoint As Point) As Boolean

        If rectangle Is Nothing Then Return False

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim left As Single = rectangle.X * sx
        ' Rectangle Y is measured upward from the page bottom, so the screen top is page height
        ' minus Y minus height. Example at zoom 1 with page height 792, Y=100, H=50: top 642,
        ' bottom 692.
        Dim top As Single = (_pageSizePdf.Height - rectangle.Y - rectangle.Height) * sx
        Dim width As Single = rectangle.Width * sx
        Dim height As Single = rectangle.Height * sx

        Dim r As New RectangleF(left, top, width, height)
        Return r.Contains(screenPoint)
    End Function

    ''' <summary>
    ''' As with images, a stale selection Id yields Nothing rather than an error.
    ''' </summary>
    Private Function GetSelectedRectangle() As RectangleObject
        If _editorPage Is Nothing Then Return Nothing
        If Not _selectedRectangleId.HasValue Then Return Nothing

        For Each obj As EditorObject In _editorPage.Objects
            Dim r = TryCast(obj, RectangleObject)
            If r IsNot Nothing AndAlso r.Id = _selectedRectangleId.Value Then Return r
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Same handle grid and order as for images, but the top edge is computed with the page-height
    ''' flip used for rectangles.
    ''' </summary>
    Private Function GetRectangleDragHandle(
        rectangle As RectangleObject,
        screenPoint As Point) As RectangleDragHandle

        If rectangle Is Nothing Then Return RectangleDragHandle.None

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim left As Single = rectangle.X * sx
        Dim top As Single = (_pageSizePdf.Height - rectangle.Y - rectangle.Height) * sx
        Dim width As Single = rectangle.Width * sx
        Dim height As Single = rectangle.Height * sx

        Dim right As Single = left + width
        Dim bottom As Single = top + height
        Dim centerX As Single = left + width / 2.0F
        Dim centerY As Single = top + height / 2.0F

        Dim s = GetHandleHitSize()
        Dim half = s / 2.0F

        Dim r As RectangleF

        ' TopLeft
        r = New RectangleF(left - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.TopLeft

        ' TopCenter
        r = New RectangleF(centerX - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.TopCenter

        ' TopRight
        r = New RectangleF(right - half, top - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.TopRight

        ' MiddleLeft
        r = New RectangleF(left - half, centerY - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.MiddleLeft

        ' MiddleRight
        r = New RectangleF(right - half, centerY - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.MiddleRight

        ' BottomLeft
        r = New RectangleF(left - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.BottomLeft

        ' BottomCenter
        r = New RectangleF(centerX - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.BottomCenter

        ' BottomRight
        r = New RectangleF(right - half, bottom - half, s, s)
        If r.Contains(screenPoint) Then Return RectangleDragHandle.BottomRight

        Return RectangleDragHandle.None
    End Function


    ''' <summary>
    ''' Tests interiors: ellipses use the normalized ellipse equation, and all other shapes use
    ''' their box. Shapes under one pixel in either scaled dimension are ignored.
    ''' </summary>
    Private Function FindShapeContainingPoint(screenPoint As Point) As RectangleObject
        If _editorPage Is Nothing Then Return Nothing
        Dim sx As Single = Math.Max(0.1F, _zoomFactor)

        For i As Integer = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim shape = TryCast(_editorPage.Objects(i), RectangleObject)
            If shape Is Nothing OrElse Not shape.IsVisible Then Continue For
            Dim left = shape.X * sx, top = (_pageSizePdf.Height - shape.Y - shape.Height) * sx
            Dim w = shape.Width * sx, h = shape.Height * sx
            If w < 1 OrElse h < 1 Then Continue For
            If shape.IsEllipse Then
                Dim nx = (screenPoint.X - (left + w / 2.0)) / (w / 2.0)
                Dim ny = (screenPoint.Y - (top + h / 2.0)) / (h / 2.0)
                ' The test is inclusive. Example with w=100, h=50 at (0, 0): point (50, 25) gives
                ' nx=0, ny=0 and hits, and point (100, 25) gives nx=1 and still hits.
                If nx * nx + ny * ny <= 1.0 Then Return shape
            ElseIf New RectangleF(left, top, w, h).Contains(screenPoint) Then
                Return shape
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects a shape by its outline within an 8 pixel tolerance. A filled ellipse is also hit
    ''' anywhere inside, but rectangles are hit only in the border band.
    ''' </summary>
    Private Function FindRectangleAtPoint(screenPoint As Point) As RectangleObject
        If _editorPage Is Nothing Then Return Nothing
        Const tol As Single = 8.0F
        Dim sx As Single = Math.Max(0.1F, _zoomFactor)

        For i As Integer = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim shape = TryCast(_editorPage.Objects(i), RectangleObject)
            If shape Is Nothing OrElse Not shape.IsVisible Then Continue For
            Dim left = shape.X * sx
            Dim top = (_pageSizePdf.Height - shape.Y - shape.Height) * sx
            Dim w = shape.Width * sx
            Dim h = shape.Height * sx

            Dim outer As New RectangleF(left - tol, top - tol, w + tol * 2, h + tol * 2)
            ' The outer box, grown by the tolerance on all sides, is a quick reject before the
            ' exact outline test.
            If Not outer.Contains(screenPoint) Then Continue For

            If shape.IsEllipse Then
                Dim rx = w / 2.0, ry = h / 2.0
                ' Ellipses with a radius under one pixel count as hit anywhere inside the outer
                ' box.
                If rx < 1.0 OrElse ry < 1.0 Then Return shape
                Dim dx = screenPoint.X - (left + rx)
                Dim dy = screenPoint.Y - (top + ry)
                Dim dist = Math.Sqrt(dx * dx + dy * dy)
                ' At the exact center there is no direction to measure, so only a filled ellipse
                ' counts as hit.
                If dist < 0.0001 Then
                    If shape.FillEnabled Then Return shape
                    Continue For
                End If
                Dim ux = dx / dist
                Dim uy = dy / dist
                ' Distance from center to the ellipse edge along the unit direction (ux, uy).
                ' Example with rx=50, ry=25: straight right gives 50 and straight down gives 25.
                Dim boundary = 1.0 / Math.Sqrt((ux / rx) ^ 2 + (uy / ry) ^ 2)
                ' The band widens with the stroke, using half the scaled line width with at least
                ' 1 pixel, added to the 8 pixel tolerance.
                Dim lineTol = tol + Math.Max(1.0, shape.LineWidth * sx / 2.0)

                If Math.Abs(dist - boundary) <= lineTol OrElse
                   (shape.FillEnabled AndAlso dist < boundary) Then Return shape
            Else
                ' The inner box is the shape shrunk by the tolerance, and a hit is anything inside
                ' outer but outside inner. Example with w=100, h=60 at (0, 0): inner spans 8 to 92
                ' by 8 to 52, so (50, 30) misses and (4, 30) hits. When the inner box collapses,
                ' the whole outer box counts.
                Dim innerW = Math.Max(0.0F, w - tol * 2)
                Dim innerH = Math.Max(0.0F, h - tol * 2)
                Dim inner As New RectangleF(left + tol, top + tol, innerW, innerH)
                If innerW <= 0 OrElse innerH <= 0 OrElse Not inner.Contains(screenPoint) Then Return shape
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Endpoint handles are 16 pixel radius circles around the Y-flipped endpoints. Start is tested
    ''' first, so it wins when the two circles overlap.
    ''' </summary>
    Private Function GetFreeArrowDragHandle(arrow As FreeArrowObject, screenPoint As Point) As FreeArrowDragHandle
        If arrow Is Nothing Then Return FreeArrowDragHandle.None

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim startPt As New PointF(arrow.StartX * sx, (_pageSizePdf.Height - arrow.StartY) * sx)
        Dim endPt As New PointF(arrow.EndX * sx, (_pageSizePdf.Height - arrow.EndY) * sx)

        Const hitSize As Single = 16.0F

        Dim dxs = screenPoint.X - startPt.X
        Dim dys = screenPoint.Y - startPt.Y
        If Math.Sqrt(dxs * dxs + dys * dys) <= hitSize Then Return FreeArrowDragHandle.StartPoint

        Dim dxe = screenPoint.X - endPt.X
        Dim dye = screenPoint.Y - endPt.Y
        If Math.Sqrt(dxe * dxe + dye * dye) <= hitSize Then Return FreeArrowDragHandle.EndPoint

        Return FreeArrowDragHandle.None
    End Function

    Private Function FindFreeArrowAtPoint(screenPoint As Point) As FreeArrowObject
        If _editorPage Is Nothing Then Return Nothing

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Const lineThreshold As Single = 6.0F

        For i As Integer = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim fa = TryCast(_editorPage.Objects(i), FreeArrowObject)
            If fa Is Nothing OrElse Not fa.IsVisible Then Continue For

            Dim startPt As New PointF(fa.StartX * sx, (_pageSizePdf.Height - fa.StartY) * sx)
            Dim endPt As New PointF(fa.EndX * sx, (_pageSizePdf.Height - fa.EndY) * sx)

            ' An arrow is hit when the point lies within 6 pixels of the segment between its
            ' screen-space endpoints; the latest visible arrow in the list wins.
            If DistancePointToSegment(New PointF(screenPoint.X, screenPoint.Y), startPt, endPt) <= lineThreshold Then
                Return fa
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same endpoint test as for free arrows: 16 pixel circles, with the start point checked before
    ''' the end point.
    ''' </summary>
    Private Function GetLineDragHandle(line As LineObject, screenPoint As Point) As LineDragHandle
        If line Is Nothing Then Return LineDragHandle.None

        Dim sx As Single = Math.Max(0.1F, _zoomFactor)
        Dim startPt As New PointF(line.StartX * sx, (_pageSizePdf.Height - line.StartY) * sx)
        Dim endPt As New PointF(line.EndX * sx, (_pageSizePdf.Height - line.EndY) * sx)

        Const hitSize As Single = 16.0F

        Dim dxs = screenPoint.X - startPt.X
        Dim dys = screenPoint.Y - startPt.Y
        If Math.Sqrt(dxs * dxs + dys * dys) <= hitSize Then Return LineDragHandle.StartPoint

        Dim dxe = screenPoint.X - endPt.X
        Dim dye = screenPoint.Y - endPt.Y
        If Math.Sqrt(dxe * dxe + dye * dye) <= hitSize Then Return LineDragHandle.EndPoint

        Return LineDragHandle.None
    End Function

    ''' <summary>
    ''' The control takes over the bitmap: the previous page image is disposed here, and disposal
    ''' errors are ignored.
    ''' </summary>
    Public Sub SetPageImage(image As Bitmap, Optional resizeControl As Boolean = True)
        If _pageImage IsNot Nothing Then
            Try
                _pageImage.Dispose()
            Catch ex As Exception
            End Try
            _pageImage = Nothing
        End If

        _pageImage = image

        ' With resizeControl the control takes the bitmap's pixel size; otherwise, or when the
        ' image is Nothing, UpdateControlSize sets the size.
        If image IsNot Nothing AndAlso resizeControl Then
            Size = image.Size
        Else
            UpdateControlSize()
        End If

        Invalidate()
    End Sub

    ''' <summary>
    ''' Packs X into the high 32 bits and Y into the low 32 bits. Masking Y stops a negative value
    ''' from sign-extending over X. Example: (2, 3) gives &amp;H0000000200000003.
    ''' </summary>
    Private Shared Function TileKey(tileX As Integer, tileY As Integer) As Long
        Return (CLng(tileX) << 32) Or (tileY And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' Tiles form a grid of TILE_SIZE squares in control pixels, with tile (0, 0) at the origin.
    ''' </summary>
    Public Shared Function TileRect(tileX As Integer, tileY As Integer) As Rectangle
        Return New Rectangle(tileX * TILE_SIZE, tileY * TILE_SIZE, TILE_SIZE, TILE_SIZE)
    End Function

    ''' <summary>
    ''' A tile only counts as present if the current tile set was rendered at the same zoom, within
    ''' 0.0001.
    ''' </summary>
    Public Function HasTile(tileX As Integer, tileY As Integer, zoom As Single) As Boolean
        Return Math.Abs(_tileZoom - zoom) < 0.0001F AndAlso _tiles.ContainsKey(TileKey(tileX, tileY))
    End Function

    ''' <summary>
    ''' On a zoom change the current tiles become the stale set, replacing any older stale tiles,
    ''' and the old zoom is recorded with them, so they remain available until ClearStaleTiles. A
    ''' tile already stored under the same key is disposed before the new bitmap replaces it, and
    ''' only that tile's area is repainted.
    ''' </summary>
    Public Sub AddTile(tileX As Integer, tileY As Integer, zoom As Single, image As Bitmap)
        If Math.Abs(_tileZoom - zoom) >= 0.0001F Then
            ' When there are no current tiles, the existing stale set and its zoom are left
            ' unchanged.
            If _tiles.Count > 0 Then
                ClearTileSet(_staleTiles)
                For Each kv As KeyValuePair(Of Long, Bitmap) In _tiles
                    _staleTiles(kv.Key) = kv.Value
                Next
                _tiles.Clear()
                _staleTileZoom = _tileZoom
            End If
            _tileZoom = zoom
        End If

        Dim key As Long = TileKey(tileX, tileY)
        Dim old As Bitmap = Nothing
        If _tiles.TryGetValue(key, old) Then
            old.Dispose()
        End If
        _tiles(key) = image
        Invalidate(TileRect(tileX, tileY))
    End Sub

    Public Sub EvictTiles(keepRect As Rectangle)
        ' Keys are collected first and removed afterwards, because a Dictionary cannot be changed
        ' while it is being enumerated.
        Dim toRemove As New List(Of Long)
        For Each kv As KeyValuePair(Of Long, Bitmap) In _tiles
            ' Reverses TileKey: the high half gives tileX and the low half gives tileY.
            Dim tileX As Integer = CInt(kv.Key >> 32)
            Dim tileY As Integer = CInt(kv.Key And &HFFFFFFFFL)
            Dim rect As Rectangle = TileRect(tileX, tileY)
            ' Tiles whose square does not touch keepRect are disposed and dropped; the stale set
            ' is not affected.
            If Not rect.IntersectsWith(keepRect) Then
                toRemove.Add(kv.Key)
            End If
        Next

        For Each key As Long In toRemove
            _tiles(key).Dispose()
            _tiles.Remove(key)
        Next
    End Sub

    Public Sub ClearStaleTiles()
        ' Returns early without repainting when there is nothing stale to drop.
        If _staleTiles.Count = 0 Then Return
        ClearTileSet(_staleTiles)
        _staleTileZoom = 0.0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' Both zoom markers are reset to 0, so the next AddTile always counts as a zoom change; with
    ''' no current tiles by then, nothing is moved to the stale set. The control repaints only if
    ''' any tile was actually cleared.
    ''' </summary>
    Public Sub ClearTiles()
        Dim hadTiles As Boolean = _tiles.Count > 0 OrElse _staleTiles.Count > 0
        ClearTileSet(_tiles)
        ClearTileSet(_staleTiles)
        _tileZoom = 0.0F
        _staleTileZoom = 0.0F
        If hadTiles Then Invalidate()
    End Sub

End Class
