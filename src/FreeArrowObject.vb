''' <summary>
''' Holds the geometry and styling of a freely placed arrow, with two endpoints, a stroke and head
''' dimensions, defaulting to a black line two wide with a closed end head and no start head.
''' </summary>
Public Class FreeArrowObject
    Inherits EditorObject

    Public Property StartX As Single
    Public Property StartY As Single
    Public Property EndX As Single
    Public Property EndY As Single

    Public Property LineWidth As Single = 2
    Public Property LineColor As Color = Color.Black

    Public Property HeadLength As Single = 12
    Public Property HeadWidth As Single = 7
    Public Property HeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow

    Public Property HasStartHead As Boolean = False
    Public Property StartHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow

End Class
