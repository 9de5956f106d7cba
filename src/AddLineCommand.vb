' Makes adding a line undoable. The constructor copies the line's Id, page, endpoints, width and
' colour into fields. Undo removes the line by Id. Redo rebuilds a fresh LineObject from those
' copies with the same Id and adds it to the document. Both then call the optional refresh
' callback.
Imports System.Drawing

Public Class AddLineCommand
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
    ''' editorManager is allowed and makes Undo and Redo do nothing.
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
            Return Localization.Tr("Add line")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing Then Return
        _editorManager.RemoveObject(_lineId)
        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing Then Return
        ' Skips rebuilding when the Id is already present, so a second Redo in a row does not add
        ' a duplicate line.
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
End Class
