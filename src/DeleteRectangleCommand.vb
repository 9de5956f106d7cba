''' <summary>
''' Removes a RectangleObject on Redo and restores the same instance on Undo. It is restored only
''' when FindObject no longer finds its Id, so repeated Undo calls do not duplicate it. The
''' constructor throws on a null manager or rectangle. Both methods return immediately while the
''' manager has no Document loaded. Because the original instance is kept, every property of the
''' rectangle comes back unchanged.
''' </summary>
Public Class DeleteRectangleCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _rectangle As RectangleObject
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                      rectangle As RectangleObject,
                      refreshAction As Action)

        If editorManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorManager))
        End If

        If rectangle Is Nothing Then
            Throw New ArgumentNullException(NameOf(rectangle))
        End If

        _editorManager = editorManager
        _rectangle = rectangle
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Delete rectangle"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        If _editorManager.FindObject(_rectangle.Id) Is Nothing Then
            _editorManager.AddObject(_rectangle)
        End If

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        _editorManager.RemoveObject(_rectangle.Id)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub
End Class
