Imports System.Drawing

''' <summary>
''' A sticky-note comment pinned to a point in the page.
''' </summary>
Public Class StickyNoteObject
    Inherits EditorObject

    Public Property Text As String = ""
    Public Property NoteColor As Color = Color.FromArgb(255, 210, 0)

    ' Standard PDF /Name icon for export:
    ' Comment, Note, Help, Key, Insert, Check, Circle, NewParagraph.
    Public Property IconName As String = "Comment"

    ''' <summary>
    ''' Gives the point-pinned note a fixed 20 by 20 box, so it has an area on the page.
    ''' </summary>
    Public Sub New()
        Width = 20
        Height = 20
    End Sub

End Class
