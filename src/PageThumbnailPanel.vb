' Shows a vertical strip of page thumbnails for a PDF renderer and turns mouse input into
' page-click and page-move events. SetDocument reads every page size, LayoutItems turns those
' sizes into rectangles in scroll-independent coordinates, and OnPaint draws whatever bitmaps are
' cached so far, with white boxes for the rest. A timer renders one missing thumbnail per tick,
' visible pages first and then pages within one screen height, and stops once none remain.
' Scrolling, resizing, drags and active-page changes restart it. The panel raises events but never
' reorders pages itself.
Imports System.Drawing.Drawing2D

''' <summary>
''' Scrollable thumbnail sidebar. Uses the bound PdfiumRenderer to render each page
''' at a small zoom level, one page per timer tick, so the UI stays responsive.
''' Supports single-click navigation and drag-and-drop reordering.
''' </summary>
Public Class PageThumbnailPanel
    Inherits Panel

#Region " Events "
    ''' <summary>Raised when the user clicks a thumbnail.</summary>
    Public Event PageClicked(ByVal pageIndex As Integer)
    ''' <summary>Raised when the user drag-drops a thumbnail to a new position.</summary>
    Public Event PageMoveRequested(ByVal fromIndex As Integer, ByVal toIndex As Integer)
#End Region

#Region " Renderer/State "
    ''' <summary>
    ''' Only a PdfiumRenderer is kept, because SetDocument casts to it. Any other IPdfRenderer
    ''' leaves this Nothing and the sidebar empty.
    ''' </summary>
    Private _renderer As PdfiumRenderer = Nothing
    ''' <summary>
    ''' Holds one size per page, read once in SetDocument. _itemRects is rebuilt from this list and
    ''' matches it index for index.
    ''' </summary>
    Private ReadOnly _pageSizes As New List(Of SizeF)()
    ''' <summary>
    ''' These rectangles are in document coordinates, so the scroll offset is never baked in. Each
    ''' covers only the image, and the page-number label sits LabelHeight below it.
    ''' </summary>
    Private ReadOnly _itemRects As New List(Of Rectangle)()

    ''' <summary>
    ''' Cached bitmaps are keyed by page index and owned by the panel, which disposes them in
    ''' ClearThumbnails. A missing key is what makes the timer render that page.
    ''' </summary>
    Private ReadOnly _thumbnails As New Dictionary(Of Integer, Bitmap)()
    Private _activePage As Integer = 0

    ''' <summary>
    ''' A short interval combined with rendering one page per tick lets paint and input messages run
    ''' between renders.
    ''' </summary>
    Private ReadOnly _renderTimer As New Timer() With {.Interval = 15}
#End Region

#Region " Mouse tracking state "
    ''' <summary>
    ''' Set to -1 when no press is in progress, or when the press missed every item.
    ''' </summary>
    Private _mouseDownIndex As Integer = -1
    Private _mouseDownPoint As Point
    Private _isDragging As Boolean = False
    Private _dropIndex As Integer = -1
#End Region

#Region " Construction "

    Public Sub New()
        MyBase.New()

        DoubleBuffered = True
        AutoScroll = True
        BackColor = Color.FromArgb(235, 235, 235)

        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)

        AddHandler _renderTimer.Tick, AddressOf RenderTimer_Tick
    End Sub

#End Region

#Region " Public API "

    ''' <summary>Bind the sidebar to an already-open renderer.</summary>
    Public Sub SetDocument(ByVal renderer As IPdfRenderer)
        ClearThumbnails()
        _pageSizes.Clear()
        ' TryCast yields Nothing instead of throwing when a different renderer type is passed.
        _renderer = TryCast(renderer, PdfiumRenderer)

        If _renderer IsNot Nothing AndAlso _renderer.IsOpen Then
            For i As Integer = 0 To _renderer.PageCount - 1
                Try
                    _pageSizes.Add(_renderer.GetPageSize(i))
                Catch
                    ' If a page size cannot be read, a fixed fallback size is used so the layout
                    ' still gets one entry per page.
                    _pageSizes.Add(New SizeF(595, 842))
                End Try
            Next
        End If

        ' With zero pages, Min gives -1 and Max then lifts it to 0. With pages, a previous
        ' selection is clamped to the new count.
        _activePage = Math.Max(0, Math.Min(_activePage, _pageSizes.Count - 1))
        AutoScrollPosition = Point.Empty
        LayoutItems()
        Invalidate()

        ' The timer starts even without a renderer, and its first tick stops it again.
        _renderTimer.Start()
    End Sub

    ''' <summary>
    ''' The currently active (selected) page index. Setting it updates the highlight
    ''' and scrolls it into view.
    ''' </summary>
    Public Property ActivePage As Integer
        Get
            Return _activePage
        End Get
        Set(ByVal value As Integer)
            ' Setting the same page does nothing. No range check is done here, and EnsureVisible
            ' ignores indexes outside the layout.
            If value = _activePage Then Return
            _activePage = value
            EnsureVisible(value)
            _renderTimer.Start()
            Invalidate()
        End Set
    End Property

#End Region

#Region " Layout / Font-Driven Sizing "

    Private Sub ClearThumbnails()
        For Each thumb In _thumbnails.Values
            ' Disposal errors are swallowed so that one bad bitmap cannot stop the rest from being
            ' freed or the dictionary from being cleared.
            Try : thumb.Dispose() : Catch : End Try
        Next
        _thumbnails.Clear()
    End Sub

    Private ReadOnly Property ItemMargin As Integer
        Get
            ' Spacing grows with the font. For example, a 15 px font gives Max(6, 7) = 7.
            Return Math.Max(6, Font.Height \ 2)
        End Get
    End Property

    Private ReadOnly Property LabelHeight As Integer
        Get
            Return Font.Height + 4
        End Get
    End Property

    Private Function ThumbnailWidth() As Integer
        ' The image width leaves margins on both sides and is never below 40 px. With a 200 px
        ' client width and a margin of 7, it is 200 - 28 = 172.
        Return Math.Max(40, ClientSize.Width - (ItemMargin * 4))
    End Function

    Private Sub LayoutItems()
        _itemRects.Clear()
        Dim margin As Integer = ItemMargin
        Dim imgWidth As Integer = ThumbnailWidth()
        Dim y As Integer = margin

        For Each pageSize In _pageSizes
            ' The height keeps the page's aspect ratio at the shared width. For a 612×792 page at
            ' width 172, that is CInt(222.59) = 223. The Max(1, width) guards against a zero page
            ' width.
            Dim imgHeight As Integer = Math.Max(20, CInt(imgWidth * pageSize.Height / Math.Max(1.0F, pageSize.Width)))
            ' Very tall pages are capped at twice the width, so their image box is not
            ' proportional.
            imgHeight = Math.Min(imgHeight, imgWidth * 2)

            Dim x As Integer = margin * 2
            _itemRects.Add(New Rectangle(x, y, imgWidth, imgHeight))

            ' The next item starts below this image, its label and one margin: 7 + 223 + 19 + 7 =
            ' 256 in the example.
            y += imgHeight + LabelHeight + margin
        Next

        ' Only vertical scrolling is requested. The extra margin leaves space under the last
        ' label.
        AutoScrollMinSize = New Size(0, y + margin)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' The old width is captured before relayout so the code can tell whether the cached
        ' bitmaps, which were rendered for that width, are now the wrong size.
        Dim oldW As Integer = If(_itemRects.Count > 0, _itemRects(0).Width, -1)
        LayoutItems()
        If _itemRects.Count > 0 AndAlso _itemRects(0).Width <> oldW Then
            ' A height-only resize keeps the cache, because the image width does not depend on
            ' ClientSize.Height.
            ClearThumbnails()
            _renderTimer.Start()
        End If
        Invalidate()
    End Sub

    ''' <summary>Scroll the panel so the given page's thumbnail is visible.</summary>
    Private Sub EnsureVisible(ByVal pageIndex As Integer)
        If pageIndex < 0 OrElse pageIndex >= _itemRects.Count Then Return
        Dim r As Rectangle = _itemRects(pageIndex)
        ' AutoScrollPosition.Y is zero or negative, so it is negated to get the document offset at
        ' the top of the view.
        Dim scrollTop As Integer = -AutoScrollPosition.Y
        Dim scrollBottom As Integer = scrollTop + ClientSize.Height
        Dim itemBottom As Integer = r.Bottom + LabelHeight

        ' The view scrolls as little as possible: it aligns the item's top when the item is above
        ' the view, or the bottom of its label when the item is below.
        If r.Top < scrollTop Then
            AutoScrollPosition = New Point(0, Math.Max(0, r.Top - ItemMargin))
        ElseIf itemBottom > scrollBottom Then
            AutoScrollPosition = New Point(0, Math.Max(0, itemBottom + ItemMargin - ClientSize.Height))
        End If
    End Sub

    Private Function GetItemAt(ByVal clientPoint As Point) As Integer
        ' The client point is converted into document coordinates so it can be compared with
        ' _itemRects.
        Dim docPoint As New Point(clientPoint.X - AutoScrollPosition.X,
                                  clientPoint.Y - AutoScrollPosition.Y)
        For i As Integer = 0 To _itemRects.Count - 1
            Dim r As Rectangle = _itemRects(i)
            ' The hit area spans the full panel width and covers the image, its label and half a
            ' margin above and below, so clicks in the gaps still select a page.
            Dim expandedR As New Rectangle(0, r.Top - (ItemMargin \ 2), ClientSize.Width, r.Height + LabelHeight + ItemMargin)
            If expandedR.Contains(docPoint) Then Return i
        Next
        Return -1
    End Function

    Private Function GetDropIndexAt(ByVal clientPoint As Point) As Integer
        Dim docY As Integer = clientPoint.Y - AutoScrollPosition.Y
        For i As Integer = 0 To _itemRects.Count - 1
            Dim r As Rectangle = _itemRects(i)
            ' The drop slot is the first item whose vertical midpoint lies below the pointer. Past
            ' every midpoint, the result is Count, meaning after the last page.
            If docY < r.Top + r.Height \ 2 Then Return i
        Next
        Return _itemRects.Count
    End Function

#End Region

#Region " Paint "

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.Clear(BackColor)

        ' After this translation, everything is drawn in document coordinates and appears at the
        ' correct scrolled position.
        g.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)

        Dim scrollTop As Integer = -AutoScrollPosition.Y
        Dim scrollBottom As Integer = scrollTop + ClientSize.Height

        g.InterpolationMode = InterpolationMode.HighQualityBilinear

        Using normalPen As New Pen(Color.FromArgb(170, 170, 170), 1)
            Using activePen As New Pen(Color.FromArgb(0, 103, 192), 3)
                Using normalText As New SolidBrush(Color.FromArgb(60, 60, 60))
                    Using activeText As New SolidBrush(Color.FromArgb(0, 103, 192))
                        For i As Integer = 0 To _itemRects.Count - 1
                            Dim pgRect As Rectangle = _itemRects(i)
                            ' Items outside the visible band are skipped, and the label height is
                            ' included in the test.
                            If pgRect.Bottom + LabelHeight < scrollTop OrElse pgRect.Top > scrollBottom Then Continue For

                            Dim thumb As Bitmap = Nothing
                            If _thumbnails.TryGetValue(i, thumb) Then
                                ' DrawImage stretches the cached bitmap into the item rectangle.
                                ' The 1×1 placeholder left after a failed render therefore shows
                                ' as a scaled-up pixel.
                                g.DrawImage(thumb, pgRect)
                            Else
                                g.FillRectangle(Brushes.White, pgRect)
                            End If

                            If i = _activePage Then
                                Dim highlightRect As Rectangle = pgRect
                                ' The active frame is inflated by 3 px so its 3 px pen surrounds
                                ' the image instead of covering it.
                                highlightRect.Inflate(3, 3)
                                g.DrawRectangle(activePen, highlightRect)
                            Else
                                g.DrawRectangle(normalPen, pgRect)
                            End If

                            Dim label As String = (i + 1).ToString()
                            Using sf As New StringFormat With {.Alignment = StringAlignment.Center}
                                g.DrawString(label, Font, If(i = _activePage, activeText, normalText),
                                             New RectangleF(pgRect.Left, pgRect.Bottom + 3, pgRect.Width, LabelHeight), sf)
                            End Using
                        Next

                        If _isDragging AndAlso _dropIndex >= 0 Then
                            Dim indicatorY As Integer
                            If _dropIndex < _itemRects.Count Then
                                Dim r As Rectangle = _itemRects(_dropIndex)
                                ' The indicator line is drawn in the gap above the target item.
                                ' When _dropIndex equals Count, it goes below the last label
                                ' instead.
                                indicatorY = r.Top - (ItemMargin \ 2) - 1
                            ElseIf _itemRects.Count > 0 Then
                                Dim r As Rectangle = _itemRects(_itemRects.Count - 1)
                                indicatorY = r.Bottom + LabelHeight + (ItemMargin \ 2)
                            Else
                                indicatorY = ItemMargin
                            End If
                            Using indicatorPen As New Pen(Color.FromArgb(0, 103, 192), 4)
                                g.DrawLine(indicatorPen, ItemMargin, indicatorY, ClientSize.Width - ItemMargin, indicatorY)
                            End Using
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region " Render Timer "

    Private Sub RenderTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If _renderer Is Nothing OrElse Not _renderer.IsOpen Then
            _renderTimer.Stop()
            Return
        End If

        Dim scrollTop As Integer = -AutoScrollPosition.Y
        Dim scrollBottom As Integer = scrollTop + ClientSize.Height

        Dim target As Integer = -1
        ' Pass 0 looks only at items overlapping the viewport. Pass 1 widens the band by one
        ' client height above and below, so nearby pages are prefetched once the visible ones are
        ' done.
        For pass As Integer = 0 To 1
            Dim buffer As Integer = If(pass = 0, 0, ClientSize.Height)
            For i As Integer = 0 To _itemRects.Count - 1
                Dim r As Rectangle = _itemRects(i)
                If r.Bottom + LabelHeight < scrollTop - buffer OrElse r.Top > scrollBottom + buffer Then Continue For
                If _thumbnails.ContainsKey(i) Then Continue For
                target = i
                Exit For
            Next
            If target >= 0 Then Exit For
        Next

        If target < 0 Then
            ' When nothing is missing, the timer stops. Any event that might expose unrendered
            ' pages has to call Start again.
            _renderTimer.Stop()
            Return
        End If

        Try
            Dim itemRect As Rectangle = _itemRects(target)
            Dim pageSize As SizeF = _pageSizes(target)
            ' The smaller of the two scale ratios is used so the render fits the item box. It only
            ' differs from the width ratio for pages whose height was capped. In the example,
            ' 172/612 ≈ 0.281.
            Dim zoomF As Single = Math.Min(itemRect.Width / Math.Max(1.0F, pageSize.Width),
                                           itemRect.Height / Math.Max(1.0F, pageSize.Height))

            Dim bmp As Bitmap = _renderer.RenderPage(target, zoomF)
            _thumbnails(target) = bmp
        Catch
            ' A failed page still gets a placeholder entry. Without it, the next tick would choose
            ' the same page again and the timer would never stop.
            _thumbnails(target) = New Bitmap(1, 1)
        End Try

        Invalidate()
    End Sub

    Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
        MyBase.OnScroll(se)
        _renderTimer.Start()
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        _renderTimer.Start()
        Invalidate()
    End Sub

#End Region

#Region " Mouse Interaction "

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Focus is taken so that mouse-wheel input reaches this panel.
        Focus()
        If e.Button <> MouseButtons.Left Then Return

        _mouseDownIndex = GetItemAt(e.Location)
        _mouseDownPoint = e.Location
        _isDragging = False
        _dropIndex = -1
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If _mouseDownIndex >= 0 AndAlso e.Button = MouseButtons.Left Then
            If Not _isDragging Then
                ' Movement under 6 px on both axes still counts as a click, not a drag.
                If Math.Abs(e.X - _mouseDownPoint.X) < 6 AndAlso Math.Abs(e.Y - _mouseDownPoint.Y) < 6 Then
                    Return
                End If
                _isDragging = True
                Cursor = Cursors.SizeNS
            End If

            ' Near the top or bottom 20 px, the view scrolls 20 px per mouse move. Setting
            ' AutoScrollPosition takes a positive offset, which is why the current value is
            ' negated.
            If e.Y < 20 Then
                AutoScrollPosition = New Point(0, Math.Max(0, -AutoScrollPosition.Y - 20))
            ElseIf e.Y > ClientSize.Height - 20 Then
                AutoScrollPosition = New Point(0, -AutoScrollPosition.Y + 20)
            End If

            _renderTimer.Start()
            _dropIndex = GetDropIndexAt(e.Location)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' State is copied and reset before any event is raised, so a handler that rebuilds the
        ' document finds no drag in progress.
        Dim downIndex As Integer = _mouseDownIndex
        Dim wasDragging As Boolean = _isDragging
        Dim dropIdx As Integer = _dropIndex

        _mouseDownIndex = -1
        _isDragging = False
        _dropIndex = -1
        Cursor = Cursors.Default
        Invalidate()

        If downIndex >= 0 AndAlso e.Button = MouseButtons.Left Then
            If Not wasDragging Then
                RaiseEvent PageClicked(downIndex)
            ElseIf dropIdx >= 0 AndAlso dropIdx <> downIndex AndAlso dropIdx <> downIndex + 1 Then
                ' Slots after the source page shift down by one once it is removed. Dragging page
                ' 1 to slot 4 therefore requests a move to index 3.
                Dim targetIndex As Integer = If(dropIdx > downIndex, dropIdx - 1, dropIdx)
                RaiseEvent PageMoveRequested(downIndex, targetIndex)
            End If
        End If
    End Sub

#End Region

#Region " Cleanup "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The timer is stopped before the bitmaps are disposed, so no tick can render into or
            ' draw from a cleared cache.
            _renderTimer.Stop()
            _renderTimer.Dispose()
            ClearThumbnails()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
