' Provides a page-view control that combines the shared and per-instance state for the page's
' annotation and measuring tools with a few working pieces. A timer-driven highlight blinks a
' rectangle given in PDF points. A DPI property falls back to the screen's DPI where the base
' control lacks one. A set of static members tracks the single selected dimension across all
' views. Most fields are drag, resize and draw state, and most of them pair an object being edited
' with the mouse position and geometry recorded when the gesture began. The search, snap and tile
' fields hold display state, including tiles at the current and previous zoom.
Imports System.Runtime.InteropServices
Imports PDFiumCore
Partial Public Class PdfPageView
    Inherits Control

#Region "コメント点滅"

    ''' <summary>
    ''' The flash target in PDF points. RectangleF.Empty means no flash is active, and
    ''' DrawCommentFlash returns at once in that case.
    ''' </summary>
    Private _commentFlashRect As RectangleF
    ''' <summary>
    ''' Created on first use and then reused for every later flash, so only one timer and one Tick
    ''' handler exist per view.
    ''' </summary>
    Private _commentFlashTimer As Timer
    ''' <summary>
    ''' Counts timer ticks since the last FlashCommentRect call. Even counts draw the frame and odd
    ''' counts hide it.
    ''' </summary>
    Private _commentFlashTicks As Integer

    ''' <summary>
    ''' 指定された矩形（PDF pt単位）を 点滅ハイライトする。
    ''' </summary>
    Public Sub FlashCommentRect(rect As RectangleF)
        ' Resetting the count to 0 means a new call restarts the sequence in its visible phase,
        ' even if an earlier flash is still running; the earlier rectangle is simply replaced.
        _commentFlashRect = rect
        _commentFlashTicks = 0
        ' The handler is attached only when the timer is created, so repeated calls never stack
        ' duplicate Tick handlers.
        If _commentFlashTimer Is Nothing Then
            _commentFlashTimer = New Timer With {.Interval = 250}
            AddHandler _commentFlashTimer.Tick, AddressOf OnCommentFlashTick
        End If
        ' Stopping before starting restarts the interval, so the first toggle always comes a full
        ' 250 ms after this call rather than partway through an old interval.
        _commentFlashTimer.Stop()
        _commentFlashTimer.Start()
        ' The count is 0 here, so this repaint shows the frame at once without waiting for the
        ' first tick.
        Invalidate()
    End Sub

    ''' <summary>
    ''' The visible states run as follows: count 0 shows (from the call), 1 hides, 2 shows, 3 hides,
    ''' 4 shows, 5 hides, and 6 stops the timer and clears the rectangle. That gives about 1.5 s in
    ''' total at 250 ms per tick.
    ''' </summary>
    Private Sub OnCommentFlashTick(sender As Object, e As EventArgs)
        ' Six ticks give three visible blinks; then the highlight is removed.
        _commentFlashTicks += 1
        If _commentFlashTicks >= 6 Then
            _commentFlashTimer.Stop()
            ' Clearing to Empty is what ends drawing, because DrawCommentFlash tests IsEmpty
            ' before it tests the tick parity.
            _commentFlashRect = RectangleF.Empty
        End If
        ' The repaint also runs on the final tick, so the frame is erased once the rectangle has
        ' been cleared.
        Invalidate()
    End Sub

    ''' <summary>
    ''' Converts the PDF-point rectangle to pixels by scaling with the zoom factor only. No
    ''' translation is applied, so the result lands wherever the Graphics origin is.
    ''' </summary>
    Private Sub DrawCommentFlash(g As Graphics)
        If _commentFlashRect.IsEmpty Then Return
        ' 点滅: 偶数ティックのみ描画
        If (_commentFlashTicks Mod 2) = 1 Then Return
        ' The zoom is floored at 0.1, so a zero or negative zoom factor still yields a small
        ' positive scale instead of collapsing or mirroring the frame.
        Dim z = Math.Max(0.1F, _zoomFactor)
        ' The frame is padded 4 px on each side and is never narrower or shorter than 8 px. For
        ' example, a rectangle at 100,200 sized 50×10 at zoom 1.5 becomes a frame at 146,296 sized
        ' 83×23. A zero-size rectangle becomes 8×8.
        Dim r = New RectangleF(_commentFlashRect.X * z - 4, _commentFlashRect.Y * z - 4,
                               Math.Max(8, _commentFlashRect.Width * z + 8),
                               Math.Max(8, _commentFlashRect.Height * z + 8))
        ' The caller's smoothing mode is saved and then restored, so drawing done after this
        ' method is not switched to anti-aliasing.
        Dim smOld = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The pen is a 3 px orange line at alpha 230, and the Using block disposes it after each
        ' paint.
        Using pen = New Pen(Color.FromArgb(230, 255, 140, 0), 3.0F)
            g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
        End Using
        g.SmoothingMode = smOld
    End Sub

#End Region

    ' Control.DeviceDpi is missing from Mono's Windows Forms (MissingMethodException), so every
    ' DeviceDpi in the page view reads this one: the control's own where it exists, else the screen's.
    Private Shared _screenDpi As Integer

    ''' <summary>
    ''' When the base property exists, it is read on every call and nothing is cached. After the
    ''' first MissingMethodException, the screen DPI is stored in a Shared field, so every view
    ''' afterwards skips the base call and returns that cached value.
    ''' </summary>
    Private Overloads ReadOnly Property DeviceDpi As Integer
        Get
            If _screenDpi = 0 Then
                Try
                    Return ControlDeviceDpi()
                Catch ex As MissingMethodException
                    ' A Graphics created from a zero window handle measures the screen, so its
                    ' DpiX serves as the DPI for all views.
                    Using g = Graphics.FromHwnd(IntPtr.Zero)
                        _screenDpi = CInt(g.DpiX)
                    End Using
                End Try
            End If
            Return _screenDpi
        End Get
    End Property

    ''' <summary>
    ''' Keeping the MyBase.DeviceDpi reference in its own non-inlined method means a missing member
    ''' fails when this method is compiled and called. That failure happens inside the Try in
    ''' DeviceDpi, not when the getter itself is compiled.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function ControlDeviceDpi() As Integer
        Return MyBase.DeviceDpi
    End Function

    ' ──────────────────────────────────────────────
    '  Dimension（寸法）ツール関連
    ' ──────────────────────────────────────────────
    Public Shared Property DimensionMode As Boolean = False
    Public Shared Property DimensionDefaults As Func(Of DimensionObject) = Nothing
    ''' <summary>true=寸法線上ドラッグ;false=出引線上</summary>
    Public Shared Property DimensionLinear As Boolean = True
    ''' <summary>
    ''' These delegates are Shared, so a single handler serves every page view. Each one defaults to
    ''' Nothing, which means no callback is set.
    ''' </summary>
    Public Shared Property DimensionCreated As Action(Of Integer, PointF, PointF, Single, String) = Nothing

    Public Shared Property DimensionSelected As Action(Of DimensionObject) = Nothing
    Public Shared Property DimensionEditRequested As Action(Of DimensionObject) = Nothing
    Public Shared Property DimensionDeleteRequested As Action(Of DimensionObject) = Nothing
    Public Shared Property DimensionOpenCommentRequested As Action(Of DimensionObject) = Nothing
    Public Shared Property DimensionChanged As Action(Of DimensionObject, DimensionObject) = Nothing
    Public Shared Property DimensionMenuClosed As Action(Of DimensionObject) = Nothing
    ''' <summary>
    ''' The selected dimension is tracked once for the whole application. Its id and the view that
    ''' holds it are kept together, so that view can be repainted when the selection is cleared from
    ''' anywhere.
    ''' </summary>
    Private Shared _selectedDimensionId As Guid = Guid.Empty
    Private Shared _selectedDimensionView As PdfPageView = Nothing
    ''' <summary>
    ''' A nonzero value means a dimension is partway through creation. CancelDimensionCreation sets
    ''' it back to 0.
    ''' </summary>
    Private _dimStage As Integer
    ''' <summary>
    ''' The values DimensionChainMode may hold. Its default is the empty string.
    ''' </summary>
    Public Const DimensionChainContinue As String = "Chain"
    Public Const DimensionChainBaseline As String = "Baseline"
    Public Shared Property DimensionChainMode As String = ""
    ' 寸法連鎖中の前位置情報
    Private _chainOrigin, _chainLinePoint, _chainOutward As PointF
    Private _chainOrientation As String
    Private _dimP1 As PointF
    Private _dimP2 As PointF
    Private _dimMouse As PointF
    Private _draggingDimension As DimensionObject
    Private _dimensionDragMode As DimensionDragMode
    Private _dimensionDragStartMouse As PointF
    Private _dimensionDragBefore As DimensionObject
    Private _dimensionDragMoved As Boolean
    Private _dimensionHover As Boolean
    Public Shared ReadOnly Property SelectedDimensionId As Guid
        Get
            Return _selectedDimensionId
        End Get
    End Property

    ''' <summary>選択解除</summary>
    Public Shared Sub ClearDimensionSelectionGlobal()
        ' Returning early when nothing is selected avoids repainting a view needlessly.
        If _selectedDimensionId = Guid.Empty Then Return
        _selectedDimensionId = Guid.Empty
        ' Both Shared fields are cleared before Invalidate, so the repaint already sees no
        ' selection.
        Dim view = _selectedDimensionView
        _selectedDimensionView = Nothing
        ' The Shared reference can outlive its control, so a disposed view is not invalidated.
        If view IsNot Nothing AndAlso Not view.IsDisposed Then
            view.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection only when this view owns it. A selection held by another view is left
    ''' alone.
    ''' </summary>
    Private Sub ClearDimensionSelection()
        If _selectedDimensionView Is Me Then
            ClearDimensionSelectionGlobal()
        End If
    End Sub

    Public Sub CancelDimensionCreation()
        ' The snap marker is cleared on every call. A repaint happens only if a creation was
        ' actually in progress.
        ClearSnapMarker()
        If _dimStage <> 0 Then
            _dimStage = 0
            Invalidate()
        End If
    End Sub

    ' ──────────────────────────────────────────────
    '  AcroForm ウィジェット（フォームフィールド）関連
    ' ──────────────────────────────────────────────

    ' 現在インライン編集中のページビュー（1 アプリに 1 つ）
    Private Shared _activeFormEditorView As PdfPageView = Nothing
    Private _formEditor As TextBox
    Private _formEditorWidget As PdfFormWidget
    Private _formHover As Boolean

#Region "自由線描画"

    Public Event InkDrawCompleted As InkDrawCompletedEventHandler
    Public Event InkSelected As InkSelectedEventHandler
    Public Event InkMoved As InkMovedEventHandler

    Private _inkMode As Boolean
    Private _isDrawingInk As Boolean
    ''' <summary>
    ''' The reference is ReadOnly, so the list itself is never replaced; only its contents change.
    ''' </summary>
    Private ReadOnly _inkPoints As New List(Of PointF)
    Private _selectedInkId As Guid?

    ' ── 自由線移動状態 ──
    Private _movingInk As InkObject
    Private _inkMoveStartPdf As PointF
    Private _inkMoveStartStrokes As List(Of List(Of PointF))
    Private _inkMoved As Boolean

    ' ── 自由線リサイズ状態 ──
    Private _resizingInk As InkObject
    Private _inkResizeHandle As RectangleDragHandle
    Private _inkResizeStartBounds As RectangleF
    Private _inkResizeStartPdf As PointF
    Private _inkResizeStartStrokes As List(Of List(Of PointF))

#End Region

#Region "文字マーク付け"

    ''' <summary>
    ''' Like dimensions, the selected markup is Shared as an id plus the view that owns it. The
    ''' measure, stamp and sticky-note selections below follow the same pattern.
    ''' </summary>
    Private Shared _selectedMarkupId As Guid = Guid.Empty
    Private Shared _selectedMarkupView As PdfPageView = Nothing

#End Region

#Region "計測機能"

    ''' <summary>
    ''' Mode names for measuring, held as strings.
    ''' </summary>
    Public Const MeasureModeCalibrate As String = "Calibrate"
    Public Const MeasureModeCircleDraw As String = "CircleDraw"

    Private Shared _selectedMeasureId As Guid = Guid.Empty
    Private Shared _selectedMeasureView As PdfPageView = Nothing
    Private ReadOnly _measurePoints As New List(Of PointF)
    Private _measureMouse As PointF
    Private _draggingMeasure As MeasureObject
    Private _measureDragVertex As Integer
    Private _measureDragStartMouse As PointF
    Private _measureDragBefore As MeasureObject
    Private _measureDragMoved As Boolean
    Private _measureHover As Boolean
    Private _angleLine1 As PointF()
    Private _angleClick1 As PointF
    Private _hoverLine As PointF()
    Private _hoverCircleValid As Boolean
    Private _hoverCircleCenter As PointF
    Private _hoverCircleRadius As Single

#End Region

#Region "黒塗り（Redaction）"

    ''' <summary>
    ''' Nullable, so it can represent the absence of a drag origin. The current point beside it is
    ''' not nullable.
    ''' </summary>
    Private _redactStart As PointF?                       ' ドラッグ起点
    Private _redactCurrent As PointF                      ' ドラッグ現在点

    ''' <summary>
    ''' Unlike the ink and measure point lists, these two lists are not ReadOnly, so the list
    ''' objects themselves can be reassigned.
    ''' </summary>
    Private _searchRects As New List(Of RectangleF)           ' 検索結果のマーク
    Private _searchCurrentRects As New List(Of RectangleF)    ' 現在注目中の検索結果

    Private _snapMarker As PointF
    Private _snapMarkerKind As SnapKind

#End Region

#Region "スタンプ 注釈"

    Private Shared _selectedStampId As Guid = Guid.Empty
    Private Shared _selectedStampView As PdfPageView = Nothing
    Private _draggingStamp As StampObject
    Private _stampDragMode As StampDragMode
    Private _stampDragStartMouse As Point
    Private _stampDragStartState As StampState
    Private _stampDragMoved As Boolean
    Private _stampHover As Boolean

#End Region

#Region "付箋 注釈"

    ''' <summary>
    ''' One ToolTip, one text pair and one font pair are shared by all views. Each view keeps only
    ''' its own _stickyTipId.
    ''' </summary>
    Private Shared _stickyTip As ToolTip = Nothing
    Private Shared _stickyTipTitle As String = ""
    Private Shared _stickyTipBody As String = ""
    Private Shared _stickyTipFont As Font = Nothing
    Private Shared _stickyTipTitleFont As Font = Nothing
    Private _stickyTipId As Guid
    Private Const STICKY_TIP_PADDING As Integer = 8
    Private Const STICKY_TIP_MAX_WIDTH As Integer = 320

    Private Shared _selectedStickyId As Guid = Guid.Empty
    Private Shared _selectedStickyView As PdfPageView = Nothing
    Private _draggingSticky As StickyNoteObject
    Private _stickyDragStartMouse As Point
    Private _stickyDragStartPos As PointF
    Private _stickyDragMoved As Boolean
    Private _stickyHover As Boolean

#End Region

#Region "文字選択（コピー用）"

    ''' <summary>選択範囲変更通知</summary>
    Public Event TextSelectionChanged As TextSelectionChangedEventHandler
    Private _visualChars As List(Of VisualChar)
    Private _textSelAnchor As Integer        ' 起点文字インデックス
    Private _textSelCaret As Integer         ' 終点文字インデックス
    Private _isSelectingText As Boolean      ' ドラッグ中フラグ
    Private _textSelRects As New List(Of RectangleF)  ' 選択範囲矩形（PDF座標）

#End Region

    Private _pageIndex As Integer
    ''' <summary>
    ''' Pixels per PDF point. DrawCommentFlash multiplies PDF coordinates by this value, floored at
    ''' 0.1.
    ''' </summary>
    Private _zoomFactor As Single
    Private _pageImage As Bitmap
    Private _pageSizePdf As SizeF
    Private _isSelected As Boolean
    Private _editorPage As EditorPage
    Private _selectedNoteId As Guid?
    Private _draggingNote As NoteObject
    Private _dragStartMouse As Point
    Private _dragStartNoteX As Single
    Private _dragStartNoteY As Single
    Private _isDraggingNote As Boolean
    Private _draggingArrow As ArrowObject
    Private _isDraggingArrowTarget As Boolean
    Private _selectedLineId As Guid?
    Private _activeResizeHandle As NoteResizeHandle
    Private _resizingNote As NoteObject
    Private _resizeStartMouse As Point
    Private _resizeStartX As Single
    Private _resizeStartY As Single
    Private _resizeStartWidth As Single
    Private _resizeStartHeight As Single
    ''' <summary>
    ''' The minimum note width and height are given in PDF units, by their names.
    ''' </summary>
    Private Const NOTE_RESIZE_HANDLE_SIZE As Single = 8.0F
    Private Const MIN_NOTE_WIDTH_PDF As Single = 30.0F
    Private Const MIN_NOTE_HEIGHT_PDF As Single = 20.0F
    Private Const ARROW_TARGET_HIT_RADIUS As Single = 10.0F
    Private _dragStartArrowEndX As Single
    Private _dragStartArrowEndY As Single
    Private _panMode As Boolean
    Private _isPanning As Boolean
    Private _lineMode As Boolean
    Private _isDrawingLine As Boolean
    Private _lineStartPdf As PointF
    Private _lineCurrentPdf As PointF
    Private _activeRectangleDragHandle As RectangleDragHandle
    Private _resizingRectangle As RectangleObject
    Private _rectangleResizeStartX As Single
    Private _rectangleResizeStartY As Single
    Private _rectangleResizeStartWidth As Single
    Private _rectangleResizeStartHeight As Single
    Private _draggingText As TextObject
    Private _isDraggingText As Boolean
    Private _textDragStartMouse As Point
    Private _textDragStartX As Single
    Private _textDragStartY As Single
    Private _activeTextDragHandle As TextDragHandle
    Private _resizingText As TextObject
    Private _textResizeStartMouse As Point
    Private _textResizeStartX As Single
    Private _textResizeStartY As Single
    Private _textResizeStartWidth As Single
    Private _textResizeStartHeight As Single
    Private _activeLineDragHandle As LineDragHandle
    Private _draggingLine As LineObject
    Private _lineDragStartX1 As Single
    Private _lineDragStartY1 As Single
    Private _lineDragStartX2 As Single
    Private _lineDragStartY2 As Single
    Private _isDraggingWholeLine As Boolean
    Private _wholeLineDragStartMouse As Point
    Private _wholeLineStartX1 As Single
    Private _wholeLineStartY1 As Single
    Private _wholeLineStartX2 As Single
    Private _wholeLineStartY2 As Single
    Private _freeArrowMode As Boolean
    Private _isDrawingFreeArrow As Boolean
    Private _freeArrowStartPdf As PointF
    Private _freeArrowCurrentPdf As PointF
    Private _selectedFreeArrowId As Guid?
    Private _activeFreeArrowDragHandle As FreeArrowDragHandle
    Private _draggingFreeArrow As FreeArrowObject
    Private _freeArrowDragStartX1 As Single
    Private _freeArrowDragStartY1 As Single
    Private _freeArrowDragStartX2 As Single
    Private _freeArrowDragStartY2 As Single
    Private _isDraggingWholeFreeArrow As Boolean
    Private _wholeFreeArrowDragStartMouse As Point
    Private _wholeFreeArrowStartX1 As Single
    Private _wholeFreeArrowStartY1 As Single
    Private _wholeFreeArrowStartX2 As Single
    Private _wholeFreeArrowStartY2 As Single
    Private _rectangleMode As Boolean
    Private _isDrawingRectangle As Boolean
    Private _rectangleStartPdf As PointF
    Private _rectangleCurrentPdf As PointF
    Private _selectedRectangleId As Guid?
    Private _selectedTextId As Guid?
    Private _movingRectangle As RectangleObject
    Private _rectangleMoveMouseStartPdf As PointF
    Private _rectangleMoveStartX As Single
    Private _rectangleMoveStartY As Single
    Private _selectedImageId As Guid?
    Private _draggingImage As ImageObject
    Private _isDraggingImage As Boolean
    Private _imageDragStartMouse As Point
    Private _imageDragStartX As Single
    Private _imageDragStartY As Single
    Private _activeImageDragHandle As ImageDragHandle
    Private _resizingImage As ImageObject
    Private _imageResizeStartMouse As Point
    Private _imageResizeStartX As Single
    Private _imageResizeStartY As Single
    Private _imageResizeStartWidth As Single
    Private _imageResizeStartHeight As Single

    Public Event LineContextMenuRequested As LineContextMenuRequestedEventHandler
    Public Event FreeArrowContextMenuRequested As FreeArrowContextMenuRequestedEventHandler
    Public Event RectangleContextMenuRequested As RectangleContextMenuRequestedEventHandler
    Public Event TextContextMenuRequested As TextContextMenuRequestedEventHandler
    Public Event ImageContextMenuRequested As ImageContextMenuRequestedEventHandler
    Public Event ImageSelected As ImageSelectedEventHandler
    Public Event ImageMoved As ImageMovedEventHandler
    Public Event ImageResized As ImageResizedEventHandler
    Public Event TextDoubleClicked As TextDoubleClickedEventHandler
    Public Event RectangleSelected As RectangleSelectedEventHandler
    Public Event TextSelected As TextSelectedEventHandler
    Public Event RectangleDrawCompleted As RectangleDrawCompletedEventHandler
    Public Event PageActivated As PageActivatedEventHandler
    Public Event PdfPointClicked As PdfPointClickedEventHandler
    Public Event NoteSelected As NoteSelectedEventHandler
    Public Event NoteDoubleClicked As NoteDoubleClickedEventHandler
    Public Event DeleteNoteRequested As DeleteNoteRequestedEventHandler
    Public Event NoteChanged As NoteChangedEventHandler
    Public Event ArrowChanged As ArrowChangedEventHandler
    Public Event NoteMoved As NoteMovedEventHandler
    Public Event NoteResized As NoteResizedEventHandler
    Public Event ArrowTargetMoved As ArrowTargetMovedEventHandler
    Public Event PanStarted As PanStartedEventHandler
    Public Event PanMoved As PanMovedEventHandler
    Public Event PanEnded As PanEndedEventHandler
    Public Event LineDrawStarted As LineDrawStartedEventHandler
    Public Event LineDrawMoved As LineDrawMovedEventHandler
    Public Event LineDrawCompleted As LineDrawCompletedEventHandler
    Public Event LineSelected As LineSelectedEventHandler
    Public Event LineChanged As LineChangedEventHandler
    Public Event SelectionCleared As SelectionClearedEventHandler
    Public Event FreeArrowDrawCompleted As FreeArrowDrawCompletedEventHandler
    Public Event FreeArrowSelected As FreeArrowSelectedEventHandler
    Public Event FreeArrowChanged As FreeArrowChangedEventHandler
    Public Event RectangleChanged As RectangleChangedEventHandler
    Public Event TextMoved As TextMovedEventHandler
    Public Event TextResized As TextResizedEventHandler

#Region "PDFページコンテキストメニュー"

    Private _middlePanCursor As Cursor

    ''' <summary>
    ''' Public, so code outside the control can use the same tile edge length.
    ''' </summary>
    Public Const TILE_SIZE As Integer = 512                                ' タイル固定サイズ
    Private ReadOnly _tiles As New Dictionary(Of Long, Bitmap)                 ' 表示中解像度のタイル
    Private _tileZoom As Single                                            ' 表示中タイルの基準解像度
    ''' <summary>
    ''' Tiles rendered at the previous resolution are kept apart from the current ones, each set
    ''' with its own zoom value.
    ''' </summary>
    Private ReadOnly _staleTiles As New Dictionary(Of Long, Bitmap)            ' 直前解像度のタイル
    Private _staleTileZoom As Single
    Private _logicalSize As Size
    Private _docLocation As Point
    Private _viewOffset As Point
    Private _placingWindow As Boolean
    Private Const WINDOW_MARGIN As Integer = 768
    Private Const WINDOW_MIN_MARGIN As Integer = 128
    Private Const PARK_LIMIT As Integer = 30000

#End Region

End Class
