''' <summary>Manages Undo/Redo history using the Command pattern.</summary>
Public Class UndoRedoManager

    ''' <summary>Represents a single entry in the undo/redo history.</summary>
    Private Class CommandEntry
        Public Property Command As IEditorCommand
        Public Property BeforeStateId As Integer
        Public Property AfterStateId As Integer
    End Class

    Private ReadOnly _undoStack As New Stack(Of CommandEntry)()
    Private ReadOnly _redoStack As New Stack(Of CommandEntry)()

    ''' <summary>The state ID of the current document state.</summary>
    Private _currentStateId As Integer = 0

    ''' <summary>The state ID that corresponds to the last saved document state.</summary>
    Private _savedStateId As Integer = 0

    ''' <summary>Monotonically increasing ID to assign to each new state.</summary>
    Private _nextStateId As Integer = 0

    Public Event StateChanged()

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property UndoDescription As String
        Get
            If Not CanUndo Then Return ""
            Dim entry As CommandEntry = _undoStack.Peek()
            Return entry.Command.Description
        End Get
    End Property

    Public ReadOnly Property RedoDescription As String
        Get
            If Not CanRedo Then Return ""
            Dim entry As CommandEntry = _redoStack.Peek()
            Return entry.Command.Description
        End Get
    End Property

    ''' <summary>Returns True if the current document state differs from the last saved state.</summary>
    Public ReadOnly Property IsModified As Boolean
        Get
            ' Compares state ids rather than stack depth, so undoing back to the saved state
            ' reports unmodified and redoing past it reports modified again.
            Return _currentStateId <> _savedStateId
        End Get
    End Property

    ''' <summary>Marks the current state as the saved state.</summary>
    Public Sub MarkSaved()
        _savedStateId = _currentStateId
        RaiseEvent StateChanged()
    End Sub

    ''' <summary>
    ''' Pushes an already-executed command onto the undo stack and clears the redo stack.
    ''' The caller is responsible for executing the command before calling this method.
    ''' </summary>
    Public Sub Push(ByVal command As IEditorCommand)
        ' A Nothing command is ignored without clearing redo or raising StateChanged.
        If command Is Nothing Then Return

        Dim beforeId As Integer = _currentStateId
        ' Ids are never reused until Clear. A command pushed after undoing past the save point
        ' gets a fresh id, and with redo cleared the saved id is unreachable, so the document
        ' reads as modified until MarkSaved.
        _nextStateId += 1
        Dim afterId As Integer = _nextStateId

        Dim entry As New CommandEntry()
        entry.Command = command
        entry.BeforeStateId = beforeId
        entry.AfterStateId = afterId
        _undoStack.Push(entry)

        ' A new command invalidates the redo history
        _redoStack.Clear()
        _currentStateId = afterId
        RaiseEvent StateChanged()
    End Sub

    ''' <summary>Executes the undo operation for the top command.</summary>
    Public Sub Undo()
        If Not CanUndo Then Return
        ' The entry is popped before Command.Undo runs. If that call throws, the entry is in
        ' neither stack and the state id is unchanged.
        Dim cmd As CommandEntry = _undoStack.Pop()
        cmd.Command.Undo()
        _redoStack.Push(cmd)
        _currentStateId = cmd.BeforeStateId
        RaiseEvent StateChanged()
    End Sub

    ''' <summary>Executes the redo operation for the top command on the redo stack.</summary>
    Public Sub Redo()
        If Not CanRedo Then Return
        Dim cmd As CommandEntry = _redoStack.Pop()
        cmd.Command.Redo()
        _undoStack.Push(cmd)
        _currentStateId = cmd.AfterStateId
        RaiseEvent StateChanged()
    End Sub

    ''' <summary>Clears all history and resets the state IDs.</summary>
    Public Sub Clear()
        _undoStack.Clear()
        _redoStack.Clear()
        ' Resetting all three ids to zero leaves IsModified False, so a cleared history counts as
        ' saved.
        _currentStateId = 0
        _savedStateId = 0
        _nextStateId = 0
        RaiseEvent StateChanged()
    End Sub

End Class
