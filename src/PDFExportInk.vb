''' <summary>
''' Export record of an ink drawing: page, point strokes, color, line width and opacity.
''' </summary>
Public Class PdfExportInk
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property Strokes As New List(Of List(Of PointF))
    Public Property LineColor As Color
    Public Property LineWidth As Single
    Public Property Opacity As Single = 1.0F
End Class
