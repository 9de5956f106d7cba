''' <summary>
''' PDF-space representation of a stamp, used during export.
''' </summary>
Public Class PdfExportStamp
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid

    ' Stamp rectangle in PDF points.
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single

    ' Content
    Public Property StampText As String = ""
    Public Property Subtitle As String = ""
    ''' <summary>
    ''' The default matches StampObject's default color and the green preset.
    ''' </summary>
    Public Property StampColor As Color = Color.FromArgb(0, 140, 60)

    ' Rotation in degrees.
    Public Property Rotation As Single = 0.0F
End Class
