''' <summary>
''' Wraps two delegates as an IEditorCommand: Undo and Redo simply invoke the stored undo and redo
''' actions. Either action may be Nothing, in which case that direction does nothing. The
''' constructor takes the redo action before the undo action, which matters when passing lambdas
''' positionally.
''' </summary>
Public Class DelegateEditorCommand
    Implements IEditorCommand

    Private ReadOnly _description As String
    Private ReadOnly _undoAction As Action
    Private ReadOnly _redoAction As Action

    Public Sub New(description As String, redoAction As Action, undoAction As Action)
        _description = description
        _undoAction = undoAction
        _redoAction = redoAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        If _undoAction IsNot Nothing Then
            _undoAction.Invoke()
        End If
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        If _redoAction IsNot Nothing Then
            _redoAction.Invoke()
        End If
    End Sub
End Class

''' <summary>
''' A DelegateEditorCommand built from undo and redo delegates, or from a list of commands that
''' undo in reverse order and redo in order as one step.
''' </summary>
Public Class DelegateCommand
    Inherits DelegateEditorCommand

    Public Delegate Sub ExecuteDelegate()

    Public Sub New(undoAction As ExecuteDelegate, redoAction As ExecuteDelegate)
        ' This constructor takes undo first and redo second, then hands them to the base in its
        ' redo-then-undo order. The description is left empty.
        MyBase.New("", AddressOf redoAction.Invoke, AddressOf undoAction.Invoke)
    End Sub

    ''' <summary>
    ''' The lambdas capture the list itself rather than a copy. Items added to or removed from it
    ''' later are therefore included when the composite runs.
    ''' </summary>
    Public Sub New(commands As List(Of DelegateCommand))
        MyBase.New("",
                   Sub()
                       For Each part As DelegateCommand In commands
                           part.Redo()
                       Next
                   End Sub,
                   Sub()
                       For i = commands.Count - 1 To 0 Step -1
                           commands(i).Undo()
                       Next
                   End Sub)
    End Sub
End Class
