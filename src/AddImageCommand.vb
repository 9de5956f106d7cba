''' <summary>
''' Holds one ImageObject instance and moves it into and out of the document. Undo removes it by Id.
''' Redo adds the same instance back only when FindObject no longer finds that Id, so a repeated
''' Redo leaves a single copy. The constructor rejects a null manager or image. Both methods do
''' nothing while the manager has no Document loaded. Because the instance itself is re-added rather
''' than rebuilt, changes made to it after construction are still there on Redo.
''' </summary>
Public Class AddImageCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _imageObject As ImageObject
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                      imageObject As ImageObject,
                      refreshAction As Action)

        If editorManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorManager))
        End If

        If imageObject Is Nothing Then
            Throw New ArgumentNullException(NameOf(imageObject))
        End If

        _editorManager = editorManager
        _imageObject = imageObject
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Add image"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        _editorManager.RemoveObject(_imageObject.Id)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        If _editorManager.FindObject(_imageObject.Id) Is Nothing Then
            _editorManager.AddObject(_imageObject)
        End If

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub
End Class
