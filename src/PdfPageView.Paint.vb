' Gives the page view a logical, full-page coordinate space while its real child window covers
' only the part of the page near the parent's visible area, and paints that page. The field
' _viewOffset is the distance from the page origin to the window origin, and every conversion,
' mouse fix-up and paint translation adds or subtracts it. The Size, Location and client-geometry
' members shadow Control's, so callers see page-sized geometry, and changing them re-runs
' UpdateWindowPlacement. OnPaint draws into an offscreen buffer shifted by _viewOffset and calls
' PaintPage. PaintPage draws layers in a fixed order: the page bitmap, stale then current detail
' tiles, editor objects, handles, borders, previews and overlays. Hit tests for notes, text and
' arrow targets scale object geometry by the zoom, floored at 0.1, the same way the drawing code
' does.
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports PDFiumCore
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class PdfPageView
    Inherits Control

    ''' <summary>
    ''' Disposes each tile bitmap and ignores any error from one bitmap so the loop still reaches
    ''' the rest. It then empties the dictionary so it holds no disposed bitmaps.
    ''' </summary>
    Private Shared Sub ClearTileSet(tiles As Dictionary(Of Long, Bitmap))
        For Each bmp In tiles.Values
            Try
                bmp.Dispose()
            Catch
            End Try
        Next
        tiles.Clear()
    End Sub

    Public Sub ClearDetailImage(Optional invalidate As Boolean = True)
        ClearTiles()
    End Sub

    ''' <summary>
    ''' Each key packs a tile's column in its high 32 bits and its row in the low 32 bits. A tile's
    ''' origin is its index times TILE_SIZE, in pixels at the zoom it was rendered at. scaleFactor
    ''' maps that zoom onto the current one: tiles rendered at zoom 2 and shown at zoom 1 give 0.5,
    ''' so column 3 starts at 3*TILE_SIZE*0.5.
    ''' </summary>
    Private Sub DrawTileSet(g As Graphics, clip As Rectangle,
                            tiles As Dictionary(Of Long, Bitmap), zoom As Single)
        ' A non-positive tile zoom would divide by zero in scaleFactor, so such a set is skipped
        ' like an empty one.
        If tiles.Count = 0 OrElse zoom <= 0 Then Return
        Dim scaleFactor As Single = _zoomFactor / zoom
        ' The tolerance lets float noise count as an exact match, so these tiles are copied pixel
        ' for pixel with no resampling.
        Dim isOneToOne As Boolean = Math.Abs(scaleFactor - 1.0F) < 0.0001F
        Dim prevInterpolation = g.InterpolationMode
        ' Bicubic is set only when tiles must be resampled. The Finally block restores the
        ' caller's mode either way.
        If Not isOneToOne Then g.InterpolationMode = InterpolationMode.HighQualityBicubic
        Try
            For Each kv In tiles
                ' Unpacks the key, for example (5 << 32) Or 7 gives column 5 and row 7.
                Dim tileX As Integer = CInt(kv.Key >> 32)
                Dim tileY As Integer = CInt(kv.Key And CLng(&HFFFFFFFFUL))
                Dim bmp As Bitmap = kv.Value
                If isOneToOne Then
                    Dim tr As New Rectangle(tileX * TILE_SIZE, tileY * TILE_SIZE, bmp.Width, bmp.Height)
                    ' Only the overlap with the clip is copied. The source rectangle is shifted by
                    ' the same amount, so the bitmap region lines up with its destination.
                    Dim isect = Rectangle.Intersect(tr, clip)
                    If isect.Width > 0 AndAlso isect.Height > 0 Then
                        g.DrawImage(bmp, isect,
                            New Rectangle(isect.X - tr.X, isect.Y - tr.Y, isect.Width, isect.Height),
                            GraphicsUnit.Pixel)
                    End If
                Else
                    Dim tr As New RectangleF(tileX * TILE_SIZE * scaleFactor, tileY * TILE_SIZE * scaleFactor,
                        bmp.Width * scaleFactor, bmp.Height * scaleFactor)
                    Dim isect = RectangleF.Intersect(tr, New RectangleF(clip.X, clip.Y, clip.Width, clip.Height))
                    If isect.Width > 0 AndAlso isect.Height > 0 Then
                        ' Dividing by scaleFactor turns destination pixels back into bitmap
                        ' pixels. With a factor of 0.5, an overlap starting 10 px into the scaled
                        ' tile reads from 20 px into the bitmap.
                        g.DrawImage(bmp, isect,
                            New RectangleF((isect.X - tr.X) / scaleFactor, (isect.Y - tr.Y) / scaleFactor,
                                isect.Width / scaleFactor, isect.Height / scaleFactor),
                            GraphicsUnit.Pixel)
                    End If
                End If
            Next
        Finally
            g.InterpolationMode = prevInterpolation
        End Try
    End Sub


    ''' <summary>
    ''' Returns the parent's AutoScrollPosition, which is zero or negative once scrolled, or
    ''' Point.Empty when the parent is not a ScrollableControl.
    ''' </summary>
    Private Function ParentScrollPosition() As Point
        Dim sc = TryCast(Parent, ScrollableControl)
        If sc Is Nothing Then Return Point.Empty
        Return sc.AutoScrollPosition
    End Function

    ''' <summary>
    ''' Holds the logical page size, not the real window size, clamped to at least 1x1. An unchanged
    ''' value returns early, so no placement or repaint happens.
    ''' </summary>
    Public Overloads Property Size As Size
        Get
            Return _logicalSize
        End Get
        Set(value As Size)
            value = New Size(Math.Max(1, value.Width), Math.Max(1, value.Height))
            If value = _logicalSize Then Return
            _logicalSize = value
            UpdateWindowPlacement(force:=True)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Width and Height setters go through Size, so they get the same clamping and window
    ''' placement.
    ''' </summary>
    Public Overloads Property Width As Integer
        Get
            Return _logicalSize.Width
        End Get
        Set(value As Integer)
            Me.Size = New Size(value, _logicalSize.Height)
        End Set
    End Property

    Public Overloads Property Height As Integer
        Get
            Return _logicalSize.Height
        End Get
        Set(value As Integer)
            Me.Size = New Size(_logicalSize.Width, value)
        End Set
    End Property

    ''' <summary>
    ''' Reports the full logical page. MyBase.ClientRectangle still gives the smaller real window.
    ''' </summary>
    Public Overloads ReadOnly Property ClientSize As Size
        Get
            Return _logicalSize
        End Get
    End Property

    Public Overloads ReadOnly Property ClientRectangle As Rectangle
        Get
            Return New Rectangle(Point.Empty, _logicalSize)
        End Get
    End Property

    ''' <summary>
    ''' _docLocation is kept in unscrolled document coordinates. With the parent scrolled to
    ''' (0,-300), setting (10,50) stores (10,350). After scrolling to (0,-400), the getter returns
    ''' (10,-50).
    ''' </summary>
    Public Overloads Property Location As Point
        Get
            ' Return the logical location by adding parent's scroll to document location
            Dim sp = ParentScrollPosition()
            Return New Point(_docLocation.X + sp.X, _docLocation.Y + sp.Y)
        End Get
        Set(value As Point)
            ' Store document location by subtracting parent's scroll
            Dim sp = ParentScrollPosition()
            _docLocation = New Point(value.X - sp.X, value.Y - sp.Y)
            UpdateWindowPlacement(force:=True)
        End Set
    End Property

    ''' <summary>
    ''' Left, Top, Right, Bottom and Bounds all derive from Location, so they follow the parent's
    ''' current scroll.
    ''' </summary>
    Public Overloads ReadOnly Property Left As Integer
        Get
            Return Location.X
        End Get
    End Property

    Public Overloads ReadOnly Property Top As Integer
        Get
            Return Location.Y
        End Get
    End Property

    Public Overloads ReadOnly Property Right As Integer
        Get
            Return Location.X + _logicalSize.Width
        End Get
    End Property

    Public Overloads ReadOnly Property Bottom As Integer
        Get
            Return Location.Y + _logicalSize.Height
        End Get
    End Property

    Public Overloads ReadOnly Property Bounds As Rectangle
        Get
            Return New Rectangle(Location, _logicalSize)
        End Get
    End Property

    ''' <summary>
    ''' Logical points lie _viewOffset beyond window points. With offset (0,500), logical (20,520)
    ''' is window (20,20) before the base conversion.
    ''' </summary>
    Public Overloads Function PointToScreen(p As Point) As Point
        Return MyBase.PointToScreen(New Point(p.X - _viewOffset.X, p.Y - _viewOffset.Y))
    End Function

    ''' <summary>
    ''' The inverse of PointToScreen: converts to window coordinates with the base method, then adds
    ''' _viewOffset back.
    ''' </summary>
    Public Overloads Function PointToClient(p As Point) As Point

        Dim vp = MyBase.PointToClient(p)
        Return New Point(vp.X + _viewOffset.X, vp.Y + _viewOffset.Y)
    End Function

    Public Overloads Function RectangleToScreen(r As Rectangle) As Rectangle
        Return MyBase.RectangleToScreen(New Rectangle(r.X - _viewOffset.X, r.Y - _viewOffset.Y, r.Width, r.Height))
    End Function

    ''' <summary>
    ''' Shifts a logical rectangle into real window coordinates before invalidating, matching the
    ''' translation OnPaint applies.
    ''' </summary>
    Public Overloads Sub Invalidate(rc As Rectangle)
        MyBase.Invalidate(New Rectangle(rc.X - _viewOffset.X, rc.Y - _viewOffset.Y, rc.Width, rc.Height))
    End Sub

    ''' <summary>
    ''' Resizes the real window to the page's overlap with the parent's client area. _placingWindow
    ''' stops re-entry, because SetBounds raises OnLocationChanged, which calls back here.
    ''' </summary>
    Public Sub UpdateWindowPlacement(Optional force As Boolean = False)
        If _placingWindow Then Return
        Dim par As Control = Me.Parent
        If par Is Nothing Then Return

        ' Location already includes the scroll, so docBounds is in the parent's client
        ' coordinates.
        Dim docBounds As New Rectangle(Location, _logicalSize)
        Dim parentClient = par.ClientRectangle

        ' A non-forced call does nothing if three things hold: the offset is unchanged, the window
        ' already covers the visible part inflated by WINDOW_MIN_MARGIN (or nothing is visible),
        ' and the window sits within PARK_LIMIT.
        If Not force Then
            Dim clip = parentClient
            clip.Inflate(WINDOW_MIN_MARGIN, WINDOW_MIN_MARGIN)
            clip = Rectangle.Intersect(clip, docBounds)
            Dim wi = MyBase.Bounds
            Dim vo = New Point(wi.X - docBounds.X, wi.Y - docBounds.Y)
            If vo = _viewOffset AndAlso
               (clip.Width <= 0 OrElse clip.Height <= 0 OrElse wi.Contains(clip)) AndAlso
               Math.Abs(wi.Top) <= PARK_LIMIT AndAlso Math.Abs(wi.Left) <= PARK_LIMIT Then
                Return
            End If
        End If

        ' The target window is the page clipped to the client area inflated by WINDOW_MARGIN, so a
        ' strip just outside the view is already painted.
        Dim marginClip = parentClient
        marginClip.Inflate(WINDOW_MARGIN, WINDOW_MARGIN)
        Dim clipRect = Rectangle.Intersect(docBounds, marginClip)
        ' If the page lies wholly outside that area, a 1x1 window is parked on the page pixel
        ' nearest the client area. Both coordinates are clamped to plus or minus PARK_LIMIT. A
        ' page whose top is far below the view parks at its top row, pulled in to PARK_LIMIT.
        If clipRect.Width <= 0 OrElse clipRect.Height <= 0 Then
            ' Clamps the client's left edge into [docBounds.Left, docBounds.Right - 1], so the
            ' column is always inside the page.
            Dim cx = Math.Max(docBounds.Left, Math.Min(parentClient.Left, docBounds.Right - 1))
            Dim cy As Integer
            If docBounds.Top >= parentClient.Bottom Then
                cy = docBounds.Top
            ElseIf docBounds.Bottom <= parentClient.Top Then
                cy = docBounds.Bottom - 1
            Else
                cy = Math.Max(docBounds.Top, Math.Min(parentClient.Top, docBounds.Bottom - 1))
            End If
            cx = Math.Max(-PARK_LIMIT, Math.Min(PARK_LIMIT, cx))
            cy = Math.Max(-PARK_LIMIT, Math.Min(PARK_LIMIT, cy))
            clipRect = New Rectangle(cx, cy, 1, 1)
        End If

        ' The offset is how far into the page the window starts. A page top at -1200 with a window
        ' top at -50 gives a Y offset of 1150.
        Dim newViewOffset = New Point(clipRect.X - docBounds.X, clipRect.Y - docBounds.Y)
        ' A changed offset means existing window pixels now show different page content. That
        ' needs a full repaint and a repositioned form editor, done after SetBounds.
        Dim offsetChanged = newViewOffset <> _viewOffset
        _viewOffset = newViewOffset

        _placingWindow = True
        Try
            ' SetBounds runs only when the bounds really differ, inside the re-entry guard.
            If MyBase.Bounds <> clipRect Then
                MyBase.SetBounds(clipRect.X, clipRect.Y, clipRect.Width, clipRect.Height)
            End If
        Finally
            _placingWindow = False
        End Try

        If offsetChanged Then
            Invalidate()
            PositionFormEditor()
        End If
    End Sub

    ''' <summary>
    ''' Outside moves, such as the parent shifting children while scrolling, trigger a non-forced
    ''' re-placement. Moves made by UpdateWindowPlacement itself are ignored.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        MyBase.OnLocationChanged(e)
        If _placingWindow Then Return
        UpdateWindowPlacement()
    End Sub

    ''' <summary>
    ''' A new parent brings a new client area and scroll position, so placement is forced.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        UpdateWindowPlacement(force:=True)
    End Sub

    ''' <summary>
    ''' At 144 DPI the ratio is 1.5, so the size is 10*1.5. It is capped at
    ''' 8*zoom and floored at 6, and at zoom 0.5 the floor of 6 wins.
    ''' </summary>
    Private Function GetHandleVisualSize() As Single
        Dim devicePixelRatio As Single = DeviceDpi / 96.0F
        ' Below 96 DPI the ratio is held at 1, so the base size never drops under 10.
        Dim handleSize = 10.0F * Math.Max(1.0F, devicePixelRatio)
        Return Math.Max(6.0F, Math.Min(handleSize, 8.0F * Math.Max(0.1F, _zoomFactor)))
    End Function

    Private Function GetHandleHitSize() As Single
        ' The hit area is 8 px larger than the visual handle but never under 17 px. A visual size
        ' of 15 gives 23, and 6 gives 17.
        Return Math.Max(17.0F, GetHandleVisualSize() + 8.0F)
    End Function

    ''' <summary>
    ''' Takes the ToString name of a drag-handle value. Any name not listed, such as a None member,
    ''' yields Nothing.
    ''' </summary>
    Private Shared Function GetResizeCursor(handleName As String) As Cursor
        Select Case handleName
            Case "TopLeft", "BottomRight"
                Return Cursors.SizeNWSE
            Case "TopRight", "BottomLeft"
                Return Cursors.SizeNESW
            Case "TopCenter", "BottomCenter"
                Return Cursors.SizeNS
            Case "MiddleLeft", "MiddleRight"
                Return Cursors.SizeWE
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Checks the selected text, then rectangle, then image. The first with a resize handle under
    ''' the point decides the cursor, and Nothing means none matched.
    ''' </summary>
    Private Function GetObjectHandleHoverCursor(screenPoint As Point) As Cursor
        Dim text = GetSelectedText()
        If text IsNot Nothing Then
            Dim textCursor = GetResizeCursor(GetTextDragHandle(text, screenPoint).ToString())
            If textCursor IsNot Nothing Then Return textCursor
        End If

        Dim rect = GetSelectedRectangle()
        If rect IsNot Nothing Then
            Dim rectCursor = GetResizeCursor(GetRectangleDragHandle(rect, screenPoint).ToString())
            If rectCursor IsNot Nothing Then Return rectCursor
        End If

        Dim img = GetSelectedImage()
        If img IsNot Nothing Then
            Dim imgCursor = GetResizeCursor(GetImageDragHandle(img, screenPoint).ToString())
            If imgCursor IsNot Nothing Then Return imgCursor
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Handles are squares centred on the four zoomed note corners, at least 6 px. Note X and Y are
    ''' used as top-down view coordinates with no page-height flip. On tiny notes the handles can
    ''' overlap, and the check order makes TopLeft win.
    ''' </summary>
    Private Function GetNoteResizeHandle(note As NoteObject, screenPoint As Point) As NoteResizeHandle
        If note Is Nothing Then Return NoteResizeHandle.None

        Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
        Dim x = note.X * zoomFactor
        Dim y = note.Y * zoomFactor
        Dim w = note.Width * zoomFactor
        Dim h = note.Height * zoomFactor
        Dim handleSize As Single = Math.Max(6.0F, NOTE_RESIZE_HANDLE_SIZE * zoomFactor)
        Dim halfHandle = handleSize / 2
        Dim topLeft As RectangleF = New RectangleF(x - halfHandle, y - halfHandle, handleSize, handleSize)
        Dim topRight As RectangleF = New RectangleF(x + w - halfHandle, y - halfHandle, handleSize, handleSize)
        Dim bottomLeft As RectangleF = New RectangleF(x - halfHandle, y + h - halfHandle, handleSize, handleSize)
        Dim bottomRight As RectangleF = New RectangleF(x + w - halfHandle, y + h - halfHandle, handleSize, handleSize)

        If topLeft.Contains(screenPoint.X, screenPoint.Y) Then Return NoteResizeHandle.TopLeft
        If topRight.Contains(screenPoint.X, screenPoint.Y) Then Return NoteResizeHandle.TopRight
        If bottomLeft.Contains(screenPoint.X, screenPoint.Y) Then Return NoteResizeHandle.BottomLeft
        If bottomRight.Contains(screenPoint.X, screenPoint.Y) Then Return NoteResizeHandle.BottomRight
        Return NoteResizeHandle.None
    End Function

    ''' <summary>
    ''' Matches _selectedNoteId against the page objects by a linear scan. It returns Nothing if
    ''' there is no selection, no page, or the id is no longer present.
    ''' </summary>
    Private Function GetSelectedNote() As NoteObject
        If Not _selectedNoteId.HasValue OrElse _editorPage Is Nothing Then Return Nothing
        For Each obj In _editorPage.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _selectedNoteId.Value Then
                Return note
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same corner geometry as GetNoteResizeHandle, so drawn handles match their hit
    ''' areas; change both together.
    ''' </summary>
    Private Sub DrawNoteResizeHandles(g As Graphics)
        Dim selectedNote = GetSelectedNote()
        If selectedNote Is Nothing Then Return

        Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
        Dim x = selectedNote.X * zoomFactor
        Dim y = selectedNote.Y * zoomFactor
        Dim w = selectedNote.Width * zoomFactor
        Dim h = selectedNote.Height * zoomFactor
        Dim handleSize As Single = Math.Max(6.0F, NOTE_RESIZE_HANDLE_SIZE * zoomFactor)
        Dim halfHandle = handleSize / 2

        Dim [handles] As RectangleF() = New RectangleF() {
            New RectangleF(x - halfHandle, y - halfHandle, handleSize, handleSize),
            New RectangleF(x + w - halfHandle, y - halfHandle, handleSize, handleSize),
            New RectangleF(x - halfHandle, y + h - halfHandle, handleSize, handleSize),
            New RectangleF(x + w - halfHandle, y + h - halfHandle, handleSize, handleSize)
        }

        Using fill As New SolidBrush(Color.White), border As New Pen(Color.DodgerBlue, 1.5F)
            For Each handle As RectangleF In [handles]
                g.FillRectangle(fill, handle)
                g.DrawRectangle(border, handle.X, handle.Y, handle.Width, handle.Height)
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Resolves note.ArrowId by scanning the page objects. It returns Nothing when the note has no
    ''' arrow id or the arrow is gone.
    ''' </summary>
    Private Function FindArrowForNote(note As NoteObject) As ArrowObject
        If note Is Nothing OrElse _editorPage Is Nothing Then Return Nothing
        If Not note.ArrowId.HasValue Then Return Nothing

        For Each obj In _editorPage.Objects
            Dim arrow = TryCast(obj, ArrowObject)
            If arrow IsNot Nothing AndAlso arrow.Id = note.ArrowId.Value Then
                Return arrow
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only the endpoint of the selected note's own arrow can be hit. Every other point or arrow
    ''' returns Nothing.
    ''' </summary>
    Private Function FindArrowTargetAtPoint(screenPoint As Point) As ArrowObject
        If _editorPage Is Nothing Then
            Return Nothing
        End If

        If Not _selectedNoteId.HasValue Then
            Return Nothing
        End If

        Dim selectedNote As NoteObject = Nothing
        For Each obj In _editorPage.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _selectedNoteId.Value Then
                selectedNote = note
                Exit For
            End If
        Next

        If selectedNote Is Nothing Then
            Return Nothing
        End If

        Dim arrow = FindArrowForNote(selectedNote)
        If arrow Is Nothing Then
            Return Nothing
        End If

        Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
        Dim targetX = arrow.EndX * zoomFactor
        ' Arrow coordinates are PDF space with Y pointing up, so Y is flipped. With page height
        ' 792, EndY 700 and zoom 1, the target is at screen Y 92.
        Dim targetY = (_pageSizePdf.Height - arrow.EndY) * zoomFactor
        Dim dx As Double = screenPoint.X - targetX
        Dim dy As Double = screenPoint.Y - targetY
        Dim distance = Math.Sqrt(dx * dx + dy * dy)
        ' The radius grows with zoom above 1 but never shrinks below its base at lower zoom, and
        ' it is at least 8 px.
        Dim hitRadius = Math.Max(8.0F, ARROW_TARGET_HIT_RADIUS * Math.Max(1.0F, zoomFactor))
        Return If(distance <= hitRadius, arrow, Nothing)
    End Function

    ''' <summary>
    ''' Marks the same point FindArrowTargetAtPoint tests. The marker diameter, max(8, 8*zoom), is
    ''' set apart from the hit radius.
    ''' </summary>
    Private Sub DrawSelectedArrowTarget(g As Graphics)
        If Not _selectedNoteId.HasValue OrElse _editorPage Is Nothing Then Return

        Dim selectedNote As NoteObject = Nothing
        For Each obj In _editorPage.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _selectedNoteId.Value Then
                selectedNote = note
                Exit For
            End If
        Next

        If selectedNote Is Nothing Then Return

        Dim arrow = FindArrowForNote(selectedNote)
        If arrow Is Nothing Then Return

        Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
        Dim targetX = arrow.EndX * zoomFactor
        Dim targetY = (_pageSizePdf.Height - arrow.EndY) * zoomFactor
        Dim handleSize As Single = Math.Max(8.0F, 8.0F * zoomFactor)
        Dim targetRect = New RectangleF(targetX - handleSize / 2, targetY - handleSize / 2, handleSize, handleSize)
        Using fill As New SolidBrush(Color.White)
            g.FillEllipse(fill, targetRect)
        End Using

        Using targetPen As New Pen(Color.DodgerBlue, 2.0F)
            g.DrawEllipse(targetPen, targetRect)
        End Using
    End Sub

    Private Function FindNoteAtPoint(screenPoint As Point) As NoteObject
        If _editorPage Is Nothing Then Return Nothing
        Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
        ' Scans from the end of the list, so later objects take precedence where notes overlap.
        ' Hidden notes are skipped.
        For i = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim note = TryCast(_editorPage.Objects(i), NoteObject)
            If note Is Nothing OrElse Not note.IsVisible Then Continue For
            Dim rect As New RectangleF(note.X * zoomFactor, note.Y * zoomFactor, note.Width * zoomFactor, note.Height * zoomFactor)
            If rect.Contains(screenPoint.X, screenPoint.Y) Then
                Return note
            End If
        Next

        Return Nothing
    End Function

    ' Returns the topmost visible TextObject whose screen rectangle contains screenPoint,
    ' or Nothing if no such object exists.
    Private Function FindTextAtPoint(screenPoint As Point) As TextObject
        If _editorPage Is Nothing Then Return Nothing
        Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
        ' Uses the same back-to-front scan as FindNoteAtPoint, with hidden text skipped.
        For i = _editorPage.Objects.Count - 1 To 0 Step -1
            Dim txt = TryCast(_editorPage.Objects(i), TextObject)
            If txt Is Nothing OrElse Not txt.IsVisible Then Continue For
            Dim rect As New RectangleF(txt.X * zoomFactor, txt.Y * zoomFactor, txt.Width * zoomFactor, txt.Height * zoomFactor)
            If rect.Contains(screenPoint.X, screenPoint.Y) Then
                Return txt
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Mouse events arrive in real window coordinates; adding _viewOffset gives logical page
    ''' coordinates. The original instance is returned when there is no offset.
    ''' </summary>
    Private Function FixMouseCoordinates(e As MouseEventArgs) As MouseEventArgs
        If _viewOffset.IsEmpty Then Return e
        Return New MouseEventArgs(e.Button, e.Clicks, e.X + _viewOffset.X, e.Y + _viewOffset.Y, e.Delta)
    End Function

    ''' <summary>
    ''' Sets the logical size to page points times zoom, rounded up and at least 1. A 612x792 page
    ''' at zoom 1.3 gives 796x1030. Nothing changes while the page size is unknown.
    ''' </summary>
    Private Sub UpdateControlSize()
        If _pageSizePdf.Width <= 0 OrElse _pageSizePdf.Height <= 0 Then Return
        Dim newW = Math.Max(1, CInt(Math.Ceiling(_pageSizePdf.Width * _zoomFactor)))
        Dim newH = Math.Max(1, CInt(Math.Ceiling(_pageSizePdf.Height * _zoomFactor)))
        Me.Size = New Size(newW, newH)
    End Sub

    ''' <summary>
    ''' Aborts every drag, resize and drawing gesture, clears note, line and free-arrow selection,
    ''' releases capture and resets the cursor. Unlike ClearSelection, it leaves the rectangle and
    ''' text selection ids and the other Clear*Selection helpers alone.
    ''' </summary>
    Public Sub CancelCurrentInteraction()
        CancelInkInteraction()
        CancelDimensionCreation()
        CancelMeasureCreation()
        _draggingArrow = Nothing
        _isDraggingArrowTarget = False
        _activeResizeHandle = NoteResizeHandle.None
        _resizingNote = Nothing
        _draggingNote = Nothing
        _isDraggingNote = False
        _draggingLine = Nothing
        _activeLineDragHandle = LineDragHandle.None
        _isDraggingWholeLine = False
        _isDrawingLine = False
        _isDraggingWholeFreeArrow = False
        _draggingFreeArrow = Nothing
        _activeFreeArrowDragHandle = FreeArrowDragHandle.None

        _selectedNoteId = Nothing
        _selectedLineId = Nothing
        _selectedFreeArrowId = Nothing
        _draggingFreeArrow = Nothing
        ' Clear rectangle tool state
        _movingRectangle = Nothing
        _resizingRectangle = Nothing
        _activeRectangleDragHandle = RectangleDragHandle.None
        _isDrawingRectangle = False
        ' Release any mouse capture
        Capture = False

        _activeFreeArrowDragHandle = FreeArrowDragHandle.None
        _isDrawingFreeArrow = False
        Capture = False
        Cursor = Cursors.Default
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' Background is painted through the offscreen buffer in OnPaint instead.
    End Sub

    ''' <summary>
    ''' The clip is intersected with the real window (MyBase.ClientRectangle), not the logical page.
    ''' sourceRect is the same region in logical coordinates, so with offset (0,500), window rows
    ''' 0-99 become page rows 500-599.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Paint through an offscreen buffer.
        Dim firstRect As Rectangle = Rectangle.Intersect(e.ClipRectangle, MyBase.ClientRectangle)
        If firstRect.Width > 0 AndAlso firstRect.Height > 0 Then
            Dim sourceRect As New Rectangle(firstRect.X + _viewOffset.X, firstRect.Y + _viewOffset.Y,
                                            firstRect.Width, firstRect.Height)
            Using bg As BufferedGraphics = BufferedGraphicsManager.Current.Allocate(e.Graphics, firstRect)
                ' Draw content in physical coordinates onto offscreen buffer.
                ' Shift by _viewOffset so content at logical (0,0) lands at physical (0,0).
                bg.Graphics.TranslateTransform(-_viewOffset.X, -_viewOffset.Y)
                ' After the translation, the clip is in logical coordinates, so drawing outside
                ' the dirty region is discarded.
                bg.Graphics.SetClip(sourceRect)
                ' PaintPage gets a logical ClipRectangle, so its bitmap copy and tile intersection
                ' work directly in page space.
                Using tmp As New System.Windows.Forms.PaintEventArgs(bg.Graphics, sourceRect)
                    PaintPage(tmp)
                End Using
                ' The finished buffer goes to the screen in one copy.
                bg.Render(e.Graphics)
            End Using
        End If
    End Sub

    Private Sub PaintPage(e As PaintEventArgs)
        ' Raises the Paint event with the translated buffer graphics, so handlers draw in logical
        ' coordinates under all later layers.
        MyBase.OnPaint(e)
        Dim finalRect As Rectangle

        ' Draw page image with interpolation to work well at high resolutions
        e.Graphics.Clear(Color.White)
        If _pageImage IsNot Nothing Then
            Dim destRect As Rectangle = e.ClipRectangle

            ' When the page bitmap matches the logical size, the clip serves as both source and
            ' destination for a 1:1 copy.
            If _pageImage.Width = Me.Width AndAlso _pageImage.Height = Me.Height Then
                e.Graphics.DrawImage(_pageImage, destRect, destRect, GraphicsUnit.Pixel)
            Else
                ' Otherwise the clip is scaled into bitmap pixels. A 1224-px-wide bitmap on a
                ' 612-wide page gives scaleX 2, so destination X 100 reads from source X 200.
                Dim scaleX As Single = CSng(_pageImage.Width) / Math.Max(1, Me.Width)
                Dim scaleY As Single = CSng(_pageImage.Height) / Math.Max(1, Me.Height)
                Dim srcRect As New RectangleF(
                    destRect.X * scaleX, destRect.Y * scaleY,
                    destRect.Width * scaleX, destRect.Height * scaleY)

                Dim prevInterp = e.Graphics.InterpolationMode
                e.Graphics.InterpolationMode = Drawing.Drawing2D.InterpolationMode.Bilinear
                e.Graphics.DrawImage(_pageImage, New RectangleF(destRect.X, destRect.Y,
                   destRect.Width, destRect.Height), srcRect, GraphicsUnit.Pixel)
                e.Graphics.InterpolationMode = prevInterp
            End If

        Else
            e.Graphics.Clear(Color.White)
            Using b As New SolidBrush(Color.Gray)
                ' Until a page bitmap exists, a gray one-based page label is shown on white.
                Dim label As String = Localization.Tr("Page ") + (_pageIndex + 1).ToString()
                e.Graphics.DrawString(label, Me.Font, b, 15, 15)
            End Using
        End If

        ' Draw detail tiles (stale tiles from previous zoom stay visible until
        ' replacement tiles for the current zoom arrive — avoids background gaps)
        DrawTileSet(e.Graphics, e.ClipRectangle, _staleTiles, _staleTileZoom)
        ' Current-zoom tiles go after the stale ones, so they cover them wherever both exist.
        DrawTileSet(e.Graphics, e.ClipRectangle, _tiles, _tileZoom)

        ' Editor objects come first, then the selected-image decoration, arrow target and note
        ' handles on top of them.
        DrawEditorObjects(e.Graphics)
        DrawSelectedImage(e.Graphics)
        DrawSelectedArrowTarget(e.Graphics)
        DrawNoteResizeHandles(e.Graphics)

        ' Draw page border
        finalRect = New Rectangle(0, 0, Math.Max(1, ClientSize.Width - 1), Math.Max(1, ClientSize.Height - 1))
        Using p As New Pen(Color.Gray, 1)
            e.Graphics.DrawRectangle(p, finalRect)
        End Using

        ' Draw selection border if selected
        If _isSelected Then
            ' Inset by one pixel so the 2-px selection frame sits inside the gray border.
            Dim selRect As New Rectangle(1, 1, Math.Max(1, ClientSize.Width - 3), Math.Max(1, ClientSize.Height - 3))
            Using p As New Pen(Color.DodgerBlue, 2)
                e.Graphics.DrawRectangle(p, selRect)
            End Using
        End If

        If _lineMode AndAlso _isDrawingLine Then
            Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
            ' The line preview stores PDF points with Y up, so both ends are flipped against the
            ' page height.
            Dim startPoint = New PointF(_lineStartPdf.X * zoomFactor, (_pageSizePdf.Height - _lineStartPdf.Y) * zoomFactor)
            Dim currentPoint = New PointF(_lineCurrentPdf.X * zoomFactor, (_pageSizePdf.Height - _lineCurrentPdf.Y) * zoomFactor)
            Using previewPen As New Pen(Color.DodgerBlue, 1.5F)
                e.Graphics.DrawLine(previewPen, startPoint, currentPoint)
            End Using
        End If

        ' Draw free arrow in-progress preview
        If _freeArrowMode AndAlso _isDrawingFreeArrow Then
            DrawFreeArrowPreview(e.Graphics, _freeArrowStartPdf, _freeArrowCurrentPdf)
        End If

        ' Draw text markups
        DrawTextMarkups(e.Graphics)

        ' Draw ink objects (freehand drawings)
        DrawInkObjects(e.Graphics)

        ' Draw form fields
        DrawFormFields(e.Graphics)

        ' Draw dimension lines
        DrawDimensions(e.Graphics)

        ' Draw measure objects
        DrawMeasures(e.Graphics)

        ' Draw stamp images
        DrawStamps(e.Graphics)

        ' Draw sticky notes
        DrawStickyNotes(e.Graphics)

        ' Draw comment flash
        DrawCommentFlash(e.Graphics)

        ' Draw search highlights
        DrawSearchHighlights(e.Graphics)

        ' Draw redaction marks (before the text selection)
        DrawRedactionMarks(e.Graphics)

        ' Draw the current text selection overlay
        DrawTextSelection(e.Graphics)

        ' Draw in-progress rectangle
        If _rectangleMode AndAlso _isDrawingRectangle Then
            Dim zoomFactor As Single = Math.Max(0.1F, _zoomFactor)
            ' The drag is normalised, so any direction gives a positive box. With start (100,200),
            ' current (50,300), page height 792 and zoom 1, the box is X 50, Y 492, W 50, H 100,
            ' since the top edge is the larger PDF Y.
            Dim rxStart = Math.Min(_rectangleStartPdf.X, _rectangleCurrentPdf.X)
            Dim ryStart = Math.Min(_rectangleStartPdf.Y, _rectangleCurrentPdf.Y)
            Dim rwPdf = Math.Abs(_rectangleCurrentPdf.X - _rectangleStartPdf.X)
            Dim rhPdf = Math.Abs(_rectangleCurrentPdf.Y - _rectangleStartPdf.Y)
            Dim screenX = rxStart * zoomFactor
            Dim screenY = (_pageSizePdf.Height - ryStart - rhPdf) * zoomFactor
            Dim screenW = rwPdf * zoomFactor
            Dim screenH = rhPdf * zoomFactor
            Using pen As New Pen(Color.Black, 2)
                pen.DashStyle = DashStyle.Dash
                If DrawShapesAsEllipse Then
                    e.Graphics.DrawEllipse(pen, screenX, screenY, screenW, screenH)
                Else
                    e.Graphics.DrawRectangle(pen, screenX, screenY, screenW, screenH)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Clears every selection id and delegates to each tool's selection helper, then repaints. Any
    ''' drag in progress is left running; CancelCurrentInteraction handles those.
    ''' </summary>
    Public Sub ClearSelection()
        _selectedNoteId = Nothing
        _selectedLineId = Nothing
        _selectedFreeArrowId = Nothing
        _selectedRectangleId = Nothing
        _selectedTextId = Nothing
        ClearInkSelection()
        ClearStickySelection()
        ClearMarkupSelection()
        ClearStampSelection()
        ClearDimensionSelection()
        ClearMeasureSelection()
        Invalidate()
    End Sub


End Class
