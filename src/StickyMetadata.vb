''' <summary>
''' Plain sticky-note snapshot with its position, text, icon name and note color, the color stored
''' as an Integer rather than a Color.
''' </summary>
Public Class StickyMetadata

    Public Property Version As Integer = 1
    Public Property Id As Guid
    Public Property X As Single
    Public Property Y As Single

    Public Property Text As String = ""
    Public Property NoteColor As Integer = &HFFFFD200
    Public Property IconName As String = "Comment"

End Class
