''' <summary>
''' Undoable move of an image object on one page between a stored old and new X/Y position. The
''' constructor requires a manager, while the image itself is found by id on the stored page index
''' each time Undo or Redo runs. Each of them writes one coordinate pair and then calls the optional
''' refresh callback. A missing document, page or image makes the call a silent no-op, and in that
''' case the refresh is skipped too.
''' </summary>
Public Class MoveImageCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager

    Private ReadOnly _imageId As Guid
    Private ReadOnly _pageIndex As Integer

    Private ReadOnly _oldX As Single
    Private ReadOnly _oldY As Single
    Private ReadOnly _newX As Single
    Private ReadOnly _newY As Single

    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' Initializes a new image move command.
    ''' </summary>
    Public Sub New(editorManager As EditorDocumentManager,
                   imageId As Guid,
                   pageIndex As Integer,
                   oldX As Single,
                   oldY As Single,
                   newX As Single,
                   newY As Single,
                   refreshAction As Action)
        ' This command rejects a null manager at construction time, so a bad caller fails here
        ' instead of the error surfacing later during undo.
        If editorManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorManager))
        End If

        _editorManager = editorManager

        _imageId = imageId
        _pageIndex = pageIndex

        _oldX = oldX
        _oldY = oldY
        _newX = newX
        _newY = newY

        ' Optional callback run after each successful position change, for example to repaint the
        ' page.
        _refreshAction = refreshAction
    End Sub

    ''' <summary>
    ''' Gets the command description.
    ''' </summary>
    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Move image"
        End Get
    End Property

    ''' <summary>
    ''' Restores the image to its previous position.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        ' If the lookup fails, the method returns before the refresh, so the view is not redrawn
        ' for an edit that did nothing.
        Dim image = FindCurrentImage()

        If image Is Nothing Then
            Return
        End If

        image.X = _oldX
        image.Y = _oldY

        _refreshAction?.Invoke()
    End Sub

    ''' <summary>
    ''' Moves the image to its new position.
    ''' </summary>
    Public Sub Redo() Implements IEditorCommand.Redo
        Dim image = FindCurrentImage()

        If image Is Nothing Then
            Return
        End If

        image.X = _newX
        image.Y = _newY

        _refreshAction?.Invoke()
    End Sub

    ''' <summary>
    ''' Finds the current image instance in the page object list.
    ''' </summary>
    Private Function FindCurrentImage() As ImageObject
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

        ' Objects that are not ImageObject are skipped. The first image whose Id equals _imageId
        ' is returned, and any later duplicate with the same id is never reached.
        For Each obj In page.Objects
            Dim image = TryCast(obj, ImageObject)

            If image Is Nothing Then
                Continue For
            End If

            If image.Id = _imageId Then
                Return image
            End If
        Next

        Return Nothing
    End Function

End Class
