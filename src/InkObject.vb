''' <summary>
''' A freehand ink object stored as strokes of points. CloneStrokes copies the stroke lists, and
''' GetBounds measures the box around every point.
''' </summary>
Public Class InkObject
    Inherits EditorObject

    Public Property Strokes As New List(Of List(Of PointF))()
    Public Property LineColor As Color = Color.Black
    Public Property LineWidth As Single = 2.0F
    Public Property Opacity As Integer = 100

    ''' <summary>True if created by the highlighter tool</summary>
    Public Property IsHighlighter As Boolean = False

    Public Function CloneStrokes() As List(Of List(Of PointF))
        Dim result As New List(Of List(Of PointF))
        For Each stroke In Strokes
            ' PointF is a structure, so the new list holds copies and editing the result never
            ' changes Strokes.
            result.Add(New List(Of PointF)(stroke))
        Next
        Return result
    End Function

    Public Function GetBounds() As RectangleF
        ' The extreme seeds make the first point replace them.
        Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
        For Each stroke In Strokes
            For Each pt In stroke
                minX = Math.Min(minX, pt.X) : minY = Math.Min(minY, pt.Y)
                maxX = Math.Max(maxX, pt.X) : maxY = Math.Max(maxY, pt.Y)
            Next
        Next
        ' With no points, the minimum stays above the maximum; a single point gives a zero-size
        ' rectangle at that point.
        If minX > maxX Then Return RectangleF.Empty
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function
End Class
