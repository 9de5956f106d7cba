''' <summary>
''' Undoable edit that moves the end point of one arrow on one page between a stored old and new
''' position. Undo and Redo look up the live arrow through FindCurrentArrow on every call instead of
''' keeping an object reference. They write the old or new end coordinates into it, then run the
''' optional refresh callback. If no arrow can be resolved, the call returns without changing
''' anything and without refreshing. Only EndX and EndY are written, so the arrow's other properties
''' are left as they are.
''' </summary>
Public Class MoveArrowTargetCommand
    Implements IEditorCommand

    ''' <summary>
    ''' No null check is made here. FindCurrentArrow returns Nothing for a missing manager or
    ''' document, which turns Undo and Redo into no-ops.
    ''' </summary>
    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _noteId As Guid
    Private ReadOnly _arrowId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldEndX As Single
    Private ReadOnly _oldEndY As Single
    Private ReadOnly _newEndX As Single
    Private ReadOnly _newEndY As Single
    ''' <summary>
    ''' May be Nothing. It is only invoked through the null-conditional call, after a coordinate
    ''' change has been made.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   noteId As Guid,
                   arrowId As Guid,
                   pageIndex As Integer,
                   oldEndX As Single,
                   oldEndY As Single,
                   newEndX As Single,
                   newEndY As Single,
                   refreshAction As Action)
        _editorManager = editorManager
        _noteId = noteId
        _arrowId = arrowId
        _pageIndex = pageIndex
        _oldEndX = oldEndX
        _oldEndY = oldEndY
        _newEndX = newEndX
        _newEndY = newEndY
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Move arrowhead"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        ' The arrow is looked up afresh on each call, so the command acts on whatever object
        ' currently holds the id on the stored page.
        Dim currentArrow = FindCurrentArrow()

        If currentArrow Is Nothing Then
            Return
        End If

        currentArrow.EndX = _oldEndX
        currentArrow.EndY = _oldEndY

        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim currentArrow = FindCurrentArrow()

        If currentArrow Is Nothing Then
            Return
        End If

        currentArrow.EndX = _newEndX
        currentArrow.EndY = _newEndY

        _refreshAction?.Invoke()
    End Sub

    Private Function FindCurrentArrow() As ArrowObject
        If _editorManager Is Nothing Then Return Nothing
        If _editorManager.Document Is Nothing Then Return Nothing

        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing

        ' The first pass matches the stored arrow id directly. The first ArrowObject with that id
        ' wins.
        For Each obj In page.Objects
            Dim arrow = TryCast(obj, ArrowObject)

            If arrow IsNot Nothing AndAlso arrow.Id = _arrowId Then
                Return arrow
            End If
        Next

        ' This fallback runs only when no arrow with _arrowId is on the page. It finds the note
        ' with _noteId and asks the manager for that note's arrow, so an arrow with a different id
        ' can still be moved. The first matching note ends the search, even when FindArrowForNote
        ' returns Nothing.
        For Each obj In page.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _noteId Then
                Return _editorManager.FindArrowForNote(note)
            End If
        Next

        Return Nothing
    End Function

End Class
