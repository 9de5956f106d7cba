''' <summary>
''' Makes deleting a TextObject undoable by holding on to the instance. Redo removes it by Id. Undo
''' adds that same object back only if FindObject no longer finds the Id, which keeps repeated Undo
''' calls from duplicating it. Null arguments are rejected in the constructor. Both methods do
''' nothing while the manager's Document is Nothing. A refresh follows each change.
''' </summary>
Public Class DeleteTextCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _textObject As TextObject
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                      textObject As TextObject,
                      refreshAction As Action)

        If editorManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorManager))
        End If

        If textObject Is Nothing Then
            Throw New ArgumentNullException(NameOf(textObject))
        End If

        _editorManager = editorManager
        _textObject = textObject
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Localization.Tr("Delete text")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        If _editorManager.FindObject(_textObject.Id) Is Nothing Then
            _editorManager.AddObject(_textObject)
        End If

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        _editorManager.RemoveObject(_textObject.Id)

        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub
End Class
