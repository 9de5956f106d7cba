' Stores a rectangle's position and size before and after an edit, and applies one of the two sets
' through ApplyGeometry on Undo or Redo. ApplyGeometry finds the rectangle by Id on its page,
' writes X, Y, Width and Height, marks the document as modified and runs the optional refresh
' callback.
Imports System.Drawing
Imports TorteNix.Localization

''' <summary>
''' Command for editing the geometry (position and size) of a rectangle object.
''' </summary>
Public Class EditRectangleCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _rectangleId As Guid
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

    Public Sub New(ByVal editorManager As EditorDocumentManager,
                   ByVal rectangleId As Guid,
                   ByVal pageIndex As Integer,
                   ByVal oldX As Single,
                   ByVal oldY As Single,
                   ByVal oldWidth As Single,
                   ByVal oldHeight As Single,
                   ByVal newX As Single,
                   ByVal newY As Single,
                   ByVal newWidth As Single,
                   ByVal newHeight As Single,
                   ByVal refreshAction As Action)
        _editorManager = editorManager
        _rectangleId = rectangleId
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
            Return Tr("Edit rectangle")
        End Get
    End Property

    ''' <summary>
    ''' With old values (10, 20, 100, 50) and new values (15, 20, 120, 50), Redo sets X to 15 and
    ''' Width to 120, and Undo restores 10 and 100.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        ApplyGeometry(_oldX, _oldY, _oldWidth, _oldHeight)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        ApplyGeometry(_newX, _newY, _newWidth, _newHeight)
    End Sub

    ''' <summary>
    ''' Returns early without marking or refreshing only when the manager, the document or the page
    ''' is missing.
    ''' </summary>
    Private Sub ApplyGeometry(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then
            Return
        End If

        ' Stops at the first RectangleObject with a matching Id; objects of other types and other
        ' Ids are skipped.
        For Each obj In page.Objects
            Dim rect = TryCast(obj, RectangleObject)
            If rect Is Nothing OrElse rect.Id <> _rectangleId Then
                Continue For
            End If

            rect.X = x
            rect.Y = y
            rect.Width = width
            rect.Height = height

            Exit For
        Next

        ' Reached even when no rectangle matched, so a page that exists is enough for the document
        ' to be flagged as modified and for the callback to run.
        If _editorManager.Document IsNot Nothing Then
            _editorManager.Document.IsModified = True
        End If

        If _refreshAction IsNot Nothing Then
            _refreshAction()
        End If
    End Sub
End Class
