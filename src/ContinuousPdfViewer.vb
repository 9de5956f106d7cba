' Holds the viewer's state, public events, constructor, mode properties and Win32 interop for the
' partial class. Mode setters store a flag and push it to the existing page views, and
' LoadDocument copies the flags to new pages. Settings stored in Shared PdfPageView properties
' apply to every page view at once. A UI timer debounces render requests, and user32 calls fall
' back to layout suspension and Invalidate where user32 is missing.
Imports System.Runtime.InteropServices

Partial Public Class ContinuousPdfViewer
    Inherits Panel

#Region "Ink Drawing"

    ''' <summary>
    ''' Forwarded unchanged from the page that finished the stroke, with the page's own points.
    ''' </summary>
    Public Event InkDrawCompleted(pageIndex As Integer, points As List(Of PointF))

    Private _inkMode As Boolean = False
    ''' <summary>
    ''' Stored for pages created later (WireInkEvents copies it) and pushed to the current pages.
    ''' </summary>
    Public Property InkMode As Boolean
        Get
            Return _inkMode
        End Get
        Set(value As Boolean)
            _inkMode = value
            For Each pv As PdfPageView In _pageViews
                pv.InkMode = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Writes Shared PdfPageView properties, so the preview style applies to every page view, not
    ''' only this viewer's. No repaint is triggered.
    ''' </summary>
    Public Sub SetInkPreview(strokeColor As Color, strokeWidth As Single, opacity As Integer)
        PdfPageView.InkPreviewColor = strokeColor
        PdfPageView.InkPreviewWidth = strokeWidth
        PdfPageView.InkPreviewOpacity = opacity
    End Sub

    Public Event InkSelected(ink As InkObject)
    Public Event InkMoved(ink As InkObject, oldStrokes As List(Of List(Of PointF)), newStrokes As List(Of List(Of PointF)))

    ''' <summary>
    ''' No backing field: reads and writes the Shared flag on PdfPageView.
    ''' </summary>
    Public Property InkSelectionEnabled As Boolean
        Get
            Return PdfPageView.InkSelectionEnabled
        End Get
        Set(value As Boolean)
            PdfPageView.InkSelectionEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Called once per new page in LoadDocument; UnwireInkEvents, called from ClearDocument, must
    ''' remove the same handlers. The text-selection wiring is part of this pair.
    ''' </summary>
    Private Sub WireInkEvents(pageView As PdfPageView)
        pageView.InkMode = _inkMode
        AddHandler pageView.InkDrawCompleted, AddressOf PageView_InkDrawCompleted
        AddHandler pageView.InkSelected, AddressOf PageView_InkSelected
        AddHandler pageView.InkMoved, AddressOf PageView_InkMoved
        WireTextSelectEvents(pageView)
    End Sub

    Private Sub UnwireInkEvents(pageView As PdfPageView)
        RemoveHandler pageView.InkDrawCompleted, AddressOf PageView_InkDrawCompleted
        RemoveHandler pageView.InkSelected, AddressOf PageView_InkSelected
        RemoveHandler pageView.InkMoved, AddressOf PageView_InkMoved
        UnwireTextSelectEvents(pageView)
    End Sub

    Private Sub PageView_InkDrawCompleted(pageIndex As Integer, points As List(Of PointF))
        RaiseEvent InkDrawCompleted(pageIndex, points)
    End Sub

    ''' <summary>
    ''' Selecting an ink on one page clears the selection on every other page holding a different
    ''' ink, so only one ink stays selected across pages. A Nothing ink is forwarded without
    ''' clearing anything.
    ''' </summary>
    Private Sub PageView_InkSelected(ink As InkObject)
        ' Deselect instances auf allen Seiten
        If ink IsNot Nothing Then
            For Each pv As PdfPageView In _pageViews
                If pv.SelectedInk IsNot Nothing AndAlso pv.SelectedInk IsNot ink Then
                    pv.ClearSelection()
                End If
            Next
        End If
        RaiseEvent InkSelected(ink)
    End Sub

    Private Sub PageView_InkMoved(ink As InkObject, oldStrokes As List(Of List(Of PointF)), newStrokes As List(Of List(Of PointF)))
        RaiseEvent InkMoved(ink, oldStrokes, newStrokes)
    End Sub

#End Region

#Region "Render Timer (schwarzer Hintergrund während Scroll)"

    ''' <summary>
    ''' Debounces rendering: ScheduleVisiblePageRender restarts it, and it renders once after
    ''' RENDER_DELAY_MS without a new request.
    ''' </summary>
    Private ReadOnly _renderTimer As Timer
    Private Const RENDER_DELAY_MS As Integer = 70

#End Region

#Region "Private Felder"

    ''' <summary>
    ''' Set during the synchronous render loop so RenderVisiblePages does not start another pass
    ''' inside it.
    ''' </summary>
    Private _isRendering As Boolean = False
    ''' <summary>
    ''' Incremented on each render request, document clear and reload. RenderWorker stops when the
    ''' value no longer matches the one it started with.
    ''' </summary>
    Private _renderGeneration As Integer = 0
    ''' <summary>
    ''' Incremented per document load or reload; ApplyRenderResult disposes results from an older
    ''' value.
    ''' </summary>
    Private _documentGeneration As Integer = 0

    ' Hintergrund-Render-Worker: zeichnet Während des Scrollens
    ' nicht die PDF, sondern zeigt die vorhandenen Seiten-Bilder skaliert.
    ' Der Worker rendert außerhalb des UI-Threads und liefert Bitmaps per
    ' BeginInvoke an den UI-Thread zurück (Single-Thread-Zugriff auf Image/_tiles).
    Private _workerBusy As Boolean = False
    ''' <summary>
    ''' Records that a render was requested while the worker was busy, so RenderWorkerFinished can
    ''' start one more pass.
    ''' </summary>
    Private _workerPending As Boolean = False

#End Region

#Region "Konstanten / Struct (ganz oben)"
    ''' <summary>
    ''' RelX and RelY are fractions of the page size filled in by CaptureViewAnchor. They can fall
    ''' outside 0..1.
    ''' </summary>
    Public Structure ViewAnchor
        Public PageIndex As Integer
        Public RelX As Double
        Public RelY As Double
    End Structure
#End Region

#Region "Konstruktor"

    ''' <summary>
    ''' Tick runs on the UI thread, which RenderTimer_Tick needs because it works with controls.
    ''' </summary>
    Public Sub New()
        Me.AutoScroll = True
        Me.BackColor = Color.FromArgb(90, 90, 90)
        Me.DoubleBuffered = True
        Me.TabStop = True

        _renderTimer = New Timer()
        _renderTimer.Interval = RENDER_DELAY_MS
        AddHandler _renderTimer.Tick, AddressOf RenderTimer_Tick
    End Sub

    Private Sub PageView_TextDoubleClicked(textObject As TextObject)
        RaiseEvent TextDoubleClicked(textObject)
    End Sub

    ''' <summary>
    ''' Stopping and then starting resets the countdown, so steady scrolling postpones rendering
    ''' until input pauses for RENDER_DELAY_MS.
    ''' </summary>
    Private Sub ScheduleVisiblePageRender()
        _renderTimer.Stop()
        _renderTimer.Start()
    End Sub

    ''' <summary>
    ''' Stopped first, so each scheduled request renders once.
    ''' </summary>
    Private Sub RenderTimer_Tick(sender As Object, e As EventArgs)
        _renderTimer.Stop()
        RenderVisiblePages()
    End Sub

    Public ReadOnly Property ActivePageIndex As Integer
        Get
            Return _activePageIndex
        End Get
    End Property

#End Region

#Region "Events"

    Public Event DocumentChanged()

    Private _renderer As IPdfRenderer
    Private ReadOnly _pageViews As New List(Of PdfPageView)
    Private _editorManager As EditorDocumentManager = Nothing
    Private _zoomFactor As Single = 1.0F

    Public ReadOnly Property Renderer As IPdfRenderer
        Get
            Return _renderer
        End Get
    End Property

    Public ReadOnly Property PageCount As Integer
        Get
            Return _pageViews.Count
        End Get
    End Property

    Private Sub RaiseDocumentChanged()
        RaiseEvent DocumentChanged()
    End Sub

    ''' <summary>
    ''' Every page gets a call. Pages missing from the dictionary, or a Nothing dictionary, get
    ''' Nothing, which replaces their earlier highlights. currentRects goes only to currentPage.
    ''' </summary>
    Public Sub SetSearchHighlights(allByPage As Dictionary(Of Integer, List(Of RectangleF)), currentPage As Integer, currentRects As List(Of RectangleF))
        For Each pv As PdfPageView In _pageViews
            Dim PageRects As List(Of RectangleF) = Nothing
            If allByPage Is Nothing OrElse Not allByPage.TryGetValue(pv.PageIndex, PageRects) Then
                PageRects = Nothing
            End If
            pv.SetSearchHighlights(PageRects, If(pv.PageIndex = currentPage, currentRects, Nothing))
        Next
    End Sub

    ''' <summary>
    ''' rect is in PDF units scaled by the zoom, and it becomes a document-pixel rectangle. If it
    ''' already lies inside the view shrunk by 40 px on each side, nothing moves. Otherwise each
    ''' axis that overflows is moved: centered horizontally, or placed a third from the top
    ''' vertically. Example: target top 3000, height 30 and an 900 px client give 3015 - 300 = 2715.
    ''' </summary>
    Public Sub ScrollToPageRect(pageIndex As Integer, rect As RectangleF)
        If pageIndex < 0 OrElse pageIndex >= _pageViews.Count Then Return

        Dim pv As PdfPageView = _pageViews(pageIndex)
        Dim Zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim TargetLeft As Integer = pv.Left - AutoScrollPosition.X + CInt(rect.X * Zoom)
        Dim TargetTop As Integer = pv.Top - AutoScrollPosition.Y + CInt(rect.Y * Zoom)
        Dim TargetWidth As Integer = Math.Max(1, CInt(rect.Width * Zoom))
        Dim TargetHeight As Integer = Math.Max(1, CInt(rect.Height * Zoom))
        Dim ScrollX As Integer = -AutoScrollPosition.X
        Dim ScrollY As Integer = -AutoScrollPosition.Y
        Dim ViewRect As New Rectangle(ScrollX, ScrollY, ClientSize.Width, ClientSize.Height)
        ViewRect.Inflate(-40, -40)
        Dim TargetRect As New Rectangle(TargetLeft, TargetTop, TargetWidth, TargetHeight)
        If ViewRect.Contains(TargetRect) Then Return

        Dim NewX As Integer = ScrollX
        Dim NewY As Integer = ScrollY
        If TargetRect.Left < ViewRect.Left OrElse TargetRect.Right > ViewRect.Right Then
            NewX = TargetLeft + TargetWidth \ 2 - ClientSize.Width \ 2
        End If
        If TargetRect.Top < ViewRect.Top OrElse TargetRect.Bottom > ViewRect.Bottom Then
            NewY = TargetTop + TargetHeight \ 2 - ClientSize.Height \ 3
        End If
        AutoScrollPosition = New Point(Math.Max(0, NewX), Math.Max(0, NewY))
        UpdatePageWindows()
        UpdateActivePageFromViewport()
        ScheduleVisiblePageRender()
    End Sub

    ''' <summary>
    ''' Vertical gap above each page, and the margin at the bottom and sides, used by LayoutPages
    ''' and the scroll targets.
    ''' </summary>
    Private Const PAGE_SPACING As Integer = 20
    Private Const VIEWER_MARGIN As Integer = 20

    Private _activePageIndex As Integer = 0
    Public Event TextSelectionChanged(hasSelection As Boolean)

    ''' <summary>
    ''' Stored in a Shared PdfPageView flag. Turning it off also clears every page's text selection.
    ''' </summary>
    Public Property TextSelectMode As Boolean
        Get
            Return PdfPageView.TextSelectMode
        End Get
        Set(value As Boolean)
            PdfPageView.TextSelectMode = value
            If Not value Then ClearTextSelections()
        End Set
    End Property

    ''' <summary>
    ''' Clears text selection on every page; SelectAllTextOnActivePage relies on this to keep only
    ''' one page selected.
    ''' </summary>
    Public Sub ClearTextSelections()
        For Each pv As PdfPageView In _pageViews
            pv.ClearTextSelection()
        Next
    End Sub

    ''' <summary>
    ''' True as soon as one page has a selection; PageView_TextSelectionChanged keeps that to at
    ''' most one page.
    ''' </summary>
    Public ReadOnly Property HasTextSelection As Boolean
        Get
            For Each pv As PdfPageView In _pageViews
                If pv.HasTextSelection Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Copies from the first page that has a selection. The result is False when no page has one.
    ''' </summary>
    Public Function CopySelectedText() As Boolean
        For Each pv As PdfPageView In _pageViews
            If pv.HasTextSelection Then Return pv.CopySelectedText()
        Next
        Return False
    End Function

    ''' <summary>
    ''' Other pages are cleared first so the selection stays on one page. An index outside the
    ''' loaded pages does nothing.
    ''' </summary>
    Public Sub SelectAllTextOnActivePage()
        If _activePageIndex >= 0 AndAlso _activePageIndex < _pageViews.Count Then
            ClearTextSelections()
            _pageViews(_activePageIndex).SelectAllText()
        End If
    End Sub

    Private Sub WireTextSelectEvents(pageView As PdfPageView)
        AddHandler pageView.TextSelectionChanged, AddressOf PageView_TextSelectionChanged
    End Sub

    Private Sub UnwireTextSelectEvents(pageView As PdfPageView)
        RemoveHandler pageView.TextSelectionChanged, AddressOf PageView_TextSelectionChanged
    End Sub

    ''' <summary>
    ''' A new selection on one page clears selections on all other pages. The viewer-wide state is
    ''' raised, not the page's own flag.
    ''' </summary>
    Private Sub PageView_TextSelectionChanged(pageIndex As Integer, hasSelection As Boolean)
        If hasSelection Then
            For Each pv As PdfPageView In _pageViews
                If pv.PageIndex <> pageIndex AndAlso pv.HasTextSelection Then pv.ClearTextSelection()
            Next
        End If
        RaiseEvent TextSelectionChanged(HasTextSelection)
    End Sub
    ' Neuer Event für Line-Context-Menu
    Public Event LineContextMenuRequested(line As LineObject, screenLocation As Point)
    Public Event FreeArrowContextMenuRequested(arrow As FreeArrowObject, screenLocation As Point)
    Public Event RectangleContextMenuRequested(rectangle As RectangleObject, screenLocation As Point)
    Public Event TextContextMenuRequested(textObject As TextObject, screenLocation As Point)
    Public Event ImageContextMenuRequested(imageObject As ImageObject, screenLocation As Point)
    Public Event ImageResized(imageObject As ImageObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
    Public Event ImageSelected(imageObject As ImageObject)
    Public Event ImageMoved(imageObject As ImageObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
    Public Event RectangleSelected(rectangle As RectangleObject)
    Public Event ActivePageChanged(pageIndex As Integer)
    Public Event PagePointClicked(pageIndex As Integer, pagePoint As Point)

    ' Handler für PdfPageView Events
    Public Event NoteSelected(note As NoteObject)
    Public Event NoteDoubleClicked(note As NoteObject)
    Public Event DeleteNoteRequested(note As NoteObject)
    Public Event NoteChanged(note As NoteObject)
    Public Event ArrowChanged(arrow As ArrowObject)
    Public Event NoteMoved(note As NoteObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
    Public Event NoteResized(note As NoteObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
    Public Event ArrowTargetMoved(arrow As ArrowObject, oldEndX As Single, oldEndY As Single, newEndX As Single, newEndY As Single)
    Public Event LineDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
    Public Event LineChanged(line As LineObject, oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single, newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)
    Public Event LineSelected(line As LineObject)
    Public Event SelectionCleared()
    Public Event FreeArrowDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
    Public Event FreeArrowChanged(arrow As FreeArrowObject, oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single, newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)
    Public Event FreeArrowSelected(arrow As FreeArrowObject)
    Public Event RectangleDrawCompleted(pageIndex As Integer, startPoint As PointF, endPoint As PointF)
    Public Event RectangleChanged(rectangle As RectangleObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
    Public Event TextSelected(textObject As TextObject)
    Public Event TextMoved(textObject As TextObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
    Public Event TextDoubleClicked(textObject As TextObject)
    Public Event TextResized(textObject As TextObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)

#End Region

    Private _panMode As Boolean = False
    Private _panStartMouse As Point
    Private _panStartScroll As Point
    Private _lineMode As Boolean = False
    Private _freeArrowMode As Boolean = False
    Private _rectangleMode As Boolean = False

    ''' <summary>
    ''' Stored on PdfPageView as Shared, so every page view draws shapes the same way.
    ''' </summary>
    Public Property ShapeIsEllipse As Boolean
        Get
            Return PdfPageView.DrawShapesAsEllipse
        End Get
        Set(value As Boolean)
            PdfPageView.DrawShapesAsEllipse = value
        End Set
    End Property

    ''' <summary>
    ''' The mode setters reach pages through Controls; LoadDocument copies the stored flag to pages
    ''' it creates later.
    ''' </summary>
    Public Property RectangleMode As Boolean
        Get
            Return _rectangleMode
        End Get
        Set(value As Boolean)
            _rectangleMode = value
            For Each ctrl As Control In Me.Controls
                Dim pageView = TryCast(ctrl, PdfPageView)
                If pageView IsNot Nothing Then
                    pageView.RectangleMode = value
                End If
            Next
        End Set
    End Property

    Public Property FreeArrowMode As Boolean
        Get
            Return _freeArrowMode
        End Get
        Set(value As Boolean)
            _freeArrowMode = value
            For Each ctrl As Control In Me.Controls
                Dim pageView = TryCast(ctrl, PdfPageView)
                If pageView IsNot Nothing Then
                    pageView.FreeArrowMode = value
                End If
            Next
        End Set
    End Property

    Public Property LineMode As Boolean
        Get
            Return _lineMode
        End Get
        Set(value As Boolean)
            _lineMode = value
            For Each ctrl As Control In Me.Controls
                Dim pageView = TryCast(ctrl, PdfPageView)
                If pageView IsNot Nothing Then
                    pageView.LineMode = value
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Besides the pages, the viewer's own cursor shows the mode, and PageView_PanEnded restores
    ''' the hand after each drag.
    ''' </summary>
    Public Property PanMode As Boolean
        Get
            Return _panMode
        End Get
        Set(value As Boolean)
            _panMode = value
            For Each ctrl As Control In Me.Controls
                Dim pageView = TryCast(ctrl, PdfPageView)
                If pageView IsNot Nothing Then
                    pageView.PanMode = value
                End If
            Next
            If value Then
                Me.Cursor = Cursors.Hand
            Else
                Me.Cursor = Cursors.Default
            End If
        End Set
    End Property

#Region "DLL Imports"
    ''' <summary>
    ''' Declared under a Native name and called only through the wrappers below, so missing user32
    ''' is handled in one place.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="RedrawWindow")>
    Private Shared Function NativeRedrawWindow(hWnd As IntPtr, lprcUpdate As IntPtr, hrgnUpdate As IntPtr, flags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function NativeSendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ' Without user32 (Mono off Windows) the first failed call turns the native path off; the
    ' redraw lock (WM_SETREDRAW, the only message sent) becomes a layout suspension and
    ' RedrawWindow a plain repaint of the viewer and its pages.
    Private Shared _noUser32 As Boolean

    ''' <summary>
    ''' The first DllNotFoundException or EntryPointNotFoundException sets a Shared flag, so later
    ''' calls skip the native attempt entirely. Other exceptions are not caught.
    ''' </summary>
    Private Shared Function TryUser32(nativeCall As Action) As Boolean
        If _noUser32 Then Return False
        Try
            nativeCall()
            Return True
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            _noUser32 = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only WM_SETREDRAW goes through here. Without user32, wParam 0 suspends layout and any other
    ''' value resumes it, which gives the lock and unlock pairs a matching meaning.
    ''' </summary>
    Private Sub SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr)
        If TryUser32(Sub() NativeSendMessage(hWnd, msg, wParam, lParam)) Then Return
        If wParam = IntPtr.Zero Then SuspendLayout() Else ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Without user32, Invalidate(True) repaints the viewer and its pages instead.
    ''' </summary>
    Private Sub RedrawWindow(hWnd As IntPtr, lprcUpdate As IntPtr, hrgnUpdate As IntPtr, flags As Integer)
        If Not TryUser32(Sub() NativeRedrawWindow(hWnd, lprcUpdate, hrgnUpdate, flags)) Then Invalidate(True)
    End Sub

    ''' <summary>
    ''' Win32 message and RedrawWindow flag values as used by SuspendRedraw and ResumeRedraw.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = &HB
    Private Const RDW_INVALIDATE As Integer = &H1
    Private Const RDW_ALLCHILDREN As Integer = &H80
    Private Const RDW_FRAME As Integer = &H400
#End Region
    ''' <summary>
    ''' A rectangle with no width and no height only scrolls to the page. Any other rectangle is
    ''' scrolled into view and flashed on its page. Because both sizes must be non-positive, a
    ''' zero-width rectangle with a height still takes the rectangle path.
    ''' </summary>
    Public Sub ShowCommentLocation(pageIndex As Integer, rect As RectangleF)
        If pageIndex < 0 OrElse pageIndex >= _pageViews.Count Then Return

        If rect.Width <= 0F AndAlso rect.Height <= 0F Then
            ScrollToPage(pageIndex)
            Return
        End If

        ScrollToPageRect(pageIndex, rect)
        _pageViews(pageIndex).FlashCommentRect(rect)
    End Sub
End Class
