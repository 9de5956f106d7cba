' Records a free arrow's line color, line width, head length and head width before and after a
' style edit, and writes one set or the other back on Undo or Redo. Both directions go through
' ApplyStyle, which finds the arrow by Id on its page through FindCurrentArrow, sets all four
' properties and then calls the optional refresh callback. The constructor only stores values, so
' nothing on the arrow changes until Undo or Redo is called.
Imports System.Drawing
Imports TorteNix.Localization

''' <summary>
''' Command to change style (color, line width, head length/width) of a free arrow object.
''' </summary>
Public Class EditFreeArrowStyleCommand
    Implements IEditorCommand

    ''' <summary>
    ''' Used only to reach the current document; the arrow is looked up again on every call instead
    ''' of being held as a reference.
    ''' </summary>
    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _arrowId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldColor As Color
    Private ReadOnly _oldWidth As Single
    Private ReadOnly _oldHeadLength As Single
    Private ReadOnly _oldHeadWidth As Single
    Private ReadOnly _newColor As Color
    Private ReadOnly _newWidth As Single
    Private ReadOnly _newHeadLength As Single
    Private ReadOnly _newHeadWidth As Single
    ''' <summary>
    ''' Optional callback run after a successful change; Nothing skips it.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    Public Sub New(ByVal editorManager As EditorDocumentManager,
                   ByVal arrowId As Guid,
                   ByVal pageIndex As Integer,
                   ByVal oldColor As Color,
                   ByVal oldWidth As Single,
                   ByVal oldHeadLength As Single,
                   ByVal oldHeadWidth As Single,
                   ByVal newColor As Color,
                   ByVal newWidth As Single,
                   ByVal newHeadLength As Single,
                   ByVal newHeadWidth As Single,
                   ByVal refreshAction As Action)
        _editorManager = editorManager
        _arrowId = arrowId
        _pageIndex = pageIndex
        _oldColor = oldColor
        _oldWidth = oldWidth
        _oldHeadLength = oldHeadLength
        _oldHeadWidth = oldHeadWidth
        _newColor = newColor
        _newWidth = newWidth
        _newHeadLength = newHeadLength
        _newHeadWidth = newHeadWidth
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Change arrow style"
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        ApplyStyle(_oldColor, _oldWidth, _oldHeadLength, _oldHeadWidth)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        ApplyStyle(_newColor, _newWidth, _newHeadLength, _newHeadWidth)
    End Sub

    ''' <summary>
    ''' Sets all four values together. If the arrow is not found, nothing is written and the
    ''' callback is not run, so Undo and Redo do nothing.
    ''' </summary>
    Private Sub ApplyStyle(ByVal color As Color, ByVal width As Single, ByVal headLength As Single, ByVal headWidth As Single)
        Dim arrow = FindCurrentArrow()
        If arrow IsNot Nothing Then
            arrow.LineColor = color
            arrow.LineWidth = width
            arrow.HeadLength = headLength
            arrow.HeadWidth = headWidth
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    ''' <summary>
    ''' Searches only the page at _pageIndex and returns the first FreeArrowObject whose Id matches.
    ''' Objects of other types with the same Id are skipped. A missing manager, a missing document
    ''' or an out-of-range page index, for which GetPage returns Nothing, yields Nothing.
    ''' </summary>
    Private Function FindCurrentArrow() As FreeArrowObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim arrow = TryCast(obj, FreeArrowObject)
            If arrow IsNot Nothing AndAlso arrow.Id = _arrowId Then Return arrow
        Next
        Return Nothing
    End Function
End Class
