''' <summary>
''' Pairs a NoteObject with an ArrowObject through two plain read-write properties with no
''' validation, so either may stay Nothing until it is set.
''' </summary>
Public Class ImportedNote
    Private _Note As NoteObject
    Public Property Note() As NoteObject
        Get
            Return _Note
        End Get
        Set(ByVal value As NoteObject)
            _Note = value
        End Set
    End Property
    Private _Arrow As ArrowObject
    Public Property Arrow() As ArrowObject
        Get
            Return _Arrow
        End Get
        Set(ByVal value As ArrowObject)
            _Arrow = value
        End Set
    End Property
End Class
