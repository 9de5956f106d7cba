' Records the addition of a free arrow so it can be undone and redone. The constructor copies the
' arrow's Id, page, endpoints, line width, colour and head sizes into read-only fields. Undo
' removes the arrow by that Id. Redo builds a new FreeArrowObject from the copies, keeping the
' same Id, and adds it back. The copies are taken once at construction, so later edits to the
' original object do not change what Redo restores. After each change the optional refresh
' callback redraws the view.
Imports System.Drawing

Public Class AddFreeArrowCommand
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
    ''' The arrow must be non-null because its properties are read directly. editorManager and
    ''' refreshAction may be Nothing; Undo and Redo check them before use.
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
            Return "Add arrow"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing Then Return

        _editorManager.RemoveObject(_arrowId)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing Then Return

        ' Returns early when an object with this Id is already in the document, so calling Redo
        ' twice does not add a second arrow with the same Id.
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
End Class
