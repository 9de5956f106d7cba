' Makes deleting a line undoable. The constructor copies the line's Id, page, endpoints, width and
' colour. Redo removes the line by Id. Undo recreates an equal LineObject, with the same Id, from
' those copies and adds it back. The optional refresh callback redraws after either change.
Imports System.Drawing

Public Class DeleteLineCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _lineId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _startX As Single
    Private ReadOnly _startY As Single
    Private ReadOnly _endX As Single
    Private ReadOnly _endY As Single
    Private ReadOnly _lineWidth As Single
    Private ReadOnly _lineColor As Color
    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' The line must be non-null since its properties are read without a check. A null
    ''' editorManager makes Undo and Redo do nothing.
    ''' </summary>
    Public Sub New(editorManager As EditorDocumentManager,
                   line As LineObject,
                   refreshAction As Action)
        _editorManager = editorManager
        _lineId = line.Id
        _pageIndex = line.PageIndex
        _startX = line.StartX
        _startY = line.StartY
        _endX = line.EndX
        _endY = line.EndY
        _lineWidth = line.LineWidth
        _lineColor = line.LineColor
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Localization.Tr("Delete line")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing Then Return
        ' Skips restoring when the Id already exists, so repeated Undo calls leave exactly one
        ' line with this Id.
        If _editorManager.ContainsObject(_lineId) Then Return

        Dim line = New LineObject() With {
            .Id = _lineId,
            .PageIndex = _pageIndex,
            .StartX = _startX,
            .StartY = _startY,
            .EndX = _endX,
            .EndY = _endY,
            .LineWidth = _lineWidth,
            .LineColor = _lineColor
        }
        _editorManager.AddObject(line)
        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing Then Return
        _editorManager.RemoveObject(_lineId)
        _refreshAction?.Invoke()
    End Sub
End Class
