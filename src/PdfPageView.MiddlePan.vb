' Middle-button panning, a Shift-held square constraint for shape drags, and the drawing and pan
' mode switches of the page view. A middle press sets the shared MiddlePanActive flag, captures
' the mouse and swaps in a move cursor. Moves and the release are then reported as PanStarted,
' PanMoved and PanEnded events with screen coordinates, so a listener can scroll a container. Mode
' setters adjust cursors, in-progress drawing flags and mouse capture as modes turn on or off.
' MiddlePanActive is Shared, so one value is seen by every PdfPageView instance.
Imports System.Drawing.Printing
Imports System.Runtime.Versioning

Partial Public Class PdfPageView
    Inherits Control

    ' ─── State ──────────────────────────────────────────────────────────────────

    ' ─── Events ─────────────────────────────────────────────────────────────────

    Private Function ConstrainShapePoint(point As PointF) As PointF
        ' Square constraint: hold Shift while dragging in PDF space.
        If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then Return point
        ' Each axis keeps its own drag direction while both take the longer extent: start (10,10)
        ' and point (25,4) give dx=15, dy=-6, side=15, so the result is (25,-5).
        Dim dx As Single = point.X - _rectangleStartPdf.X
        Dim dy As Single = point.Y - _rectangleStartPdf.Y
        Dim side As Single = Math.Max(Math.Abs(dx), Math.Abs(dy))
        Return New PointF(_rectangleStartPdf.X + If(dx < 0, -side, side),
                          _rectangleStartPdf.Y + If(dy < 0, -side, side))
    End Function

    Public Shared Property DrawShapesAsEllipse As Boolean

    ' ─── Context menu callback ──────────────────────────────────────────────────
    Public Shared Property PageContextMenuRequested As Action(Of Integer, Single, Point)

    ' ─── Middle mouse pan ─────────────────────────────────────────────────────
    Public Shared Property MiddlePanActive As Boolean
    ''' <summary>
    ''' True means the press was consumed as a pan start; the current cursor is saved so the release
    ''' can restore it, and capture keeps move events arriving outside the control.
    ''' </summary>
    Private Function HandleMiddlePanDown(e As MouseEventArgs) As Boolean
        If e.Button <> MouseButtons.Middle Then Return False
        MiddlePanActive = True
        _middlePanCursor = Cursor
        Capture = True
        Cursor = Cursors.SizeAll
        RaiseEvent PanStarted(PointToScreen(e.Location))
        Return True
    End Function
    Private Function HandleMiddlePanMove(e As MouseEventArgs) As Boolean
        ' Moves count only while both the flag and capture hold, so lost capture stops PanMoved
        ' even if the flag is still set.
        If Not MiddlePanActive OrElse Not Capture Then Return False
        RaiseEvent PanMoved(PointToScreen(e.Location))
        Return True
    End Function
    Private Function HandleMiddlePanUp(e As MouseEventArgs) As Boolean
        If e.Button <> MouseButtons.Middle OrElse Not MiddlePanActive Then Return False
        MiddlePanActive = False
        Capture = False
        ' If no cursor was saved, the default cursor is used.
        Cursor = If(_middlePanCursor, Cursors.Default)
        RaiseEvent PanEnded()
        Return True
    End Function

    ' ─── Rectangle mode ───────────────────────────────────────────────────────
    Public Property RectangleMode As Boolean
        Get
            Return _rectangleMode
        End Get
        Set(value As Boolean)
            ' Turning on writes the other mode fields directly, so their setters' cleanup, such as
            ' clearing drawing-in-progress or pan capture, does not run; turning off keeps the
            ' current cursor.
            _rectangleMode = value
            If value Then
                _lineMode = False
                _freeArrowMode = False
                _panMode = False
                Cursor = Cursors.Cross
            End If
            Invalidate()
        End Set
    End Property

    ' ─── Free Arrow mode ─────────────────────────────────────────────────────
    Public Property FreeArrowMode As Boolean
        Get
            Return _freeArrowMode
        End Get
        Set(value As Boolean)
            _freeArrowMode = value
            ' Turning off abandons an unfinished free arrow; turning on leaves other modes
            ' unchanged.
            If Not value Then _isDrawingFreeArrow = False
        End Set
    End Property

    ' ─── Line mode ───────────────────────────────────────────────────────────
    Public Property LineMode As Boolean
        Get
            Return _lineMode
        End Get
        Set(value As Boolean)
            _lineMode = value
            If Not value Then _isDrawingLine = False
        End Set
    End Property

    ' ─── Pan mode ────────────────────────────────────────────────────────────
    Public Property PanMode As Boolean
        Get
            Return _panMode
        End Get
        Set(value As Boolean)
            _panMode = value
            ' Leaving pan mode ends any drag in progress, releases capture and resets the cursor.
            If Not _panMode Then
                _isPanning = False
                Capture = False
                Cursor = Cursors.Default
            Else
                Cursor = Cursors.Hand
            End If
        End Set
    End Property

    ' ─── Zoom ────────────────────────────────────────────────────────────────
    Public Property ImageZoom As Single

    ' ─── Page image ──────────────────────────────────────────────────────────
    Public ReadOnly Property HasPageImage As Boolean
        Get
            Return _pageImage IsNot Nothing
        End Get
    End Property

    ' ─── EditorPage binding ──────────────────────────────────────────────────
    Public Property EditorPage As EditorPage
        Get
            Return _editorPage
        End Get
        Set(value As EditorPage)
            _editorPage = value
            Invalidate()
        End Set
    End Property

End Class
