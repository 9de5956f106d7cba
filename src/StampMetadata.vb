''' <summary>
''' Plain snapshot of a stamp, with its position, size (150 by 44 by default), text, optional
''' subtitle and rotation, and its color stored as an Integer rather than a Color.
''' </summary>
Public Class StampMetadata

    Public Property Version As Integer = 1
    Public Property Id As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single = 150
    Public Property Height As Single = 44

    Public Property StampText As String = ""
    Public Property Subtitle As String = ""
    Public Property StampColor As Integer = &HFF008C3C
    Public Property ShowSubtitle As Boolean = True
    Public Property Rotation As Single = 0

End Class
