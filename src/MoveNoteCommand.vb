''' <summary>
''' Undoable move of a note object on one page between a stored old and new X/Y position. Undo and
''' Redo resolve the note by id on the stored page index each time, set its X and Y, and then invoke
''' the optional refresh callback. Only the note's own coordinates change. Its arrow's end point is
''' not touched by this command. If the manager, document, page or note is missing, nothing is
''' changed and no refresh happens.
''' </summary>
Public Class MoveNoteCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _noteId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldX As Single
    Private ReadOnly _oldY As Single
    Private ReadOnly _newX As Single
    Private ReadOnly _newY As Single
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   noteId As Guid,
                   pageIndex As Integer,
                   oldX As Single,
                   oldY As Single,
                   newX As Single,
                   newY As Single,
                   refreshAction As Action)
        ' Arguments are stored as given without validation. A null manager is tolerated later by
        ' FindCurrentNote.
        _editorManager = editorManager
        _noteId = noteId
        _pageIndex = pageIndex
        _oldX = oldX
        _oldY = oldY
        _newX = newX
        _newY = newY
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Move note"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        ' Both directions share the same lookup, so Undo and Redo behave the same when the note
        ' has been removed: the call simply returns.
        Dim currentNote As NoteObject = FindCurrentNote()

        If currentNote Is Nothing Then
            Return
        End If

        currentNote.X = _oldX
        currentNote.Y = _oldY
        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim currentNote As NoteObject = FindCurrentNote()

        If currentNote Is Nothing Then
            Return
        End If

        currentNote.X = _newX
        currentNote.Y = _newY
        _refreshAction?.Invoke()
    End Sub

    ''' <summary>
    ''' This follows the same chain as the other move commands: manager, then document, then page by
    ''' index, then a linear scan of the page's objects.
    ''' </summary>
    Private Function FindCurrentNote() As NoteObject
        Dim page As EditorPage
        Dim note As NoteObject

        If _editorManager Is Nothing Then
            Return Nothing
        End If

        If _editorManager.Document Is Nothing Then
            Return Nothing
        End If

        page = _editorManager.Document.GetPage(_pageIndex)

        If page Is Nothing Then
            Return Nothing
        End If

        ' The note must be on the page given at construction. If it has moved to another page, it
        ' will not be found. The first NoteObject with a matching id is returned.
        For Each obj As EditorObject In page.Objects
            note = TryCast(obj, NoteObject)

            If note IsNot Nothing AndAlso note.Id = _noteId Then
                Return note
            End If
        Next

        Return Nothing
    End Function
End Class
