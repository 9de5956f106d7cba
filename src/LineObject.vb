''' <summary>
''' An EditorObject describing a line from start to end coordinates, with width 2 and black colour
''' by default.
''' </summary>
Public Class LineObject
    Inherits EditorObject
    Public Property StartX As Single
    Public Property StartY As Single
    Public Property EndX As Single
    Public Property EndY As Single
    Public Property LineWidth As Single = 2
    Public Property LineColor As System.Drawing.Color = System.Drawing.Color.Black
End Class
