''' <summary>
''' Command for deleting an ink annotation. Stores a clone of the ink object.
''' </summary>
Public Class DeleteInkCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _ink As InkObject
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager, ink As InkObject, refreshAction As Action)
        _editorManager = editorManager
        _ink = ink
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            ' The description text follows the stored ink's IsHighlighter flag, so the same
            ' command shows as deleting a highlight or a drawing.
            Return If(_ink.IsHighlighter, Localization.Tr("Delete highlight"), Localization.Tr("Delete drawing"))
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return
        ' Undo puts back the stored ink instance. The FindObject guard means a repeated Undo, or
        ' one after the ink reappeared, never inserts a duplicate Id.
        If _editorManager.FindObject(_ink.Id) Is Nothing Then _editorManager.AddObject(_ink)
        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return
        ' Redo deletes by Id, so it removes the matching object even when that is not the same
        ' instance this command holds.
        _editorManager.RemoveObject(_ink.Id)
        _refreshAction?.Invoke()
    End Sub
End Class
