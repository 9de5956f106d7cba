''' <summary>
''' Plain data holder for one exported image: its page, id, placement box, rotation and raw bytes.
''' </summary>
Public Class PdfExportImage
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single
    Public Property Rotation As Integer
    Public Property ImageData As Byte()
End Class
