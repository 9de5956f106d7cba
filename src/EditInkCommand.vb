''' <summary>
''' Command for editing an existing ink annotation's strokes, color, or width.
''' Stores both old and new strokes for fast undo/redo without reloading the document.
''' </summary>
Public Class EditInkCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _inkId As Guid
    ''' <summary>
    ''' Apply copies every stroke into new lists, so later edits to the live ink never reach these
    ''' snapshots. The outer lists are kept exactly as the caller passed them.
    ''' </summary>
    Private ReadOnly _oldStrokes As List(Of List(Of PointF))
    Private ReadOnly _oldColor As Color
    Private ReadOnly _oldWidth As Single
    Private ReadOnly _newStrokes As List(Of List(Of PointF))
    Private ReadOnly _newColor As Color
    Private ReadOnly _newWidth As Single
    Private ReadOnly _description As String
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager, inkId As Guid,
                   oldStrokes As List(Of List(Of PointF)), oldColor As Color, oldWidth As Single,
                   newStrokes As List(Of List(Of PointF)), newColor As Color, newWidth As Single,
                   description As String, refreshAction As Action)
        _editorManager = editorManager
        _inkId = inkId
        _oldStrokes = oldStrokes
        _oldColor = oldColor
        _oldWidth = oldWidth
        _newStrokes = newStrokes
        _newColor = newColor
        _newWidth = newWidth
        _description = description
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return _description
        End Get
    End Property

    ''' <summary>
    ''' Undo and Redo both go through Apply, one with the old snapshot and one with the new, so they
    ''' stay exact inverses.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        Apply(_oldStrokes, _oldColor, _oldWidth)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Apply(_newStrokes, _newColor, _newWidth)
    End Sub

    Private Sub Apply(strokes As List(Of List(Of PointF)), newLineColor As Color, newLineWidth As Single)
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return
        ' The ink is looked up by Id on each call rather than held by reference. If it is gone or
        ' is not an InkObject, nothing changes, the document is not marked modified and no refresh
        ' happens.
        Dim ink = TryCast(_editorManager.FindObject(_inkId), InkObject)
        If ink Is Nothing Then Return
        ' A fresh outer list plus a copy of each stroke keeps the document from sharing lists with
        ' the snapshots. Undo, Redo, Undo then restores the same points each time.
        ink.Strokes = New List(Of List(Of PointF))()
        For Each stroke In strokes
            ink.Strokes.Add(New List(Of PointF)(stroke))
        Next
        ink.LineColor = newLineColor
        ink.LineWidth = newLineWidth
        ' The document is flagged as modified on undo as well as redo.
        _editorManager.Document.IsModified = True
        _refreshAction?.Invoke()
    End Sub
End Class
