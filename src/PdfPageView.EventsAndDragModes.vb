' Declares, inside PdfPageView, the delegate signatures for the notifications the page view
' raises, and the private enums that record which handle or mode a mouse drag on an annotation is
' using. Selection, context-menu and double-click delegates pass only the object, plus an integer
' screen Point for menus. Move, resize and change delegates pass the object with its old and new
' geometry. Draw delegates pass a page index and floating PointF coordinates instead of an object.
' Outside code names these delegates as PdfPageView members.
Partial Public Class PdfPageView
    Inherits Control

#Region "Events"

#End Region

#Region "Delegates"

    Public Delegate Sub ArrowChangedEventHandler(arrow As ArrowObject)

    ''' <summary>
    ''' Only the end coordinates are passed, old then new, so a handler learns where the arrow's
    ''' target moved but gets no start point.
    ''' </summary>
    Public Delegate Sub ArrowTargetMovedEventHandler(arrow As ArrowObject, oldEndX As Single, oldEndY As Single, newEndX As Single, newEndY As Single)

    Public Delegate Sub DeleteNoteRequestedEventHandler(note As NoteObject)

    ''' <summary>
    ''' Arguments come in two groups of four, all old values then all new values, so both full
    ''' segments reach the handler.
    ''' </summary>
    Public Delegate Sub FreeArrowChangedEventHandler(arrow As FreeArrowObject, oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single, newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)

    Public Delegate Sub FreeArrowContextMenuRequestedEventHandler(arrow As FreeArrowObject, screenLocation As Point)

    ''' <summary>
    ''' The finished shape is given as a page index and two raw points rather than an annotation
    ''' object.
    ''' </summary>
    Public Delegate Sub FreeArrowDrawCompletedEventHandler(pageIndex As Integer, startPoint As PointF, endPoint As PointF)

    Public Delegate Sub FreeArrowSelectedEventHandler(arrow As FreeArrowObject)

    Public Delegate Sub ImageContextMenuRequestedEventHandler(imageObject As ImageObject, screenLocation As Point)

    Public Delegate Sub ImageMovedEventHandler(imageObject As ImageObject, oldX As Single, oldY As Single, newX As Single, newY As Single)

    ''' <summary>
    ''' Position and size are both passed, old then new, because resizing from a top or left handle
    ''' can change X and Y as well as width and height.
    ''' </summary>
    Public Delegate Sub ImageResizedEventHandler(imageObject As ImageObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)

    Public Delegate Sub ImageSelectedEventHandler(imageObject As ImageObject)

    ''' <summary>
    ''' A completed ink drawing is one stroke, a flat point list, while the moved-ink delegate below
    ''' carries every stroke as a list of point lists.
    ''' </summary>
    Public Delegate Sub InkDrawCompletedEventHandler(pageIndex As Integer, points As List(Of PointF))

    Public Delegate Sub InkMovedEventHandler(ink As InkObject, oldStrokes As List(Of List(Of PointF)), newStrokes As List(Of List(Of PointF)))

    Public Delegate Sub InkSelectedEventHandler(ink As InkObject)

    Public Delegate Sub LineChangedEventHandler(line As LineObject, oldStartX As Single, oldStartY As Single, oldEndX As Single, oldEndY As Single, newStartX As Single, newStartY As Single, newEndX As Single, newEndY As Single)

    Public Delegate Sub LineContextMenuRequestedEventHandler(line As LineObject, screenLocation As Point)

    Public Delegate Sub LineDrawCompletedEventHandler(pageIndex As Integer, startPoint As PointF, endPoint As PointF)

    ''' <summary>
    ''' Started, moved and completed share the page index and start point, so a handler can follow
    ''' one line being drawn from press to release.
    ''' </summary>
    Public Delegate Sub LineDrawMovedEventHandler(pageIndex As Integer, startPoint As PointF, endPoint As PointF)

    Public Delegate Sub LineDrawStartedEventHandler(pageIndex As Integer, startPoint As PointF)

    Public Delegate Sub LineSelectedEventHandler(line As LineObject)

    Public Delegate Sub NoteChangedEventHandler(note As NoteObject)

    Public Delegate Sub NoteDoubleClickedEventHandler(note As NoteObject)

    Public Delegate Sub NoteMovedEventHandler(note As NoteObject, oldX As Single, oldY As Single, newX As Single, newY As Single)

    Public Delegate Sub NoteResizedEventHandler(note As NoteObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)

    Public Delegate Sub NoteSelectedEventHandler(note As NoteObject)

    Public Delegate Sub PageActivatedEventHandler(pageIndex As Integer)

    ''' <summary>
    ''' Pan notifications give integer screen Points, and the end notification carries no position.
    ''' </summary>
    Public Delegate Sub PanEndedEventHandler()

    Public Delegate Sub PanMovedEventHandler(screenPoint As Point)

    Public Delegate Sub PanStartedEventHandler(screenPoint As Point)

    Public Delegate Sub PdfPointClickedEventHandler(pageIndex As Integer, screenPoint As Point)

    Public Delegate Sub RectangleChangedEventHandler(rectangle As RectangleObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)

    Public Delegate Sub RectangleContextMenuRequestedEventHandler(rectangle As RectangleObject, screenLocation As Point)

    Public Delegate Sub RectangleDrawCompletedEventHandler(pageIndex As Integer, startPoint As PointF, endPoint As PointF)

    Public Delegate Sub RectangleSelectedEventHandler(rectangle As RectangleObject)

    ''' <summary>
    ''' Takes no arguments, so handlers cannot tell which kind of object was deselected.
    ''' </summary>
    Public Delegate Sub SelectionClearedEventHandler()

    Public Delegate Sub TextContextMenuRequestedEventHandler(textObject As TextObject, screenLocation As Point)

    Public Delegate Sub TextDoubleClickedEventHandler(textObject As TextObject)

    Public Delegate Sub TextMovedEventHandler(textObject As TextObject, oldX As Single, oldY As Single, newX As Single, newY As Single)

    Public Delegate Sub TextResizedEventHandler(textObject As TextObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)

    Public Delegate Sub TextSelectedEventHandler(textObject As TextObject)

    ''' <summary>
    ''' Reports only whether a text selection now exists on the page, not the selected text itself.
    ''' </summary>
    Public Delegate Sub TextSelectionChangedEventHandler(pageIndex As Integer, hasSelection As Boolean)

#End Region

#Region "Drag modes"

    ''' <summary>
    ''' None is 0, which is also the value an unset field of this enum type holds in Visual Basic,
    ''' so such a field starts with no drag in progress.
    ''' </summary>
    Private Enum DimensionDragMode
        None = 0
        Move = 1
        Point1 = 2
        Point2 = 3
        Offset = 4
    End Enum

    ''' <summary>
    ''' A free arrow is dragged only by one of its two ends.
    ''' </summary>
    Private Enum FreeArrowDragHandle
        None = 0
        StartPoint = 1
        EndPoint = 2
    End Enum

    ''' <summary>
    ''' Eight handles: four corners plus the midpoint of each edge, the same layout as the rectangle
    ''' and text handle enums.
    ''' </summary>
    Private Enum ImageDragHandle
        None = 0
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleRight = 5
        BottomLeft = 6
        BottomCenter = 7
        BottomRight = 8
    End Enum

    Private Enum LineDragHandle
        None = 0
        StartPoint = 1
        EndPoint = 2
    End Enum

    ''' <summary>
    ''' Notes offer only the four corner handles, with no edge midpoints.
    ''' </summary>
    Private Enum NoteResizeHandle
        None = 0
        TopLeft = 1
        TopRight = 2
        BottomLeft = 3
        BottomRight = 4
    End Enum

    Private Enum RectangleDragHandle
        None = 0
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleRight = 5
        BottomLeft = 6
        BottomCenter = 7
        BottomRight = 8
    End Enum

    ''' <summary>
    ''' A stamp drag either moves, resizes or rotates, so the mode is chosen once rather than by
    ''' handle position.
    ''' </summary>
    Private Enum StampDragMode
        None = 0
        Move = 1
        Resize = 2
        Rotate = 3
    End Enum

    Private Enum TextDragHandle
        None = 0
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleRight = 5
        BottomLeft = 6
        BottomCenter = 7
        BottomRight = 8
    End Enum

#End Region

End Class
