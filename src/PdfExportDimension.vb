''' <summary>
''' Pairs a dimension object with a page index and an object id.
''' </summary>
Public Class PdfExportDimension
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property Dimension As DimensionObject
End Class
