''' <summary>
''' Represents an image object that can be placed on a PDF page
''' </summary>
Public Class ImageObject
    Inherits EditorObject

    ''' <summary>
    ''' X position in points from left edge of page
    ''' </summary>
    Public Property X As Single = 0

    ''' <summary>
    ''' Y position in points from bottom edge of page
    ''' </summary>
    Public Property Y As Single = 0

    ''' <summary>
    ''' Width of the image in points
    ''' </summary>
    Public Property Width As Single = 100

    ''' <summary>
    ''' Height of the image in points
    ''' </summary>
    Public Property Height As Single = 100

    ''' <summary>
    ''' PNG image data stored as bytes
    ''' </summary>
    Public Property ImageData As Byte() = Nothing

    ''' <summary>
    ''' Rotation angle in degrees (0, 90, 180, 270)
    ''' </summary>
    Public Property Rotation As Integer = 0

End Class
