''' <summary>
''' Holds a note's bounds from before and after a resize, keyed by its Guid and page index, and
''' applies one set on Undo and the other on Redo. Each call finds the note again through
''' FindCurrentNote and does nothing, refresh included, if the note is gone.
''' </summary>
Public Class ResizeNoteCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _noteId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldX As Single
    Private ReadOnly _oldY As Single
    Private ReadOnly _oldWidth As Single
    Private ReadOnly _oldHeight As Single
    Private ReadOnly _newX As Single
    Private ReadOnly _newY As Single
    Private ReadOnly _newWidth As Single
    Private ReadOnly _newHeight As Single
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   noteId As Guid, pageIndex As Integer,
                   oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single,
                   newX As Single, newY As Single, newWidth As Single, newHeight As Single,
                   refreshAction As Action)
        ' The manager is stored without a check; FindCurrentNote returns Nothing when it is
        ' Nothing, so Undo and Redo then do nothing.
        _editorManager = editorManager
        _noteId = noteId
        _pageIndex = pageIndex
        _oldX = oldX
        _oldY = oldY
        _oldWidth = oldWidth
        _oldHeight = oldHeight
        _newX = newX
        _newY = newY
        _newWidth = newWidth
        _newHeight = newHeight
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Resize note"
        End Get
    End Property

    ''' <summary>
    ''' All four bounds are written before the refresh runs, so the callback sees the complete old
    ''' rectangle.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        Dim note = FindCurrentNote()
        If note IsNot Nothing Then
            note.X = _oldX
            note.Y = _oldY
            note.Width = _oldWidth
            note.Height = _oldHeight
            ' Cleared in both directions, so after either call the flag is False even if it was
            ' True before the resize; its earlier value is not restored.
            note.AutoSizeToText = False
            _refreshAction?.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim note = FindCurrentNote()
        If note IsNot Nothing Then
            note.X = _newX
            note.Y = _newY
            note.Width = _newWidth
            note.Height = _newHeight
            note.AutoSizeToText = False
            _refreshAction?.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Linear scan of the recorded page only; the first NoteObject whose Id matches is returned.
    ''' </summary>
    Private Function FindCurrentNote() As NoteObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _noteId Then Return note
        Next
        Return Nothing
    End Function
End Class
