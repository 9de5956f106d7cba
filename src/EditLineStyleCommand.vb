' Stores a line's color and width before and after a style change, and writes the old pair on Undo
' or the new pair on Redo. Each call finds the line again by Id on its page through
' FindCurrentLine, sets both properties and then runs the optional refresh callback. If the line
' is not found, nothing happens.
Imports System.Drawing
Imports TorteNix.Localization

''' <summary>
''' Command to change visual style (color/width) of an existing line.
''' </summary>
Public Class EditLineStyleCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _lineId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldColor As Color
    Private ReadOnly _newColor As Color
    Private ReadOnly _oldWidth As Single
    Private ReadOnly _newWidth As Single
    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' The parameters run old color, old width, new color, new width, while the fields are declared
    ''' with both colors first, so callers must follow this parameter order.
    ''' </summary>
    Public Sub New(ByVal editorManager As EditorDocumentManager,
                   ByVal lineId As Guid,
                   ByVal pageIndex As Integer,
                   ByVal oldColor As Color,
                   ByVal oldWidth As Single,
                   ByVal newColor As Color,
                   ByVal newWidth As Single,
                   ByVal refreshAction As Action)
        _editorManager = editorManager
        _lineId = lineId
        _pageIndex = pageIndex
        _oldColor = oldColor
        _oldWidth = oldWidth
        _newColor = newColor
        _newWidth = newWidth
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Tr("Change line style")
        End Get
    End Property

    ''' <summary>
    ''' Color and width are always written together, so the line can never end up with one old value
    ''' and one new value.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        Dim line = FindCurrentLine()
        If line IsNot Nothing Then
            line.LineColor = _oldColor
            line.LineWidth = _oldWidth
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim line = FindCurrentLine()
        If line IsNot Nothing Then
            line.LineColor = _newColor
            line.LineWidth = _newWidth
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    ''' <summary>
    ''' Same lookup rule as the other edit commands: only the page at _pageIndex is searched, and
    ''' only a LineObject with a matching Id counts.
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
