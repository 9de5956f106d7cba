''' <summary>
''' Makes changing a free arrow's heads undoable. It stores three values from before the change and
''' three from after: the end head style, whether a start head is shown, and the start head style.
''' Undo and Redo pass the old or the new set to Apply. Apply finds the arrow by Id on the stored
''' page and writes all three properties in one step, so the values are always restored together.
''' </summary>
Public Class EditFreeArrowHeadStyleCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _arrowId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldEndStyle As ArrowHeadStyle
    Private ReadOnly _oldHasStartHead As Boolean
    Private ReadOnly _oldStartStyle As ArrowHeadStyle
    Private ReadOnly _newEndStyle As ArrowHeadStyle
    Private ReadOnly _newHasStartHead As Boolean
    Private ReadOnly _newStartStyle As ArrowHeadStyle
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   arrowId As Guid,
                   pageIndex As Integer,
                   oldEndStyle As ArrowHeadStyle,
                   oldHasStartHead As Boolean,
                   oldStartStyle As ArrowHeadStyle,
                   newEndStyle As ArrowHeadStyle,
                   newHasStartHead As Boolean,
                   newStartStyle As ArrowHeadStyle,
                   refreshAction As Action)
        _editorManager = editorManager
        _arrowId = arrowId
        _pageIndex = pageIndex
        _oldEndStyle = oldEndStyle
        _oldHasStartHead = oldHasStartHead
        _oldStartStyle = oldStartStyle
        _newEndStyle = newEndStyle
        _newHasStartHead = newHasStartHead
        _newStartStyle = newStartStyle
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Change arrowheads"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        Apply(_oldEndStyle, _oldHasStartHead, _oldStartStyle)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Apply(_newEndStyle, _newHasStartHead, _newStartStyle)
    End Sub

    ''' <summary>
    ''' Stops at the first arrow with the matching Id and refreshes only then. Without a document,
    ''' page or matching arrow, it returns without changing anything or refreshing.
    ''' </summary>
    Private Sub Apply(endStyle As ArrowHeadStyle, hasStartHead As Boolean, startStyle As ArrowHeadStyle)
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return
        For Each obj In page.Objects
            Dim arrow = TryCast(obj, FreeArrowObject)
            If arrow IsNot Nothing AndAlso arrow.Id = _arrowId Then
                arrow.HeadStyle = endStyle
                arrow.HasStartHead = hasStartHead
                ' The start style is written even when hasStartHead is False, so Undo brings back
                ' the exact start style that was set before.
                arrow.StartHeadStyle = startStyle
                _refreshAction?.Invoke()
                Return
            End If
        Next
    End Sub
End Class
