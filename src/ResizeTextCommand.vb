''' <summary>
''' Reverts or reapplies a text object's resize by writing stored X, Y, Width and Height back onto
''' the TextObject that has the recorded Guid on the recorded page. The object is looked up on every
''' Undo and Redo rather than held. A missing document, page or object turns either call into a
''' no-op that skips the refresh.
''' </summary>
Public Class ResizeTextCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _textId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldX As Single
    Private ReadOnly _oldY As Single
    Private ReadOnly _oldWidth As Single
    Private ReadOnly _oldHeight As Single
    Private ReadOnly _newX As Single
    Private ReadOnly _newY As Single
    Private ReadOnly _newWidth As Single
    Private ReadOnly _newHeight As Single
    ''' <summary>
    ''' May be Nothing; it is invoked only after a successful lookup.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                        textId As Guid,
                        pageIndex As Integer,
                        oldX As Single,
                        oldY As Single,
                        oldWidth As Single,
                        oldHeight As Single,
                        newX As Single,
                        newY As Single,
                        newWidth As Single,
                        newHeight As Single,
                        refreshAction As Action)

        ' A Nothing manager is rejected at construction; the remaining arguments are stored
        ' unchecked.
        If editorManager Is Nothing Then Throw New ArgumentNullException(NameOf(editorManager))

        _editorManager = editorManager
        _textId = textId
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
            Return "Resize text"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        Dim textObj = FindCurrentText()
        If textObj IsNot Nothing Then
            textObj.X = _oldX
            textObj.Y = _oldY
            textObj.Width = _oldWidth
            textObj.Height = _oldHeight
            _refreshAction?.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Redo writes the post-resize rectangle: for example, new values 0, 0, 300x40 give X 0, Y 0,
    ''' width 300 and height 40, and the refresh follows.
    ''' </summary>
    Public Sub Redo() Implements IEditorCommand.Redo
        Dim textObj = FindCurrentText()
        If textObj IsNot Nothing Then
            textObj.X = _newX
            textObj.Y = _newY
            textObj.Width = _newWidth
            textObj.Height = _newHeight
            _refreshAction?.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Returns the first TextObject on page _pageIndex whose Id equals _textId; an object moved to
    ''' another page is not found.
    ''' </summary>
    Private Function FindCurrentText() As TextObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim txtObj = TryCast(obj, TextObject)
            If txtObj IsNot Nothing AndAlso txtObj.Id = _textId Then Return txtObj
        Next
        Return Nothing
    End Function
End Class
