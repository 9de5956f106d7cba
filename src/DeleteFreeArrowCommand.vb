' Makes deleting a free arrow undoable. The constructor copies the arrow's Id, page, endpoints,
' line width, colour and head sizes. Redo removes the arrow by that Id. Undo builds a new
' FreeArrowObject from the copies with the same Id and adds it back, unless an object with that Id
' is already present. Since the restored arrow is a new instance, other commands locate it again
' by Id rather than by reference. Each change is followed by the optional refresh callback.
Imports System.Drawing

Public Class DeleteFreeArrowCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _arrowId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _startX As Single
    Private ReadOnly _startY As Single
    Private ReadOnly _endX As Single
    Private ReadOnly _endY As Single
    Private ReadOnly _lineWidth As Single
    Private ReadOnly _lineColor As Color
    Private ReadOnly _headLength As Single
    Private ReadOnly _headWidth As Single
    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' The arrow must be non-null because its properties are copied directly. A null editorManager
    ''' is tolerated and turns both Undo and Redo into no-ops.
    ''' </summary>
    Public Sub New(
        editorManager As EditorDocumentManager,
        arrow As FreeArrowObject,
        refreshAction As Action)

        _editorManager = editorManager
        _arrowId = arrow.Id
        _pageIndex = arrow.PageIndex
        _startX = arrow.StartX
        _startY = arrow.StartY
        _endX = arrow.EndX
        _endY = arrow.EndY
        _lineWidth = arrow.LineWidth
        _lineColor = arrow.LineColor
        _headLength = arrow.HeadLength
        _headWidth = arrow.HeadWidth
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Delete arrow"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing Then Return

        ' Guards against restoring twice: if the Id is already present, nothing is added and no
        ' refresh runs.
        If _editorManager.ContainsObject(_arrowId) Then Return

        Dim arrow = New FreeArrowObject() With {
            .Id = _arrowId,
            .PageIndex = _pageIndex,
            .StartX = _startX,
            .StartY = _startY,
            .EndX = _endX,
            .EndY = _endY,
            .LineWidth = _lineWidth,
            .LineColor = _lineColor,
            .HeadLength = _headLength,
            .HeadWidth = _headWidth
        }

        _editorManager.AddObject(arrow)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing Then Return

        _editorManager.RemoveObject(_arrowId)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub
End Class
