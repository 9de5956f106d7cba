''' <summary>
''' Command for editing the geometry (start/end points) of a line object.
''' </summary>
Public Class EditLineCommand
    Implements IEditorCommand

    ''' <summary>
    ''' Used only to reach the document at Undo and Redo time; the line is found again on every
    ''' call.
    ''' </summary>
    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _lineId As Guid
    Private ReadOnly _pageIndex As Integer
    ''' <summary>
    ''' Each coordinate is stored separately as an old and a new value. Undo writes the four old
    ''' values and Redo the four new ones, so calling them in turn switches between exactly these
    ''' two states.
    ''' </summary>
    Private ReadOnly _oldStartX As Single
    Private ReadOnly _oldStartY As Single
    Private ReadOnly _oldEndX As Single
    Private ReadOnly _oldEndY As Single
    Private ReadOnly _newStartX As Single
    Private ReadOnly _newStartY As Single
    Private ReadOnly _newEndX As Single
    Private ReadOnly _newEndY As Single
    ''' <summary>
    ''' Optional callback run only after the line was found and changed.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' Only stores values and does not move the line, so the new endpoints take effect on the first
    ''' Redo.
    ''' </summary>
    Public Sub New(ByVal editorManager As EditorDocumentManager,
                   ByVal lineId As Guid,
                   ByVal pageIndex As Integer,
                   ByVal oldStartX As Single,
                   ByVal oldStartY As Single,
                   ByVal oldEndX As Single,
                   ByVal oldEndY As Single,
                   ByVal newStartX As Single,
                   ByVal newStartY As Single,
                   ByVal newEndX As Single,
                   ByVal newEndY As Single,
                   ByVal refreshAction As Action)
        _editorManager = editorManager
        _lineId = lineId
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
            Return Localization.Tr("Edit line")
        End Get
    End Property

    ''' <summary>
    ''' With old endpoints (0,0)-(100,0) and new ones (0,0)-(100,50), Undo sets EndY back to 0 and
    ''' Redo sets it to 50. If the line is no longer on the page, neither the line nor the callback
    ''' is touched.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        Dim line = FindCurrentLine()
        If line IsNot Nothing Then
            line.StartX = _oldStartX
            line.StartY = _oldStartY
            line.EndX = _oldEndX
            line.EndY = _oldEndY
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim line = FindCurrentLine()
        If line IsNot Nothing Then
            line.StartX = _newStartX
            line.StartY = _newStartY
            line.EndX = _newEndX
            line.EndY = _newEndY
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    ''' <summary>
    ''' Matches the first LineObject on the page at _pageIndex whose Id equals _lineId. It returns
    ''' Nothing when the manager, the document or the page is missing, or when no match is found.
    ''' </summary>
    Private Function FindCurrentLine() As LineObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim line = TryCast(obj, LineObject)
            If line IsNot Nothing AndAlso line.Id = _lineId Then Return line
        Next
        Return Nothing
    End Function
End Class
