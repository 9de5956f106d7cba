''' <summary>
''' The pages of a document as a view lays them out. A change made here is applied to the object on
''' its page and that page is drawn again through the view's refresh.
''' </summary>
Public Class EditorPageLayout
    Private ReadOnly _document As EditorDocument
    Private ReadOnly _refreshPage As Action(Of Integer)

    Public Sub New(document As EditorDocument, refreshPage As Action(Of Integer))
        _document = document
        _refreshPage = refreshPage
    End Sub

    ''' <summary>
    ''' Sets the heads of the free arrow with the given Id on the given page and redraws that page.
    ''' An arrow that is not on that page is left alone and nothing is redrawn.
    ''' </summary>
    Public Sub ApplyFreeArrowHeads(pageIndex As Integer, arrowId As Guid, headStyle As ArrowHeadStyle, hasStartHead As Boolean, startHeadStyle As ArrowHeadStyle)
        Dim page = _document?.GetPage(pageIndex)
        If page Is Nothing Then Return
        Dim arrow = page.Objects.OfType(Of FreeArrowObject)().FirstOrDefault(Function(a) a.Id = arrowId)
        If arrow Is Nothing Then Return
        arrow.HeadStyle = headStyle
        arrow.HasStartHead = hasStartHead
        arrow.StartHeadStyle = startHeadStyle
        _refreshPage?.Invoke(pageIndex)
    End Sub
End Class
