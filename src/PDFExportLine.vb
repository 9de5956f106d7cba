''' <summary>
''' Export record of a straight line on one page: start and end coordinates, width and color.
''' </summary>
Public Class PdfExportLine
   Public Property PageIndex As Integer
   Public Property ObjectId As Guid
   Public Property StartX As Single
   Public Property StartY As Single
   Public Property EndX As Single
   Public Property EndY As Single
   Public Property LineWidth As Single
   Public Property LineColor As Color
End Class
