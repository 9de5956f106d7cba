''' <summary>
''' Wraps two caller-supplied delegates as an undoable page rotation. Undo and Redo just run them
''' and do nothing when one is Nothing, and the description is passed through Localization.Tr.
''' </summary>
Public Class RotatePageCommand
    Implements IEditorCommand

    Private ReadOnly _undoAction As Action
    Private ReadOnly _redoAction As Action

    Public Sub New(undoAction As Action, redoAction As Action)
        _undoAction = undoAction
        _redoAction = redoAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Localization.Tr("Rotate page")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        _undoAction?.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        _redoAction?.Invoke()
    End Sub
End Class
