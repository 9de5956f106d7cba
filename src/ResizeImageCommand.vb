''' <summary>
''' Records an image's position and size before and after a resize, on one page and keyed by the
''' image's Guid, and writes one set or the other back on Undo or Redo. Both directions look the
''' image up again through FindCurrentImage, so they act on whatever ImageObject currently carries
''' that id on the recorded page. When no such image is found, nothing is changed and the refresh
''' callback is not run.
''' </summary>
Public Class ResizeImageCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _imageId As Guid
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
    ''' Optional: the null-conditional calls below make a Nothing value a no-op.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager,
                           imageId As Guid,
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
        ' Only the manager is checked here; sizes and coordinates are stored as given, with no
        ' range checks.
        If editorManager Is Nothing Then Throw New ArgumentNullException(NameOf(editorManager))
        _editorManager = editorManager
        _imageId = imageId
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
            Return "Resize image"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        ' With old 10, 20, 100x50 and new 10, 20, 200x100, Undo writes back X 10, Y 20, width 100
        ' and height 50.
        Dim img = FindCurrentImage()
        If img IsNot Nothing Then
            img.X = _oldX
            img.Y = _oldY
            img.Width = _oldWidth
            img.Height = _oldHeight
            _refreshAction?.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim img = FindCurrentImage()
        If img IsNot Nothing Then
            img.X = _newX
            img.Y = _newY
            img.Width = _newWidth
            img.Height = _newHeight
            _refreshAction?.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Scans only the page at _pageIndex and returns the first ImageObject with a matching Id, or
    ''' Nothing when the document, page or image is missing.
    ''' </summary>
    Private Function FindCurrentImage() As ImageObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim imgObj = TryCast(obj, ImageObject)
            If imgObj IsNot Nothing AndAlso imgObj.Id = _imageId Then Return imgObj
        Next
        Return Nothing
    End Function
End Class
