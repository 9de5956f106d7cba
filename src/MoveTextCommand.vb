''' <summary>
''' Undoable move of a text object on one page between a stored old and new X/Y position. Undo and
''' Redo both find the text object by id on the stored page through FindCurrentText, assign the
''' corresponding coordinate pair, and run the optional refresh callback. When the text object
''' cannot be found, the call returns early without modifying anything or refreshing.
''' </summary>
Public Class MoveTextCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager

    Private ReadOnly _textId As Guid
    Private ReadOnly _pageIndex As Integer

    Private ReadOnly _oldX As Single
    Private ReadOnly _oldY As Single
    Private ReadOnly _newX As Single
    Private ReadOnly _newY As Single

    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   textId As Guid,
                   pageIndex As Integer,
                   oldX As Single,
                   oldY As Single,
                   newX As Single,
                   newY As Single,
                   refreshAction As Action)
        ' No argument is checked. A null manager or callback is handled later by the lookup and by
        ' the null-conditional invoke.
        _editorManager = editorManager
        _textId = textId
        _pageIndex = pageIndex
        _oldX = oldX
        _oldY = oldY
        _newX = newX
        _newY = newY
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Move text"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        ' A fresh lookup is made on each call, so repeated Undo/Redo pairs always act on the
        ' object currently stored under _textId.
        Dim currentText = FindCurrentText()

        If currentText Is Nothing Then
            Return
        End If

        currentText.X = _oldX
        currentText.Y = _oldY

        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim currentText = FindCurrentText()

        If currentText Is Nothing Then
            Return
        End If

        currentText.X = _newX
        currentText.Y = _newY

        _refreshAction?.Invoke()
    End Sub

    Private Function FindCurrentText() As TextObject
        ' Each missing link in the chain yields Nothing instead of an exception.
        If _editorManager Is Nothing Then
            Return Nothing
        End If

        If _editorManager.Document Is Nothing Then
            Return Nothing
        End If

        Dim page = _editorManager.Document.GetPage(_pageIndex)

        If page Is Nothing Then
            Return Nothing
        End If

        ' Non-text objects are skipped, and the scan stops at the first TextObject whose Id equals
        ' _textId.
        For Each obj In page.Objects
            Dim text = TryCast(obj, TextObject)

            If text Is Nothing Then
                Continue For
            End If

            If text.Id = _textId Then
                Return text
            End If
        Next

        Return Nothing
    End Function

End Class
