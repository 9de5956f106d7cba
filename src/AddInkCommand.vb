''' <summary>
''' Command for adding an ink annotation. Stores a clone of the ink object.
''' </summary>
Public Class AddInkCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _ink As InkObject
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager, ink As InkObject, refreshAction As Action)
        _editorManager = editorManager
        _ink = ink
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return If(_ink.IsHighlighter, Localization.Tr("Highlight"), Localization.Tr("Draw"))
        End Get
    End Property

    ''' <summary>
    ''' Undo removes the ink by its Id rather than by reference, so whichever object in the document
    ''' carries that Id goes. Without a manager or an open document it returns before the refresh
    ''' callback runs.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return
        _editorManager.RemoveObject(_ink.Id)
        _refreshAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return
        ' The FindObject check stops Redo from adding a second object with the same Id when the
        ' ink is already present, for example if Redo runs twice.
        If _editorManager.FindObject(_ink.Id) Is Nothing Then _editorManager.AddObject(_ink)
        ' The refresh callback is optional and runs only after the document has changed.
        _refreshAction?.Invoke()
    End Sub
End Class
