''' <summary>
''' Export record of a free arrow on one page: endpoints, width, color, head size and style, with a
''' separate style for a start head that HasStartHead switches on.
''' </summary>
Public Class PdfExportFreeArrow
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property StartX As Single
    Public Property StartY As Single
    Public Property EndX As Single
    Public Property EndY As Single
    Public Property LineWidth As Single
    Public Property HeadLength As Single
    Public Property HeadWidth As Single
    Public Property LineColor As Color
    Public Property HeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow
    Public Property HasStartHead As Boolean = False
    Public Property StartHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow
End Class
