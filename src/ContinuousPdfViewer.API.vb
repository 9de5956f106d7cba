' Implements the viewer's public operations and its render pipeline on top of the per-page
' PdfPageView children held in _pageViews. Measurement, dimension, form and selection commands are
' forwarded to the pages, and the pages' events are re-raised under the viewer's own events. Zoom,
' scrolling and navigation all change AutoScrollPosition and then call UpdatePageWindows. They
' then either ask the render timer for a render or render at once. Rendering plans jobs (full
' page, base image or tile) by priority and runs them inline or on a thread-pool task. Results
' return to the UI thread through BeginInvoke and are dropped once _documentGeneration or the zoom
' has changed. LoadDocument, ClearDocument and the batch-reload methods must keep the event wiring
' and the redraw lock paired.
Imports System.Threading

Partial Public Class ContinuousPdfViewer

#Region "Messmodus – Chain durchreichen"

    ''' <summary>
    ''' Bricht Messungen auf allen Seiten ohne Rueckgriff auf persistierte Objekte ab.
    ''' Wird als Thumb-Cancel-Delegate an MessContextMenu durchgereicht.
    ''' </summary>
    Public Sub CancelMeasureCreation()
        ' Every page is told to cancel, whether or not it has a measurement in progress, so the
        ' call is harmless on idle pages.
        For Each Page In _pageViews
            Page.CancelMeasureCreation()
        Next
    End Sub

    ''' <summary>
    ''' Schliesst die Messung auf der ersten Seite ab, auf der eine Messung in Bearbeitung ist.
    ''' Wird als Thumb-Done-Delegate an MessContextMenu durchgereicht.
    ''' </summary>
    ''' <returns>True, wenn eine Messung abgeschlossen wurde</returns>
    Public Function FinishMeasureCreation() As Boolean
        ' Only the first page in page order that reports a measurement in progress is finished,
        ' and its result is returned as is. Later pages are not looked at. If no page has one, the
        ' result is False.
        For Each Page In _pageViews
            If Page.HasMeasureInProgress Then
                Return Page.FinishMeasureCreation()
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Entfernt den Punkt, der beim letzten Linksklick hinzugefuegt wurde.
    ''' Wird als Thumb-Remove-Delegate an MessContextMenu durchgereicht; ist
    ''' fuer die Ctrl+Z-Aktion aus dem MessContextMenu verfuegbar.
    ''' </summary>
    ''' <returns>True, wenn ein Punkt entfernt wurde</returns>
    Public Function RemoveLastMeasurePoint() As Boolean
        ' Uses the same search as FinishMeasureCreation. The undo acts only on the first page with
        ' a measurement in progress, and the result is False when there is none.
        For Each Page In _pageViews
            If Page.HasMeasureInProgress Then
                Return Page.RemoveLastMeasurePoint()
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Schliesst die aktuelle Dimension-Kette auf allen Seiten ab.
    ''' </summary>
    Public Function EndDimensionChain() As Boolean
        ' Unlike the finish and undo methods, this does not stop at the first hit:
        ' EndDimensionChain runs on every page, so chains on several pages are all closed. The
        ' result is True if at least one page reported that it ended a chain.
        Dim NeedsEnd As Boolean = False
        For Each Page In _pageViews
            If Page.EndDimensionChain() Then NeedsEnd = True
        Next
        Return NeedsEnd
    End Function

    ''' <summary>
    ''' Bricht die aktuelle Dimension-Kette ab.
    ''' Alle Punkte nach der ersten werden geloescht.
    ''' </summary>
    Public Sub CancelDimensionCreation()
        ' Runs on every page without checking first, like CancelMeasureCreation.
        For Each Page In _pageViews
            Page.CancelDimensionCreation()
        Next
    End Sub

    ''' <summary>
    ''' Only marks each page for repaint. The painting happens on the next paint cycle, not before
    ''' this returns.
    ''' </summary>
    Public Sub InvalidateFormFields()
        For Each Page In _pageViews
            Page.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Widgets with an index outside the loaded pages are ignored. The widget rectangle is scrolled
    ''' into view first. The page's window placement refresh and the start of editing are posted
    ''' with BeginInvoke, so they run after the scroll has been processed and the editor is placed
    ''' against the new scroll position. Without a window handle only the scroll happens.
    ''' </summary>
    Public Sub BeginFormFieldEdit(widget As PdfFormWidget)
        If widget Is Nothing OrElse widget.PageIndex < 0 OrElse widget.PageIndex >= _pageViews.Count Then Return
        ScrollToPageRect(widget.PageIndex, widget.VisualRect)
        Dim Page As PdfPageView = _pageViews(widget.PageIndex)
        If IsHandleCreated Then
            BeginInvoke(CType(Sub()
                                 Page.UpdateWindowPlacement(False)
                                 Page.BeginFormEdit(widget)
                             End Sub, Action))
        End If
    End Sub

#End Region

#Region "Screen Cursor / Pages Cursor"

    ''' <summary>
    ''' Sets the cursor on the page controls only; the viewer's own Cursor (used by PanMode) is left
    ''' unchanged.
    ''' </summary>
    Public Sub SetPageCursor(cursor As Cursor)
        For Each pv As PdfPageView In _pageViews
            pv.Cursor = cursor
        Next
    End Sub

    ''' <summary>
    ''' Invalidate followed by Update repaints the page right away instead of waiting for the next
    ''' paint cycle. An index outside the loaded pages is ignored.
    ''' </summary>
    Public Sub RefreshEditorObjects(pageIndex As Integer)
        If pageIndex >= 0 AndAlso pageIndex < _pageViews.Count Then
            Dim pageView As PdfPageView = _pageViews(pageIndex)
            pageView.Invalidate()
            pageView.Update()
        End If
    End Sub

    ''' <summary>
    ''' Walks the child controls instead of _pageViews and acts only on those that are PdfPageView
    ''' instances.
    ''' </summary>
    Public Sub CancelCurrentInteraction()
        For Each ctrl As Control In Me.Controls
            Dim pageView = TryCast(ctrl, PdfPageView)
            If pageView IsNot Nothing Then
                pageView.CancelCurrentInteraction()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The page is activated before the click is re-raised, so PagePointClicked handlers already
    ''' see the new ActivePageIndex. If the page changed, ActivePageChanged fires first.
    ''' </summary>
    Private Sub PageView_PdfPointClicked(pageIndex As Integer, pagePoint As Point)
        SetActivePage(pageIndex)
        RaiseEvent PagePointClicked(pageIndex, pagePoint)
    End Sub

#End Region

#Region "Zoom"

    ''' <summary>
    ''' Setting the zoom keeps the active page in view; ZoomAtPoint uses ApplyZoom directly instead,
    ''' so it can keep a point under the cursor.
    ''' </summary>
    Public Property ZoomFactor As Single
        Get
            Return _zoomFactor
        End Get
        Set(value As Single)
            ApplyZoom(value, True)
        End Set
    End Property

    ''' <summary>
    ''' The value is clamped to 0.1..96 first, so 120 becomes 96 and 0.05 becomes 0.1. Painting
    ''' stays off and layout stays suspended while every page takes the new zoom and LayoutPages
    ''' moves them, so the user never sees a half-updated layout. Rendering is only scheduled
    ''' through the timer, so several zoom steps in a row lead to a single render pass.
    ''' </summary>
    Private Sub ApplyZoom(value As Single, keepActivePage As Boolean)
        value = Math.Max(0.1F, Math.Min(value, 96.0F))
        ' Changes smaller than 0.0001 count as no change, which also stops float rounding from
        ' triggering a relayout.
        If Math.Abs(value - _zoomFactor) < 0.0001F Then Return
        ' The active page is read before the relayout so that ScrollToPage can bring back the page
        ' that was active before the zoom.
        Dim RestorePageIndex As Integer = _activePageIndex
        _zoomFactor = value
        ' If painting is already off (ZoomAtPoint or a batch reload took the lock), this returns
        ' False, and the matching ResumeRedraw does nothing. Only the caller that took the lock
        ' releases it.
        Dim RedrawSuspended As Boolean = SuspendRedraw()
        Try
            SuspendLayout()
            Try
                For Each Page In _pageViews
                    Page.ZoomFactor = _zoomFactor
                Next
                LayoutPages()
            Finally
                ResumeLayout(True)
            End Try
            ' The scroll happens after ResumeLayout, because ScrollToPage reads page positions
            ' that LayoutPages has only just set.
            If keepActivePage Then
                ScrollToPage(RestorePageIndex)
            End If
        Finally
            ResumeRedraw(RedrawSuspended)
        End Try
        ' Invalidate(True) also marks the child pages, so pages still showing an image at the old
        ' zoom are repainted scaled until the new render arrives.
        ScheduleVisiblePageRender()
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' A single flag shared by SuspendRedraw/ResumeRedraw and
    ''' BeginDocumentReload/EndDocumentReload, so all of them see one lock.
    ''' </summary>
    Private _redrawSuspended As Boolean = False

    ''' <summary>
    ''' Returns True only when this call turned painting off. The caller passes that value to
    ''' ResumeRedraw, which makes nested use safe.
    ''' </summary>
    Private Function SuspendRedraw() As Boolean
        If _redrawSuspended OrElse Not IsHandleCreated Then Return False
        ' WM_SETREDRAW with wParam 0 stops the window from painting. Without user32 the
        ' SendMessage wrapper suspends layout instead.
        SendMessage(Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        _redrawSuspended = True
        Return True
    End Function

    Private Sub ResumeRedraw(didSuspend As Boolean)
        If Not didSuspend Then Return
        _redrawSuspended = False
        ' After painting is turned back on, RedrawWindow invalidates the viewer, all its children
        ' and its frame, because nothing was painted while the lock was held. The check covers a
        ' handle that was destroyed in the meantime.
        If IsHandleCreated AndAlso Not IsDisposed Then
            SendMessage(Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            RedrawWindow(Handle, IntPtr.Zero, IntPtr.Zero, RDW_INVALIDATE Or RDW_ALLCHILDREN Or RDW_FRAME)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the document point under clientPoint fixed while zooming. The page under the point is
    ''' found, and the point's position is stored as a fraction of that page's size. After the zoom
    ''' the scroll is moved so that the same fraction lies under the point again. If the point is
    ''' over no page, or the page has no size, it falls back to a plain ZoomFactor change that keeps
    ''' the active page instead.
    ''' </summary>
    Public Sub ZoomAtPoint(newZoom As Single, clientPoint As Point)
        Dim pv As PdfPageView = Nothing
        For Each page As PdfPageView In _pageViews
            If page.Bounds.Contains(clientPoint) Then
                pv = page
                Exit For
            End If
        Next
        If pv Is Nothing OrElse pv.Width <= 0 OrElse pv.Height <= 0 Then
            ZoomFactor = newZoom
            Return
        End If
        ' Example: a point 150 px into a page 600 px wide gives RelativeX 0.25. After a zoom that
        ' doubles the width, the anchor lies 300 px from the page's new left edge.
        Dim RelativeX As Double = CDbl(clientPoint.X - pv.Left) / pv.Width
        Dim RelativeY As Double = CDbl(clientPoint.Y - pv.Top) / pv.Height
        ' This outer lock makes ApplyZoom's own SuspendRedraw return False. Painting therefore
        ' stays off until the scroll correction below is done as well, and the zoom and the
        ' correction appear as one frame.
        Dim RedrawSuspended As Boolean = SuspendRedraw()
        Try
            ApplyZoom(newZoom, False)
            Dim AnchorXAfterZoom As Integer = pv.Left + CInt(RelativeX * pv.Width)
            Dim AnchorYAfterZoom As Integer = pv.Top + CInt(RelativeY * pv.Height)
            ' AutoScrollPosition reads back as negative offsets but is set with positive ones,
            ' hence the sign flip. Example: current offset 100 (X = -100), clientPoint.X 300 and
            ' an anchor now at 500 give a new offset of 100 + 200 = 300. Results below 0 are
            ' clamped.
            AutoScrollPosition = New Point(Math.Max(0, -AutoScrollPosition.X + (AnchorXAfterZoom - clientPoint.X)), Math.Max(0, -AutoScrollPosition.Y + (AnchorYAfterZoom - clientPoint.Y)))
            UpdatePageWindows()
        Finally
            ResumeRedraw(RedrawSuspended)
        End Try
        ' ApplyZoom was told not to restore the active page, so it is taken from whatever page is
        ' now nearest the viewport center.
        UpdateActivePageFromViewport()
        ScheduleVisiblePageRender()
        Invalidate()
    End Sub

#End Region

#Region "Lifecycle"

    ''' <summary>
    ''' ClearDocument always runs first, so a Nothing or closed renderer leaves an empty viewer.
    ''' When the renderer is open, editorManager is dereferenced for every page and must be set.
    ''' DocumentChanged is raised once _renderer is set and before _editorManager is replaced. One
    ''' PdfPageView is created per page, in order, so that _pageViews(i).PageIndex = i. That
    ''' identity is what ScrollToPage and ApplyRenderResult depend on.
    ''' </summary>
    Public Sub LoadDocument(renderer As IPdfRenderer, editorManager As EditorDocumentManager)
        ClearDocument()
        If renderer Is Nothing OrElse Not renderer.IsOpen Then Return
        _renderer = renderer
        RaiseDocumentChanged()
        _editorManager = editorManager
        _activePageIndex = 0
        AutoScrollPosition = New Point(0, 0)
        UpdatePageWindows()
        ' Layout stays suspended while all page controls are added, so the viewer does not lay out
        ' once per added page.
        Me.SuspendLayout()
        Try
            For i As Integer = 0 To renderer.PageCount - 1
                Dim PageView As New PdfPageView()
                PageView.PageIndex = i
                PageView.PageSizePdf = renderer.GetPageSize(i)
                PageView.ZoomFactor = _zoomFactor
                ' Editor-Seite vom Manager holen
                PageView.EditorPage = editorManager.Document.GetPage(i)
                AddHandler PageView.PageActivated, AddressOf PageView_PageActivated
                AddHandler PageView.PdfPointClicked, AddressOf PageView_PdfPointClicked
                ' AddHandler PageView Events
                AddHandler PageView.NoteSelected, AddressOf PageView_NoteSelected
                AddHandler PageView.NoteDoubleClicked, AddressOf PageView_NoteDoubleClicked
                AddHandler PageView.DeleteNoteRequested, AddressOf PageView_DeleteNoteRequested
                AddHandler PageView.NoteChanged, AddressOf PageView_NoteChanged
                AddHandler PageView.ArrowChanged, AddressOf PageView_ArrowChanged
                AddHandler PageView.NoteMoved, AddressOf PageView_NoteMoved
                AddHandler PageView.NoteResized, AddressOf PageView_NoteResized
                AddHandler PageView.ArrowTargetMoved, AddressOf PageView_ArrowTargetMoved
                AddHandler PageView.PanStarted, AddressOf PageView_PanStarted
                AddHandler PageView.PanMoved, AddressOf PageView_PanMoved
                AddHandler PageView.PanEnded, AddressOf PageView_PanEnded
                ' Line-Drawing Events
                AddHandler PageView.LineDrawCompleted, AddressOf PageView_LineDrawCompleted
                AddHandler PageView.LineChanged, AddressOf PageView_LineChanged
                AddHandler PageView.LineSelected, AddressOf PageView_LineSelected
                AddHandler PageView.LineContextMenuRequested, AddressOf PageView_LineContextMenuRequested
                AddHandler PageView.SelectionCleared, AddressOf PageView_SelectionCleared
                AddHandler PageView.FreeArrowDrawCompleted, AddressOf PageView_FreeArrowDrawCompleted
                AddHandler PageView.FreeArrowChanged, AddressOf PageView_FreeArrowChanged
                AddHandler PageView.FreeArrowSelected, AddressOf PageView_FreeArrowSelected
                AddHandler PageView.FreeArrowContextMenuRequested, AddressOf PageView_FreeArrowContextMenuRequested
                AddHandler PageView.RectangleDrawCompleted, AddressOf PageView_RectangleDrawCompleted
                ' Besides the ink events, this also copies the current InkMode to the page and
                ' wires the text-selection event.
                WireInkEvents(PageView)
                AddHandler PageView.RectangleSelected, AddressOf PageView_RectangleSelected
                AddHandler PageView.RectangleChanged, AddressOf PageView_RectangleChanged
                AddHandler PageView.RectangleContextMenuRequested, AddressOf PageView_RectangleContextMenuRequested
                AddHandler PageView.TextSelected, AddressOf PageView_TextSelected
                AddHandler PageView.TextMoved, AddressOf PageView_TextMoved
                AddHandler PageView.TextDoubleClicked, AddressOf PageView_TextDoubleClicked
                AddHandler PageView.TextResized, AddressOf PageView_TextResized
                AddHandler PageView.TextContextMenuRequested, AddressOf PageView_TextContextMenuRequested
                ' NEU: ImageObject Selection und Drag&Drop Handler
                AddHandler PageView.ImageSelected, AddressOf PageView_ImageSelected
                AddHandler PageView.ImageMoved, AddressOf PageView_ImageMoved
                AddHandler PageView.ImageResized, AddressOf PageView_ImageResized
                AddHandler PageView.ImageContextMenuRequested, AddressOf PageView_ImageContextMenuRequested
                ' New pages take the viewer's current mode flags, so modes set before a document
                ' is loaded apply to it as well.
                PageView.PanMode = _panMode
                PageView.LineMode = _lineMode
                PageView.FreeArrowMode = _freeArrowMode
                PageView.RectangleMode = _rectangleMode
                _pageViews.Add(PageView)
                Controls.Add(PageView)
            Next
            ' Pages are laid out and the scroll reset only after all of them exist, because
            ' LayoutPages derives the scroll size from every page's height.
            LayoutPages()
            AutoScrollPosition = New Point(0, 0)
            UpdatePageWindows()
            _activePageIndex = 0
            UpdateActivePageAppearance()
            ' Renders synchronously so the visible pages have images as soon as the load returns.
            RenderVisiblePages(True)
            ' Layout and a synchronous render run a second time from the message queue, after the
            ' pending layout and sizing messages have been handled, so the page images match the
            ' final client size. The IsDisposed check covers a viewer closed in between.
            BeginInvoke(Sub()
                            If IsDisposed Then Return
                            LayoutPages()
                            RenderVisiblePages(True)
                            Invalidate()
                        End Sub)
        Finally
            Me.ResumeLayout(True)
        End Try
    End Sub

    ' Handler für Rect-Selection
    Private Sub PageView_RectangleSelected(rectangle As RectangleObject)
        ' Like the other PageView_* forwarders below, this re-raises the page event with its
        ' arguments unchanged. Consumers subscribe once on the viewer instead of on each page.
        RaiseEvent RectangleSelected(rectangle)
    End Sub

    Private Sub PageView_TextSelected(textObject As TextObject)
        RaiseEvent TextSelected(textObject)
    End Sub

    ' ✅ NEU: Rectangle Draw Completed Handler
    Private Sub PageView_RectangleDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
        RaiseEvent RectangleDrawCompleted(pageIndex, startPoint, endPoint)
    End Sub

    ' ✅ NEU: FreeArrow Selected Handler
    Private Sub PageView_FreeArrowSelected(arrow As FreeArrowObject)
        RaiseEvent FreeArrowSelected(arrow)
    End Sub

    ' ✅ NEU: FreeArrow Draw Completed Handler
    Private Sub PageView_FreeArrowDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
        RaiseEvent FreeArrowDrawCompleted(pageIndex, startPoint, endPoint)
    End Sub

    ''' <summary>
    ''' The start is recorded only when pan mode is on or a middle-button pan is running (a shared
    ''' flag on PdfPageView). Screen coordinates are used because the page under the mouse moves
    ''' while the viewer scrolls.
    ''' </summary>
    Private Sub PageView_PanStarted(screenPoint As Point)
        If _panMode OrElse PdfPageView.MiddlePanActive Then
            _panStartMouse = screenPoint
            _panStartScroll = New Point(HorizontalScroll.Value, VerticalScroll.Value)
        End If
    End Sub

    ''' <summary>
    ''' The new scroll is the starting scroll minus the mouse movement, so dragging down 50 px from
    ''' offset 400 gives 350. The limit Maximum - LargeChange + 1 is the largest value a scroll bar
    ''' can reach. For example, Maximum 3000 and LargeChange 800 allow at most 2201.
    ''' </summary>
    Private Sub PageView_PanMoved(screenPoint As Point)
        If _panMode OrElse PdfPageView.MiddlePanActive Then
            Dim DeltaX As Integer = screenPoint.X - _panStartMouse.X
            Dim DeltaY As Integer = screenPoint.Y - _panStartMouse.Y
            Dim NewScrollX As Integer = _panStartScroll.X - DeltaX
            Dim NewScrollY As Integer = _panStartScroll.Y - DeltaY
            Dim MaxX As Integer = Math.Max(0, HorizontalScroll.Maximum - HorizontalScroll.LargeChange + 1)
            Dim MaxY As Integer = Math.Max(0, VerticalScroll.Maximum - VerticalScroll.LargeChange + 1)
            NewScrollX = Math.Max(0, Math.Min(NewScrollX, MaxX))
            NewScrollY = Math.Max(0, Math.Min(NewScrollY, MaxY))
            ' The page windows are repositioned on every move. Rendering goes through the timer,
            ' so it only happens once the drag pauses.
            AutoScrollPosition = New Point(NewScrollX, NewScrollY)
            UpdatePageWindows()
            ScheduleVisiblePageRender()
        End If
    End Sub

    ''' <summary>
    ''' The hand cursor comes back only in pan mode; a middle-button pan leaves the cursor as it is.
    ''' </summary>
    Private Sub PageView_PanEnded()
        If _panMode Then Cursor = Cursors.Hand
    End Sub

    Private Sub PageView_NoteSelected(note As NoteObject)
        RaiseEvent NoteSelected(note)
    End Sub

    Private Sub PageView_NoteDoubleClicked(note As NoteObject)
        RaiseEvent NoteDoubleClicked(note)
    End Sub

    Private Sub PageView_DeleteNoteRequested(note As NoteObject)
        RaiseEvent DeleteNoteRequested(note)
    End Sub

#End Region

#Region "Rendering"

    ''' <summary>
    ''' FullPage jobs replace a page's image at the current zoom. BaseImage jobs give a tiled page a
    ''' low-resolution whole-page fallback. Detail jobs fill one tile at the current zoom.
    ''' </summary>
    Friend Enum RenderJobKind
        FullPage   ' volle Seite mit Ziel-Zoom (sichtbare Seite)
        BaseImage  ' ganze Seite, Basis-DPI (Hintergrund-Prefetch)
        Detail     ' einzelne Kachel mit Ziel-Zoom (Hintergrund-Prefetch)
    End Enum

    ''' <summary>
    ''' Built by PlanRenderJobs on the UI thread. Result is filled either by RenderWorker or by the
    ''' inline loop in RenderVisiblePages, and ApplyRenderResult then either hands it to the page or
    ''' disposes it. Region, TileX and TileY are set only for Detail jobs. Jobs with a lower
    ''' Priority run first.
    ''' </summary>
    Friend Class RenderJob
        Public PageView As PdfPageView
        Public PageIndex As Integer
        Public Kind As RenderJobKind
        Public Zoom As Single
        Public Region As Rectangle
        Public TileX As Integer
        Public TileY As Integer
        Public Priority As Double
        Public Result As Bitmap
    End Class

    ''' <summary>
    ''' The pixel count that a tiled page's base image is scaled to, whatever the zoom.
    ''' </summary>
    Private Const BASE_IMAGE_PIXELS As Double = 1500000

    ''' <summary>
    ''' Pages above this pixel count are tiled. The limit is 1.5 times the client area, clamped to
    ''' 2.5M..6M. For example, a 1920x1080 client gives 3,110,400, while 800x600 gives 720,000 and
    ''' is raised to 2,500,000.
    ''' </summary>
    Private Function GetFullRenderLimit() As Long
        Dim screenPixels As Long = CLng(Math.Max(1, ClientSize.Width)) * CLng(Math.Max(1, ClientSize.Height))
        Return Math.Min(6000000L, Math.Max(2500000L, screenPixels * 3L \ 2))
    End Function

    ''' <summary>
    ''' Only pages that IsPageNearViewport accepts are planned. Visible pages get a priority equal
    ''' to the distance from their center to the viewport center divided by 100000, which stays well
    ''' under 1. Nearby off-screen pages get 1 plus their pixel gap to the viewport, so they sort
    ''' after visible pages. Pages small enough, or any page when tiles cannot be used, get one
    ''' FullPage job. Larger pages get tile jobs plus a base image when they have none.
    ''' </summary>
    Private Function PlanRenderJobs(canUseTiles As Boolean, includePrefetch As Boolean) As List(Of RenderJob)
        Dim Jobs As New List(Of RenderJob)
        Dim FullLimit As Long = GetFullRenderLimit()
        Dim ViewRect As Rectangle = RectangleToScreen(ClientRectangle)
        Dim CenterY As Double = ViewRect.Top + ViewRect.Height / 2.0

        For Each page As PdfPageView In _pageViews
            If Not IsPageNearViewport(page) Then Continue For

            Dim PageRect As Rectangle = page.RectangleToScreen(page.ClientRectangle)
            Dim Priority As Double
            If PageRect.IntersectsWith(ViewRect) Then
                ' Example: a visible page whose center lies 300 px from the viewport center gets
                ' 0.003.
                Priority = Math.Abs((PageRect.Top + PageRect.Bottom) / 2.0 - CenterY) / 100000.0
            Else
                ' Example: a page starting 500 px below the viewport gets 501, so it is processed
                ' after every visible page.
                Priority = 1.0 + Math.Min(Math.Abs(PageRect.Top - ViewRect.Bottom), Math.Abs(ViewRect.Top - PageRect.Bottom))
            End If

            ' Width and Height of the page control are its size at the current zoom. Long is used
            ' so that large zooms do not overflow the multiplication.
            Dim ZoomedPixels As Long = CLng(page.Width) * CLng(page.Height)

            ' A page in the full-page branch with an image already rendered at the current zoom
            ' produces no job.
            If ZoomedPixels <= FullLimit OrElse Not canUseTiles Then
                ' volle Seite, falls sie fehlt oder noch mit falschem Zoom skaliert ist
                If page.HasPageImage AndAlso Math.Abs(page.ImageZoom - _zoomFactor) < 0.0001F Then Continue For
                Jobs.Add(New RenderJob With {.PageView = page, .PageIndex = page.PageIndex, .Kind = RenderJobKind.FullPage, .Zoom = _zoomFactor, .Priority = Priority})

            Else
                ' gekachelte Seite
                Dim Visible As Rectangle = GetVisiblePageRect(page, 0)
                ' When includePrefetch is set, tiles up to half a screen beyond the visible part
                ' are planned too. The synchronous path passes False, so it renders only the
                ' visible tiles.
                Dim Prefetch As Rectangle = If(includePrefetch, GetVisiblePageRect(page, 0.5), Visible)
                ' Tiles farther than two screens away are dropped. That band is wider than the
                ' prefetch band, so tiles that have only just scrolled out stay cached.
                page.EvictTiles(GetVisiblePageRect(page, 2.0))

                Dim VisibleTilesPending As Boolean = False
                If Prefetch.Width > 0 AndAlso Prefetch.Height > 0 Then
                    Dim CenterX As Double = Visible.X + Visible.Width / 2.0
                    Dim CenterPageY As Double = Visible.Y + Visible.Height / 2.0
                    ' Tile indices are pixel coordinates divided by TILE_SIZE. Bottom - 1 and
                    ' Right - 1 keep an edge that falls exactly on a tile boundary from adding an
                    ' empty extra row or column. For example, Top 0 and Bottom 2×TILE_SIZE give
                    ' rows 0 and 1.
                    For ty As Integer = Prefetch.Top \ PdfPageView.TILE_SIZE To (Prefetch.Bottom - 1) \ PdfPageView.TILE_SIZE
                        For tx As Integer = Prefetch.Left \ PdfPageView.TILE_SIZE To (Prefetch.Right - 1) \ PdfPageView.TILE_SIZE
                            ' Tiles already cached at this zoom are skipped, so repeated planning
                            ' only adds missing tiles.
                            If page.HasTile(tx, ty, _zoomFactor) Then Continue For
                            Dim TileRegion As Rectangle = PdfPageView.TileRect(tx, ty)
                            Dim IsVisible As Boolean = TileRegion.IntersectsWith(Visible)
                            If IsVisible Then VisibleTilesPending = True
                            Dim DistX As Double = TileRegion.X + PdfPageView.TILE_SIZE / 2.0 - CenterX
                            Dim DistY As Double = TileRegion.Y + PdfPageView.TILE_SIZE / 2.0 - CenterPageY
                            ' Tile priority is the page priority, plus 0.2 for prefetch tiles
                            ' outside the visible part, plus a tiny distance term. The distance
                            ' term only orders tiles within the same band, so tiles near the
                            ' visible center are rendered first.
                            Jobs.Add(New RenderJob With {.PageView = page, .PageIndex = page.PageIndex, .Kind = RenderJobKind.Detail,
                                                         .Zoom = _zoomFactor, .Region = TileRegion, .TileX = tx, .TileY = ty,
                                                         .Priority = Priority + If(IsVisible, 0.0, 0.2) + Math.Sqrt(DistX * DistX + DistY * DistY) / 1000000000.0})
                        Next
                    Next
                End If
                ' Gegenstuecke aus frueheren Sitzungen verwerfen (staendig
                ' gewechselte Zoomstufen wachsen sonst endlos an).
                If Not VisibleTilesPending Then page.ClearStaleTiles()

                ' Fehlt das Basisbild, es im Hintergrund anlegen.
                If Not page.HasPageImage Then
                    ' Scales the zoom so the base image has about BASE_IMAGE_PIXELS pixels.
                    ' Example: zoom 4 with a page of 4000x6000 px (24M) gives 4 × sqrt(1.5M / 24M)
                    ' = 1.0, so the image is about 1000x1500. Adding 0.1 places it after the
                    ' page's visible tiles and before its prefetch tiles.
                    Dim BaseZoom As Single = CSng(_zoomFactor * Math.Sqrt(BASE_IMAGE_PIXELS / ZoomedPixels))
                    Jobs.Add(New RenderJob With {.PageView = page, .PageIndex = page.PageIndex, .Kind = RenderJobKind.BaseImage,
                                                 .Zoom = BaseZoom, .Priority = Priority + 0.1})
                End If
            End If
        Next

        ' Lower priorities go first, so the worker renders visible areas before prefetch work.
        Jobs.Sort(Function(a, b) a.Priority.CompareTo(b.Priority))
        Return Jobs
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread and only renders; all page changes happen on the UI thread.
    ''' Before each job it compares _renderGeneration, and it stops as soon as a newer plan or a
    ''' document change has moved that counter. A render that throws or returns Nothing just skips
    ''' that job.
    ''' </summary>
    Private Sub RenderWorker(pdfium As PdfiumRenderer, jobs As List(Of RenderJob), generation As Integer, docGeneration As Integer)
        Try
            For Each job As RenderJob In jobs
                ' Volatile.Read makes sure the worker sees the UI thread's latest increment
                ' instead of a stale cached value.
                If Volatile.Read(_renderGeneration) <> generation Then Return
                Dim Bmp As Bitmap = Nothing
                Try
                    If job.Kind = RenderJobKind.Detail Then
                        Bmp = pdfium.RenderPageRegion(job.PageIndex, job.Zoom, job.Region)
                    Else
                        Bmp = pdfium.RenderPage(job.PageIndex, job.Zoom)
                    End If
                Catch
                    Bmp = Nothing
                End Try
                If Bmp Is Nothing Then Continue For
                job.Result = Bmp
                Try
                    ' Each posted callback gets its own job, because the For Each variable is new
                    ' on every iteration. If posting fails, the bitmap is disposed here, since no
                    ' one else owns it, and the worker stops.
                    BeginInvoke(Sub() ApplyRenderResult(job, docGeneration))
                Catch
                    Bmp.Dispose()
                    Return
                End Try
            Next
        Finally
            Try
                ' The Finally block posts RenderWorkerFinished even after an early return, so
                ' _workerBusy is cleared. A failure to post is ignored.
                BeginInvoke(New Action(AddressOf RenderWorkerFinished))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and takes ownership of job.Result: the bitmap is either handed to the
    ''' page or disposed at the end. A result is used only if the document generation is unchanged
    ''' and the page is still alive, still listed and still has the same index. FullPage and Detail
    ''' results also need the zoom to be unchanged. A base image is used only while the page has no
    ''' image, so it never replaces a sharper full-page render.
    ''' </summary>
    Private Sub ApplyRenderResult(job As RenderJob, docGeneration As Integer)
        Dim Page As PdfPageView = job.PageView
        If docGeneration = _documentGeneration AndAlso Page IsNot Nothing AndAlso Not Page.IsDisposed AndAlso
           _pageViews.Contains(Page) AndAlso Page.PageIndex = job.PageIndex Then
            Select Case job.Kind
                Case RenderJobKind.FullPage
                    If Math.Abs(job.Zoom - _zoomFactor) < 0.0001F Then
                        ' The detail tiles are cleared before the new full image is set, so no
                        ' tiles from an earlier zoom are painted over it.
                        Page.ClearDetailImage(False)
                        Page.SetPageImage(job.Result, True)
                        Page.ImageZoom = job.Zoom
                        Page.Invalidate()
                        Return
                    End If
                Case RenderJobKind.BaseImage
                    If Not Page.HasPageImage Then
                        Page.SetPageImage(job.Result, False)
                        Page.ImageZoom = job.Zoom
                        Return
                    End If
                Case RenderJobKind.Detail
                    If Math.Abs(job.Zoom - _zoomFactor) < 0.0001F Then
                        Page.AddTile(job.TileX, job.TileY, job.Zoom, job.Result)
                        Return
                    End If
            End Select
        End If
        ' Reached by every result that was not applied, which includes results for an old document
        ' or zoom.
        job.Result.Dispose()
    End Sub

    ''' <summary>
    ''' Clears the busy flag. If renders were requested while the worker ran, one new pass is
    ''' started, so a stream of requests ends in one up-to-date render.
    ''' </summary>
    Private Sub RenderWorkerFinished()
        _workerBusy = False
        If _workerPending AndAlso Not IsDisposed Then
            _workerPending = False
            RenderVisiblePages()
        End If
    End Sub

    ''' <summary>
    ''' Increments _renderGeneration on each call, so a running worker stops before its next job.
    ''' Then frees page images more than three screens away. A synchronous call, or a renderer that
    ''' is not PdfiumRenderer, renders inline. Otherwise work is handed to one background worker,
    ''' and a request that comes while the worker is busy is noted and run when it finishes.
    ''' </summary>
    Private Sub RenderVisiblePages(Optional synchronous As Boolean = False)
        If _renderer Is Nothing OrElse Not _renderer.IsOpen OrElse _isRendering Then Return
        Dim Pdfium As PdfiumRenderer = TryCast(_renderer, PdfiumRenderer)
        _renderGeneration += 1

        ' Bilder weit ausserhalb des Sichtbereichs freigeben
        For Each page As PdfPageView In _pageViews
            ' Keeps memory limited to pages near the view. Setting ImageZoom to 0 makes the next
            ' plan treat the page as needing a full render.
            If page.HasPageImage AndAlso Not IsPageNearViewport(page, 3) Then
                page.ClearPageImage()
                page.ImageZoom = 0F
            End If
        Next

        If synchronous OrElse Pdfium Is Nothing Then
            ' Inline: beim Laden (Bilder muessen sofort stehen) und fuer
            ' pdfium-fremde Renderer
            Dim canUseTiles As Boolean = Pdfium IsNot Nothing
            ' Guards against a second render starting while this inline loop runs; the check at
            ' the top returns early in that case.
            _isRendering = True
            Try
                For Each job As RenderJob In PlanRenderJobs(canUseTiles, False)
                    Try
                        If job.Kind = RenderJobKind.Detail Then
                            job.Result = Pdfium.RenderPageRegion(job.PageIndex, job.Zoom, job.Region)
                        Else
                            job.Result = _renderer.RenderPage(job.PageIndex, job.Zoom)
                        End If
                    Catch
                        job.Result = Nothing
                    End Try
                    If job.Result IsNot Nothing Then
                        ' Inline results are applied with the current document generation, so only
                        ' the page and zoom checks can reject them.
                        ApplyRenderResult(job, _documentGeneration)
                    End If
                Next
            Finally
                _isRendering = False
            End Try
            If Pdfium IsNot Nothing Then
                ' The inline pass skipped prefetch tiles and base images. A timer-driven
                ' background pass is scheduled to add them.
                ScheduleVisiblePageRender()
            End If
            Return
        End If

        ' Hintergrund-Worker: zeigt waehrend des Scrollens vorhandene Bilder
        ' skaliert und rendert danach die sichtbaren Bereiche im Hintergrund
        If _workerBusy Then
            ' The request is kept instead of being queued a second time; RenderWorkerFinished
            ' turns it into a new pass.
            _workerPending = True
            Return
        End If
        Dim Jobs As List(Of RenderJob) = PlanRenderJobs(True, True)
        ' Nothing is missing, so no worker is started and _workerBusy stays False.
        If Jobs.Count = 0 Then Return
        ' The generations are captured on the UI thread, and the worker compares them against
        ' later values.
        Dim Generation As Integer = _renderGeneration
        Dim DocGeneration As Integer = _documentGeneration
        _workerBusy = True
        _workerPending = False
        Task.Run(Sub() RenderWorker(Pdfium, Jobs, Generation, DocGeneration))
    End Sub

    ''' <summary>
    ''' First sums the heights. Example: three pages 1000 px tall give 20 + 3 × 1020 + 20 = 3100 px
    ''' of scroll height, and the width is the widest page plus two margins. Then pages are stacked
    ''' with PAGE_SPACING and centered in the client width minus a vertical scroll bar. The current
    ''' AutoScrollPosition (negative when scrolled) is added, because child locations are relative
    ''' to the visible area.
    ''' </summary>
    Private Sub LayoutPages()
        Dim AvailableWidth As Integer = Math.Max(1, ClientSize.Width - SystemInformation.VerticalScrollBarWidth)
        Dim CurrentY As Integer = PAGE_SPACING
        Dim MaxWidth As Integer = 0

        For Each pv As PdfPageView In _pageViews
            CurrentY += pv.Height + PAGE_SPACING
            MaxWidth = Math.Max(MaxWidth, pv.Width)
        Next

        CurrentY += VIEWER_MARGIN


        AutoScrollMinSize = New Size(MaxWidth + VIEWER_MARGIN * 2, CurrentY)

        Dim CurrentScrollPosition As Point = AutoScrollPosition
        Dim NewY As Integer = PAGE_SPACING

        For Each pv As PdfPageView In _pageViews
            ' Example: 1000 px available and a 600 px page give 200. A 1200 px page gives max(20,
            ' -100) = 20, so wide pages start at the margin and scroll horizontally.
            Dim onX As Integer = Math.Max(VIEWER_MARGIN, (AvailableWidth - pv.Width) \ 2)
            pv.Location = New Point(onX + CurrentScrollPosition.X, NewY + CurrentScrollPosition.Y)
            NewY += pv.Height + PAGE_SPACING
        Next

        UpdatePageWindows()

    End Sub

    ''' <summary>
    ''' Activation from a page only updates the state; it does not scroll.
    ''' </summary>
    Private Sub PageView_PageActivated(pageIndex As Integer)
        ' Leise aktivieren, ohne zu scrollen (Scroll macht schon Click oder ScrollToPage)
        SetActivePage(pageIndex)
    End Sub

#End Region

#Region "Navigation"

    ''' <summary>
    ''' Indices outside the loaded pages are ignored. Selecting the page that is already active
    ''' refreshes the highlight but raises no event.
    ''' </summary>
    Public Sub SetActivePage(pageIndex As Integer)
        If pageIndex < 0 OrElse pageIndex >= _pageViews.Count Then
            Return
        End If
        If _activePageIndex = pageIndex Then
            UpdateActivePageAppearance()
            Return
        End If
        _activePageIndex = pageIndex
        UpdateActivePageAppearance()
        RaiseEvent ActivePageChanged(pageIndex)
    End Sub

    ''' <summary>
    ''' Exactly one page, the one matching _activePageIndex, is marked selected.
    ''' </summary>
    Private Sub UpdateActivePageAppearance()
        For Each pv As PdfPageView In _pageViews
            pv.IsSelected = (pv.PageIndex = _activePageIndex)
        Next
    End Sub

    ''' <summary>
    ''' pv.Top minus AutoScrollPosition.Y turns the page's client position into a document position.
    ''' Example: scrolled 500 (Y = -500) with pv.Top 300 gives 800, and subtracting the margin puts
    ''' the page 20 px below the top at offset 780. The horizontal scroll goes back to 0.
    ''' </summary>
    Public Sub ScrollToPage(pageIndex As Integer)
        If pageIndex < 0 OrElse pageIndex >= _pageViews.Count Then Return
        Dim pv As PdfPageView = _pageViews(pageIndex)
        Dim TargetY As Integer = Math.Max(0, pv.Top - AutoScrollPosition.Y - VIEWER_MARGIN)
        AutoScrollPosition = New Point(0, TargetY)
        UpdatePageWindows()
        SetActivePage(pageIndex)
        ScheduleVisiblePageRender()
    End Sub


    ''' <summary>
    ''' Liefert die Seite und PDF-Y des aktuellen Viewport-Tops (linke obere Ecke des Viewers).
    ''' Wird vor dem Skalieren gefangen.
    ''' </summary>
    ''' <param name="pageIndex">Ausgabe: Index der Seite am Top</param>
    ''' <param name="visualTop">Ausgabe: PDF-Y am oberen Rand</param>
    ''' <returns>True, wenn der Top-View auf eine Seite zeigt</returns>
    Public Function GetTopViewLocation(ByRef pageIndex As Integer, ByRef visualTop As Single) As Boolean
        ' Pages are checked in order, and pages whose bottom is at or above the viewport top are
        ' skipped. The first remaining page is the top page. The part of it hidden above the
        ' viewport is returned in PDF units. Example: Top -250, Height 1000 and a PDF height of
        ' 800 give 200. A page that starts below the top gives 0.
        If _renderer Is Nothing Then Return False

        For Each PageView As PdfPageView In _pageViews
            If PageView.Bottom <= 0 OrElse PageView.Height <= 0 Then
                Continue For
            End If

            Dim PageSize As SizeF = _renderer.GetPageSize(PageView.PageIndex)
            pageIndex = PageView.PageIndex
            visualTop = CSng(CDbl(Math.Max(0, -PageView.Top)) / PageView.Height * PageSize.Height)
            Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Springt auf einen festen Punkt einer Seite, wobei visualTop in PDF-Punkten
    ''' der Kante der Seite zugewiesen wird, die am obersten Rand des Viewers zu sehen sein soll.
    ''' </summary>
    ''' <param name="pageIndex">Index der anzuzeigenden Seite</param>
    ''' <param name="visualTop">PDF-Y am oberen Rand der Ansicht</param>
    Public Sub ScrollToPageTop(pageIndex As Integer, visualTop As Single)
        ' The inverse of GetTopViewLocation. NaN, zero or negative values, and pages with no PDF
        ' height, fall back to ScrollToPage. The ratio is capped at 1, so values past the page end
        ' scroll to its bottom. Example: 200 of 800 on a page 1000 px tall gives 250 px. Unlike
        ' ScrollToPage, the horizontal offset is kept.
        If pageIndex < 0 OrElse pageIndex >= _pageViews.Count OrElse _renderer Is Nothing Then Return

        If Single.IsNaN(visualTop) OrElse visualTop <= 0 Then
            ScrollToPage(pageIndex)
            Return
        End If

        Dim pv As PdfPageView = _pageViews(pageIndex)
        Dim imageSize As SizeF = _renderer.GetPageSize(pageIndex)
        If imageSize.Height <= 0 Then
            ScrollToPage(pageIndex)
            Return
        End If

        Dim PixelTop As Integer = CInt(Math.Min(1.0, CDbl(visualTop / imageSize.Height)) * pv.Height)
        Dim TargetY As Integer = Math.Max(0, pv.Top - AutoScrollPosition.Y + PixelTop - VIEWER_MARGIN)
        AutoScrollPosition = New Point(-AutoScrollPosition.X, TargetY)
        UpdatePageWindows()
        SetActivePage(pageIndex)
        ScheduleVisiblePageRender()
    End Sub

#End Region

#Region "Scroll/Resize Überlagerung"

    ''' <summary>
    ''' Handled after the base scroll, so the page positions already reflect the new offset when
    ''' windows are updated and the active page is chosen.
    ''' </summary>
    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        UpdatePageWindows()
        UpdateActivePageFromViewport()
        ScheduleVisiblePageRender()
    End Sub

    ''' <summary>
    ''' The base handler does the wheel scrolling; the same follow-up as OnScroll runs afterwards.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        UpdatePageWindows()
        UpdateActivePageFromViewport()
        ScheduleVisiblePageRender()
    End Sub

    ''' <summary>
    ''' Picks the page whose vertical center is closest to the viewport center, in client
    ''' coordinates. On a tie the earlier page wins, because only a strictly smaller distance
    ''' replaces the candidate.
    ''' </summary>
    Private Sub UpdateActivePageFromViewport()
        If _pageViews.Count = 0 Then Return
        Dim viewportCenterY As Integer = ClientSize.Height \ 2
        Dim candidate As PdfPageView = Nothing
        Dim bestDist As Integer = Integer.MaxValue
        For Each pv As PdfPageView In _pageViews
            Dim pageCenterY As Integer = pv.Top + pv.Height \ 2
            Dim d As Integer = Math.Abs(pageCenterY - viewportCenterY)
            If d < bestDist Then
                bestDist = d
                candidate = pv
            End If
        Next

        If candidate IsNot Nothing Then
            SetActivePage(candidate.PageIndex)
        End If
    End Sub
    ''' <summary>
    ''' Relayout on every resize re-centers the pages and updates the scroll size.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        LayoutPages()
    End Sub

    ''' <summary>
    ''' Returning the current position stops the ScrollableControl base class from scrolling a page
    ''' into view when it gets focus.
    ''' </summary>
    Protected Overrides Function ScrollToControl(activeControl As Control) As Point
        Return AutoScrollPosition
    End Function


    ''' <summary>
    ''' Called after every change of scroll or layout, so each page can update its window placement
    ''' for the new position.
    ''' </summary>
    Private Sub UpdatePageWindows()
        For Each pv As PdfPageView In _pageViews
            pv.UpdateWindowPlacement(False)
        Next
    End Sub

#End Region

#Region "ClearDocument / Dispose"

    ''' <summary>
    ''' Both generations are incremented first. A running worker then stops, and already-posted
    ''' results for the old document are disposed in ApplyRenderResult. Every handler that
    ''' LoadDocument added is removed here, including those behind UnwireInkEvents, and each page is
    ''' removed from Controls and disposed. DocumentChanged is raised with Renderer already Nothing.
    ''' </summary>
    Public Sub ClearDocument()
        _documentGeneration += 1
        _renderGeneration += 1
        SuspendLayout()
        Try
            For Each pv As PdfPageView In _pageViews
                RemoveHandler pv.PageActivated, AddressOf PageView_PageActivated
                RemoveHandler pv.PdfPointClicked, AddressOf PageView_PdfPointClicked
                ' ✅ Alle Events abmelden
                RemoveHandler pv.NoteSelected, AddressOf PageView_NoteSelected
                RemoveHandler pv.NoteDoubleClicked, AddressOf PageView_NoteDoubleClicked
                RemoveHandler pv.DeleteNoteRequested, AddressOf PageView_DeleteNoteRequested
                RemoveHandler pv.NoteChanged, AddressOf PageView_NoteChanged
                RemoveHandler pv.ArrowChanged, AddressOf PageView_ArrowChanged
                RemoveHandler pv.NoteMoved, AddressOf PageView_NoteMoved
                RemoveHandler pv.NoteResized, AddressOf PageView_NoteResized
                RemoveHandler pv.ArrowTargetMoved, AddressOf PageView_ArrowTargetMoved
                RemoveHandler pv.PanStarted, AddressOf PageView_PanStarted
                RemoveHandler pv.PanMoved, AddressOf PageView_PanMoved
                RemoveHandler pv.PanEnded, AddressOf PageView_PanEnded
                ' Line-Drawing Events
                RemoveHandler pv.LineDrawCompleted, AddressOf PageView_LineDrawCompleted
                RemoveHandler pv.LineChanged, AddressOf PageView_LineChanged
                RemoveHandler pv.LineSelected, AddressOf PageView_LineSelected
                RemoveHandler pv.LineContextMenuRequested, AddressOf PageView_LineContextMenuRequested
                RemoveHandler pv.SelectionCleared, AddressOf PageView_SelectionCleared
                RemoveHandler pv.FreeArrowDrawCompleted, AddressOf PageView_FreeArrowDrawCompleted
                RemoveHandler pv.FreeArrowChanged, AddressOf PageView_FreeArrowChanged
                RemoveHandler pv.FreeArrowSelected, AddressOf PageView_FreeArrowSelected
                RemoveHandler pv.FreeArrowContextMenuRequested, AddressOf PageView_FreeArrowContextMenuRequested
                RemoveHandler pv.RectangleDrawCompleted, AddressOf PageView_RectangleDrawCompleted
                UnwireInkEvents(pv)
                RemoveHandler pv.RectangleSelected, AddressOf PageView_RectangleSelected
                RemoveHandler pv.RectangleChanged, AddressOf PageView_RectangleChanged
                RemoveHandler pv.RectangleContextMenuRequested, AddressOf PageView_RectangleContextMenuRequested
                RemoveHandler pv.TextSelected, AddressOf PageView_TextSelected
                RemoveHandler pv.TextMoved, AddressOf PageView_TextMoved
                RemoveHandler pv.TextDoubleClicked, AddressOf PageView_TextDoubleClicked
                RemoveHandler pv.TextResized, AddressOf PageView_TextResized
                RemoveHandler pv.TextContextMenuRequested, AddressOf PageView_TextContextMenuRequested
                ' ✅ NEU: ImageObject Selection und Drag&Drop Handler
                RemoveHandler pv.ImageSelected, AddressOf PageView_ImageSelected
                RemoveHandler pv.ImageMoved, AddressOf PageView_ImageMoved
                RemoveHandler pv.ImageResized, AddressOf PageView_ImageResized
                RemoveHandler pv.ImageContextMenuRequested, AddressOf PageView_ImageContextMenuRequested
                ' Removed from Controls before Dispose, so the viewer no longer lays out or paints
                ' a control that is being torn down.
                Controls.Remove(pv)
                pv.Dispose()
            Next
            _pageViews.Clear()
            _renderer = Nothing
            RaiseDocumentChanged()
            _editorManager = Nothing
            _activePageIndex = 0
            AutoScrollPosition = New Point(0, 0)
            UpdatePageWindows()
            AutoScrollMinSize = Size.Empty

        Finally
            ResumeLayout(True)

        End Try
    End Sub

    Private Sub PageView_LineContextMenuRequested(line As LineObject, screenLocation As Point)
        RaiseEvent LineContextMenuRequested(line, screenLocation)
    End Sub

    Private Sub PageView_FreeArrowContextMenuRequested(arrow As FreeArrowObject, screenLocation As Point)
        RaiseEvent FreeArrowContextMenuRequested(arrow, screenLocation)
    End Sub

    Private Sub PageView_RectangleContextMenuRequested(rectangle As RectangleObject, screenLocation As Point)
        RaiseEvent RectangleContextMenuRequested(rectangle, screenLocation)
    End Sub


    Private Sub PageView_TextContextMenuRequested(textObject As TextObject, screenLocation As Point)
        RaiseEvent TextContextMenuRequested(textObject, screenLocation)
    End Sub

    Private Sub PageView_ImageContextMenuRequested(imageObject As ImageObject, screenLocation As Point)
        RaiseEvent ImageContextMenuRequested(imageObject, screenLocation)
    End Sub

    Private Sub PageView_ImageResized(imageObject As ImageObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        RaiseEvent ImageResized(imageObject, oldX, oldY, oldWidth, oldHeight, newX, newY, newWidth, newHeight)
    End Sub

    Private Sub PageView_ImageSelected(imageObject As ImageObject)
        RaiseEvent ImageSelected(imageObject)
    End Sub

    Private Sub PageView_ImageMoved(imageObject As ImageObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
        RaiseEvent ImageMoved(imageObject, oldX, oldY, newX, newY)
    End Sub

    Private Sub PageView_TextMoved(textObject As TextObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
        RaiseEvent TextMoved(textObject, oldX, oldY, newX, newY)
    End Sub

    Private Sub PageView_TextResized(textObject As TextObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        RaiseEvent TextResized(textObject, oldX, oldY, oldWidth, oldHeight, newX, newY, newWidth, newHeight)
    End Sub

    ''' <summary>
    ''' Like CancelCurrentInteraction, this goes through the child controls and acts only on page
    ''' views.
    ''' </summary>
    Public Sub ClearSelection()
        For Each ctrl As Control In Me.Controls
            Dim pageView = TryCast(ctrl, PdfPageView)
            If pageView IsNot Nothing Then
                pageView.ClearSelection()
            End If
        Next
    End Sub

    Private Sub PageView_RectangleChanged(rectangle As RectangleObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        RaiseEvent RectangleChanged(rectangle, oldX, oldY, oldWidth, oldHeight, newX, newY, newWidth, newHeight)
    End Sub

    Private Sub PageView_FreeArrowChanged(arrow As FreeArrowObject, oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single, newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)
        RaiseEvent FreeArrowChanged(arrow, oldStartX, oldStartY, oldEndX, oldEndY, newStartX, newStartY, newEndX, newEndY)
    End Sub

    Private Sub PageView_SelectionCleared()
        RaiseEvent SelectionCleared()
    End Sub

    Private Sub PageView_LineSelected(line As LineObject)
        RaiseEvent LineSelected(line)
    End Sub

    Private Sub PageView_LineChanged(line As LineObject, oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single, newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)
        RaiseEvent LineChanged(line, oldStartX, oldStartY, oldEndX, oldEndY, newStartX, newStartY, newEndX, newEndY)
    End Sub

    Private Sub PageView_LineDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
        RaiseEvent LineDrawCompleted(pageIndex, startPoint, endPoint)
    End Sub

#End Region

#Region "Bestehende Methoden (unverändert)"

    Private Sub PageView_ArrowTargetMoved(arrow As ArrowObject, oldEndX As Single, oldEndY As Single, newEndX As Single, newEndY As Single)
        RaiseEvent ArrowTargetMoved(arrow, oldEndX, oldEndY, newEndX, newEndY)
    End Sub

    Private Sub PageView_NoteResized(note As NoteObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        RaiseEvent NoteResized(note, oldX, oldY, oldWidth, oldHeight, newX, newY, newWidth, newHeight)
    End Sub

    Private Sub PageView_NoteMoved(note As NoteObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
        RaiseEvent NoteMoved(note, oldX, oldY, newX, newY)
    End Sub

#Region "Batch-Reparatur (Dokumentenreparatur)"

    ''' <summary>
    ''' Schaltet das Neuzeichnen des Viewers fuer einen Massenauftrag global aus
    ''' (Redraw-Lock), statt die Seiten einzeln im Designer einzuskriptieren.
    ''' </summary>
    Public Sub BeginDocumentReload()
        ' Takes the same lock as SuspendRedraw, so ApplyZoom calls made during the batch leave
        ' painting off. Nothing happens if painting is already off or there is no handle yet.
        If _redrawSuspended OrElse Not IsHandleCreated Then Return
        SendMessage(Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        _redrawSuspended = True
    End Sub

    ''' <summary>
    ''' Gibt das Neuzeichnen wieder frei und zeichnet den Viewer komplett neu.
    ''' </summary>
    Public Sub EndDocumentReload()
        ' Unlike ResumeRedraw, this repaints synchronously with Invalidate(True) and Refresh, so
        ' the whole viewer is drawn before the method returns.
        If Not _redrawSuspended Then Return
        _redrawSuspended = False
        If IsHandleCreated AndAlso Not IsDisposed Then
            SendMessage(Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            Invalidate(True)
            [Refresh]()
        End If
    End Sub

    ''' <summary>
    ''' Berechnet den Zoom fuer "Gesamtseite einpassen".
    ''' </summary>
    Public Function CalculateFitPageZoom(pageSizePdf As SizeF) As Single
        ' Returns pixels per PDF unit for the whole page to fit inside the client area minus
        ' margins and a vertical scroll bar. It does not apply the zoom. Example: a 1000x800
        ' client with a 17 px scroll bar leaves 943x760, and a 612x792 page gives min(1.54, 0.96)
        ' = 0.96. Invalid sizes, or 50 px or less of room, return the current zoom.
        If pageSizePdf.Width <= 0 OrElse pageSizePdf.Height <= 0 Then Return _zoomFactor

        Dim AvailableWidth As Integer = ClientSize.Width - SystemInformation.VerticalScrollBarWidth - VIEWER_MARGIN * 2
        Dim AvailableHeight As Integer = ClientSize.Height - VIEWER_MARGIN * 2
        If AvailableWidth <= 50 OrElse AvailableHeight <= 50 Then Return _zoomFactor

        Return CSng(Math.Min(CDbl(AvailableWidth) / pageSizePdf.Width, CDbl(AvailableHeight) / pageSizePdf.Height))
    End Function

    ''' <summary>
    ''' Schaut die Seite und die relative Position ihres Zentrums im Viewport
    ''' bei, um den View nach einem Massenauftrag wiederherzustellen.
    ''' </summary>
    Public Function CaptureViewAnchor() As ViewAnchor?
        ' Uses the page under the viewport center. If none contains it, the page with the smallest
        ' vertical gap is used, and a page whose height spans the center counts as gap 0. The
        ' relative position can fall outside 0..1 when the center lies beside or between pages.
        ' The result is Nothing when no pages are loaded.
        If _pageViews.Count = 0 Then Return Nothing

        Dim ViewCenter As Point = New Point(ClientSize.Width \ 2, ClientSize.Height \ 2)
        Dim ViewPage As PdfPageView = Nothing
        Dim BestDistance As Integer = Integer.MaxValue
        For Each PageView As PdfPageView In _pageViews
            If PageView.Bounds.Contains(ViewCenter) Then
                ViewPage = PageView
                Exit For
            End If

            Dim Distance As Integer
            If ViewCenter.Y < PageView.Top Then
                Distance = PageView.Top - ViewCenter.Y
            ElseIf ViewCenter.Y > PageView.Bottom Then
                Distance = ViewCenter.Y - PageView.Bottom
            Else
                Distance = 0
            End If

            If Distance < BestDistance Then
                BestDistance = Distance
                ViewPage = PageView
            End If
        Next

        If ViewPage Is Nothing OrElse ViewPage.Width <= 0 OrElse ViewPage.Height <= 0 Then Return Nothing
        Return New ViewAnchor With {
            .PageIndex = ViewPage.PageIndex,
            .RelX = CDbl(ViewCenter.X - ViewPage.Left) / ViewPage.Width,
            .RelY = CDbl(ViewCenter.Y - ViewPage.Top) / ViewPage.Height
        }
    End Function

    ''' <summary>
    ''' Stellt den gespeicherten View-Ankerpunkt wieder her.
    ''' </summary>
    Public Sub RestoreViewAnchor(anchor As ViewAnchor)
        ' Converts the page position to document coordinates and scrolls so the stored relative
        ' point lands at the viewport center. Example: page at document Y 2000, 1000 px tall, RelY
        ' 0.5 and an 800 px client give 2500 - 400 = 2100.
        If anchor.PageIndex < 0 OrElse anchor.PageIndex >= _pageViews.Count Then Return

        Dim PageView As PdfPageView = _pageViews(anchor.PageIndex)
        Dim PageLeft As Integer = PageView.Left - AutoScrollPosition.X
        Dim PageTop As Integer = PageView.Top - AutoScrollPosition.Y
        Dim TargetX As Integer = PageLeft + CInt(anchor.RelX * PageView.Width) - ClientSize.Width \ 2
        Dim TargetY As Integer = PageTop + CInt(anchor.RelY * PageView.Height) - ClientSize.Height \ 2
        AutoScrollPosition = New Point(Math.Max(0, TargetX), Math.Max(0, TargetY))
        UpdatePageWindows()
        SetActivePage(anchor.PageIndex)
    End Sub

    ''' <summary>
    ''' Nach einem Massenauftrag im DokumentenMangement: macht den View wieder ohne Korruption.
    ''' </summary>
    Public Sub RefreshAfterDocumentReload(Optional pageIndex As Integer = 0, Optional anchor As ViewAnchor? = Nothing)
        ' Ends the redraw lock that BeginDocumentReload started, either right away when no pages
        ' are loaded or in the posted Finally block. Both generations are incremented so stale
        ' render results are discarded. The first layout and Refresh run now. Restoring the view
        ' and rendering wait until queued layout messages have been handled.
        _documentGeneration += 1
        _renderGeneration += 1
        RaiseDocumentChanged()
        If _pageViews.Count = 0 Then
            EndDocumentReload()
            Return
        End If

        ' The index is clamped to the loaded pages, so 12 with 10 pages becomes 9.
        pageIndex = Math.Max(0, Math.Min(pageIndex, _pageViews.Count - 1))
        LayoutPages()
        PerformLayout()
        [Refresh]()
        _activePageIndex = pageIndex
        UpdateActivePageAppearance()

        BeginInvoke(Sub()
                        If IsDisposed Then Return
                        Try
                            LayoutPages()
                            ' An anchor outside the loaded pages, for example after pages were
                            ' removed, falls back to scrolling to pageIndex.
                            If anchor IsNot Nothing AndAlso anchor.Value.PageIndex >= 0 AndAlso anchor.Value.PageIndex < _pageViews.Count Then
                                RestoreViewAnchor(anchor.Value)
                            Else
                                ScrollToPage(pageIndex)
                            End If
                            RenderVisiblePages(True)
                            For Each PageView As PdfPageView In _pageViews
                                PageView.Invalidate()
                            Next
                            Me.Invalidate()
                            Me.Update()
                        Finally
                            EndDocumentReload()
                        End Try
                    End Sub)
    End Sub

#End Region


    Private Sub PageView_ArrowChanged(arrow As ArrowObject)
        RaiseEvent ArrowChanged(arrow)
    End Sub

    Private Sub PageView_NoteChanged(note As NoteObject)
        RaiseEvent NoteChanged(note)
    End Sub

    ''' <summary>
    ''' ClearDocument unhooks and disposes the page views before the base class disposes the
    ''' children.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ClearDocument()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Hilfsfunktionen"

    ''' <summary>
    ''' Berechnet den im Viewer sichtbaren Ausschnitt einer Seite. Enthält kein Scrollen
    ''' bzw. Containergrenzen.
    ''' </summary>
    ''' <param name="pageView">Die Seite.</param>
    ''' <param name="marginScreens">Rand, um den der sichtbare Bereich in jede Richtung
    ''' mit wievielen Bildschirmgrößen erweitert wird.</param>
    ''' <returns>Der sichtbare Ausschnitt in Seiten-Client-Koordinaten (leer, wenn
    ''' die Seite komplett außerhalb des erweiterten Viewports liegt).</returns>
    Private Function GetVisiblePageRect(pageView As PdfPageView, marginScreens As Double) As Rectangle
        ' Works in screen coordinates for both rectangles, so nested positions do not matter. The
        ' viewport is grown by marginScreens client sizes on each side, and the overlap is
        ' returned relative to the page. Example: a page whose top is 300 px above the viewport
        ' top gives a rectangle starting at Y 300.
        Dim Viewport As Rectangle = RectangleToScreen(ClientRectangle)
        Viewport.Inflate(CInt(ClientSize.Width * marginScreens), CInt(ClientSize.Height * marginScreens))

        Dim PageRect As Rectangle = pageView.RectangleToScreen(pageView.ClientRectangle)
        Dim Visible As Rectangle = Rectangle.Intersect(Viewport, PageRect)
        If Visible.Width <= 0 OrElse Visible.Height <= 0 Then Return Rectangle.Empty

        Return New Rectangle(Visible.X - PageRect.X, Visible.Y - PageRect.Y, Visible.Width, Visible.Height)
    End Function

    ''' <summary>
    ''' Only the vertical extent is grown: by at least 200 px or half the client height, or by
    ''' screensAround heights when that is larger. With an 800 px client the default is 400, and 3
    ''' gives 2400. Hidden pages never count as near.
    ''' </summary>
    Private Function IsPageNearViewport(pageView As PdfPageView, Optional screensAround As Double = 0) As Boolean
        If pageView Is Nothing OrElse Not pageView.Visible Then Return False
        Dim Viewport As Rectangle = RectangleToScreen(ClientRectangle)
        Dim Vertical As Integer = Math.Max(200, ClientSize.Height \ 2)
        If screensAround > 0 Then
            Vertical = Math.Max(Vertical, CInt(ClientSize.Height * screensAround))
        End If
        Viewport.Inflate(0, Vertical)
        Dim PageRect As Rectangle = pageView.RectangleToScreen(pageView.ClientRectangle)
        Return Viewport.IntersectsWith(PageRect)
    End Function

#End Region

End Class
