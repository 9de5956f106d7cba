''' <summary>
''' Removes one ImageObject on Redo and puts the same instance back on Undo. The image is re-added
''' only when FindObject no longer finds its Id, so two Undo calls do not add it twice. Both methods
''' use the manager and image directly, so both must be non-null whenever Undo or Redo runs.
''' </summary>
Public Class DeleteImageCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _imageObject As ImageObject
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                      imageObject As ImageObject,
                      refreshAction As Action)

        _editorManager = editorManager
        _imageObject = imageObject
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Delete image"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager.FindObject(_imageObject.Id) Is Nothing Then
            _editorManager.AddObject(_imageObject)
        End If

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        _editorManager.RemoveObject(_imageObject.Id)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub
End Class
