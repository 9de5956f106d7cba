''' <summary>
''' IPdfRenderer over the native pdfium library (SKELETON: members are filled in by issue 3).
''' </summary>
Public Class PdfiumRenderer
    Implements IPdfRenderer

    Public Function Open(filePath As String) As Boolean Implements IPdfRenderer.Open
        Throw New NotImplementedException()
    End Function

    Public Sub Close() Implements IPdfRenderer.Close
    End Sub

    Public ReadOnly Property IsOpen As Boolean Implements IPdfRenderer.IsOpen
    Public ReadOnly Property PageCount As Integer Implements IPdfRenderer.PageCount
    Public ReadOnly Property LastErrorCode As Long

    Public Function GetPageSize(pageIndex As Integer) As SizeF Implements IPdfRenderer.GetPageSize
        Throw New NotImplementedException()
    End Function

    Public Function RenderPage(pageIndex As Integer, zoomFactor As Single) As Bitmap Implements IPdfRenderer.RenderPage
        Throw New NotImplementedException()
    End Function

    Public Function RenderPageRegion(pageIndex As Integer, zoom As Single, region As Rectangle) As Bitmap
        Throw New NotImplementedException()
    End Function

    Public Function RenderPageWithoutText(pageIndex As Integer, zoom As Single) As Bitmap
        Throw New NotImplementedException()
    End Function

    Public Function GetPageCharacters(pageIndex As Integer) As List(Of PdfTextChar)
        Throw New NotImplementedException()
    End Function

    Public Function GetPageLineSegments(pageIndex As Integer, maxSegments As Integer, hiddenLayerKeys As HashSet(Of String)) As List(Of Single())
        Throw New NotImplementedException()
    End Function

    Public Shared Function NormalizeLayerName(name As String) As String
        Throw New NotImplementedException()
    End Function

    Public Function PageRectToVisual(pageIndex As Integer, left As Single, bottom As Single, right As Single, top As Single) As RectangleF
        Throw New NotImplementedException()
    End Function

    Public Function PageToViewRect(pageIndex As Integer, left As Single, top As Single, height As Single, width As Single) As RectangleF
        Throw New NotImplementedException()
    End Function

    Public Shared Function ProbeSecurity(path As String, password As String, ByRef pageCount As Long, ByRef permissions As Long, ByRef revision As Integer, ByRef errorCode As Long) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Shared Function SaveDecryptedCopy(source As String, password As String, target As String, ByRef errorCode As Long) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
