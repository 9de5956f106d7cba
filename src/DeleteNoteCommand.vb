''' <summary>
''' Undoes and redoes the removal of a note and its arrow, using a NoteArrowSnapshot taken
''' beforehand. Redo removes the arrow and then the note by Id. Undo looks for the note on the
''' snapshot's page and, if it is gone, recreates both from the snapshot. It then adds them together
''' through AddNoteWithArrow. Nothing happens when the manager or the snapshot is Nothing.
''' </summary>
Public Class DeleteNoteCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _snapshot As NoteArrowSnapshot
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   snapshot As NoteArrowSnapshot,
                   refreshAction As Action)
        _editorManager = editorManager
        _snapshot = snapshot
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Localization.Tr("Delete note")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing OrElse _snapshot Is Nothing Then Return
        ' Only the note's presence is checked. If it is still there, the arrow is not restored
        ' either.
        If FindCurrentNote() IsNot Nothing Then Return

        Dim note = _snapshot.CreateNote()
        Dim arrow = _snapshot.CreateArrow()
        _editorManager.AddNoteWithArrow(note, arrow)
        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing OrElse _snapshot Is Nothing Then Return
        _editorManager.RemoveObject(_snapshot.ArrowId)
        _editorManager.RemoveObject(_snapshot.NoteId)
        _refreshAction?.Invoke()
    End Sub

    ''' <summary>
    ''' Looks on the snapshot's page only and returns the first NoteObject with the matching Id.
    ''' Returns Nothing when there is no document or no such page.
    ''' </summary>
    Private Function FindCurrentNote() As NoteObject
        If _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_snapshot.PageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _snapshot.NoteId Then
                Return note
            End If
        Next
        Return Nothing
    End Function
End Class
