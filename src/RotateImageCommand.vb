''' <summary>
''' Undoes and redoes an image rotation by restoring a full snapshot of X, Y, Width, Height and
''' Rotation rather than only the angle, so a position or size change made with the rotation is
''' reversed too. Undo and Redo both go through ApplyState. ApplyState finds the image by Guid
''' through the manager's FindObject, writes the five values, flags the document as modified and
''' runs the callback.
''' </summary>
Public Class RotateImageCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _imageId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldX As Single
    Private ReadOnly _oldY As Single
    Private ReadOnly _oldWidth As Single
    Private ReadOnly _oldHeight As Single
    ''' <summary>
    ''' The rotation is an Integer that is stored and written back unchanged; no normalisation into
    ''' a range happens here.
    ''' </summary>
    Private ReadOnly _oldRotation As Integer
    Private ReadOnly _newX As Single
    Private ReadOnly _newY As Single
    Private ReadOnly _newWidth As Single
    Private ReadOnly _newHeight As Single
    Private ReadOnly _newRotation As Integer
    Private ReadOnly _changedCallback As Action

    Public Sub New(editorManager As EditorDocumentManager,
                   imageId As Guid,
                   pageIndex As Integer,
                   oldX As Single,
                   oldY As Single,
                   oldWidth As Single,
                   oldHeight As Single,
                   oldRotation As Integer,
                   newX As Single,
                   newY As Single,
                   newWidth As Single,
                   newHeight As Single,
                   newRotation As Integer,
                   changedCallback As Action)
        If editorManager Is Nothing Then Throw New ArgumentNullException(NameOf(editorManager))
        _editorManager = editorManager
        _imageId = imageId
        _pageIndex = pageIndex
        _oldX = oldX
        _oldY = oldY
        _oldWidth = oldWidth
        _oldHeight = oldHeight
        _oldRotation = oldRotation
        _newX = newX
        _newY = newY
        _newWidth = newWidth
        _newHeight = newHeight
        _newRotation = newRotation
        _changedCallback = changedCallback
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Rotate image"
        End Get
    End Property

    ''' <summary>
    ''' For a turn from rotation 0 at 100x50 to rotation 90 at 50x100, Undo passes width 100, height
    ''' 50 and rotation 0 to ApplyState.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        ApplyState(_oldX, _oldY, _oldWidth, _oldHeight, _oldRotation)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        ApplyState(_newX, _newY, _newWidth, _newHeight, _newRotation)
    End Sub

    Private Sub ApplyState(x As Single, y As Single, width As Single, height As Single, rotation As Integer)
        ' TryCast yields Nothing when the object found is not an ImageObject or no object is
        ' found. Then nothing is written, IsModified stays as it was and the callback does not
        ' run.
        Dim img = TryCast(_editorManager.FindObject(_imageId), ImageObject)
        If img IsNot Nothing Then
            img.X = x
            img.Y = y
            img.Width = width
            img.Height = height
            img.Rotation = rotation
            If _editorManager.Document IsNot Nothing Then
                _editorManager.Document.IsModified = True
            End If
            _changedCallback?.Invoke()
        End If
    End Sub
End Class
