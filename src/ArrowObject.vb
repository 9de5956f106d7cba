''' <summary>
''' Holds only the data of an arrow annotation; this class has no drawing or geometry code.
''' </summary>
Public Class ArrowObject
    Inherits EditorObject

    ' EndX and EndY represent the coordinates of the endpoint
    Public Property EndX As Single

    Public Property EndY As Single

    Public Property LineWidth As Single = 2

    ' Arrow head size
    Public Property HeadLength As Single = 10

    Public Property HeadWidth As Single = 5

    Public Property LineColor As Color = Color.Red

    ' Optional owner object
    Public Property OwnerObjectId As Guid?

    Public Property HeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow

End Class
