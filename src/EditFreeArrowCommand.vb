''' <summary>
''' Makes moving a free arrow's endpoints undoable. The constructor stores the arrow's Id and page
''' plus the four endpoint coordinates before and after the edit. Undo writes the old values into
''' the arrow and Redo the new ones. Both look the arrow up again on every call instead of keeping a
''' reference. They therefore act on whichever object currently carries that Id, including one
''' rebuilt by DeleteFreeArrowCommand.Undo.
''' </summary>
Public Class EditFreeArrowCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _arrowId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldStartX As Single
    Private ReadOnly _oldStartY As Single
    Private ReadOnly _oldEndX As Single
    Private ReadOnly _oldEndY As Single
    Private ReadOnly _newStartX As Single
    Private ReadOnly _newStartY As Single
    Private ReadOnly _newEndX As Single
    Private ReadOnly _newEndY As Single
    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' Coordinates arrive as plain values. For example, a drag from (10,20)-(50,60) to
    ''' (15,25)-(55,65) is stored as old 10,20,50,60 and new 15,25,55,65. Only endpoints are
    ''' covered; width, colour and heads are untouched.
    ''' </summary>
    Public Sub New(
        editorManager As EditorDocumentManager,
        arrowId As Guid,
        pageIndex As Integer,
        oldStartX As Single,
        oldStartY As Single,
        oldEndX As Single,
        oldEndY As Single,
        newStartX As Single,
        newStartY As Single,
        newEndX As Single,
        newEndY As Single,
        refreshAction As Action)

        _editorManager = editorManager
        _arrowId = arrowId
        _pageIndex = pageIndex

        _oldStartX = oldStartX
        _oldStartY = oldStartY
        _oldEndX = oldEndX
        _oldEndY = oldEndY

        _newStartX = newStartX
        _newStartY = newStartY
        _newEndX = newEndX
        _newEndY = newEndY

        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Edit arrow"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        Dim arrow = FindCurrentArrow()
        ' If the arrow cannot be found, nothing is changed and the view is not refreshed.
        If arrow IsNot Nothing Then
            arrow.StartX = _oldStartX
            arrow.StartY = _oldStartY
            arrow.EndX = _oldEndX
            arrow.EndY = _oldEndY

            If _refreshAction IsNot Nothing Then
                _refreshAction.Invoke()
            End If
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim arrow = FindCurrentArrow()
        If arrow IsNot Nothing Then
            arrow.StartX = _newStartX
            arrow.StartY = _newStartY
            arrow.EndX = _newEndX
            arrow.EndY = _newEndY

            If _refreshAction IsNot Nothing Then
                _refreshAction.Invoke()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches only the stored page and returns the first FreeArrowObject with the matching Id.
    ''' Returns Nothing when there is no manager, no document or no such page.
    ''' </summary>
    Private Function FindCurrentArrow() As FreeArrowObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return Nothing
        End If

        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then
            Return Nothing
        End If

        For Each objectItem In page.Objects
            Dim arrow = TryCast(objectItem, FreeArrowObject)
            If arrow IsNot Nothing AndAlso arrow.Id = _arrowId Then
                Return arrow
            End If
        Next

        Return Nothing
    End Function
End Class
