''' <summary>
''' Plain data for a box-shaped editor object: position, size, line and fill styling, with IsEllipse
''' as a flag and fill used only when FillEnabled is set.
''' </summary>
Public Class RectangleObject : Inherits EditorObject
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single
    Public Property LineWidth As Single = 2.0F
    Public Property LineColor As System.Drawing.Color = Color.Black
    Public Property FillColor As System.Drawing.Color = Color.LightYellow
    Public Property FillEnabled As Boolean = False
    Public Property FillOpacity As Integer = 25   ' percentage 0-100
    Public Property IsEllipse As Boolean = False
End Class
