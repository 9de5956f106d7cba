''' <summary>
''' Carries measurement annotations for PDF export and round-trips them through a flat metadata
''' record. PdfExportMeasure ties a MeasureObject to a page index and object id.
''' MeasureMetadata.FromObject flattens a measure into primitives, with points split into parallel X
''' and Y arrays and the color packed as an ARGB integer. ApplyTo writes such a record back onto a
''' measure, filling in defaults and clamping ranges.
''' </summary>
Public Class PdfExportMeasure
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property Measure As MeasureObject
End Class

Public Class MeasureMetadata
    Public Property Version As Integer = 1
    Public Property Id As Guid
    Public Property Kind As String = "Length"
    Public Property Xs As Single() = Array.Empty(Of Single)()
    Public Property Ys As Single() = Array.Empty(Of Single)()
    Public Property Text As String = ""
    Public Property Description As String = ""
    Public Property TextRotation As Integer = 0
    Public Property LineColor As Integer = Color.FromArgb(0, 90, 200).ToArgb()
    Public Property LineWidth As Single = 1.5F
    Public Property FontSize As Single = 10.0F
    Public Property FillOpacity As Integer = 20
    Public Property ArrowLength As Single = 8.0F
    Public Property ArrowWidth As Single = 3.0F
    Public Property ScaleFactor As Single = 1.0F
    Public Property Unit As String = "mm"
    Public Property Decimals As Integer = 2

    ''' <summary>
    ''' Null Kind, Text, Description and Unit become "Length", "", "" and "mm", and the rotation is
    ''' stored already normalized.
    ''' </summary>
    Public Shared Function FromObject(m As MeasureObject) As MeasureMetadata
        Dim meta As New MeasureMetadata With {.Id = m.Id}
        meta.Kind = If(m.Kind, "Length")
        meta.Xs = m.Points.Select(Function(p) p.X).ToArray()
        meta.Ys = m.Points.Select(Function(p) p.Y).ToArray()
        meta.Text = If(m.Text, "")
        meta.Description = If(m.Description, "")
        meta.TextRotation = m.NormalizedTextRotation()
        meta.LineColor = m.LineColor.ToArgb()
        meta.LineWidth = m.LineWidth
        meta.FontSize = m.FontSize
        meta.FillOpacity = m.FillOpacity
        meta.ArrowLength = m.ArrowLength
        meta.ArrowWidth = m.ArrowWidth
        meta.ScaleFactor = m.ScaleFactor
        meta.Unit = If(m.Unit, "mm")
        meta.Decimals = m.Decimals
        Return meta
    End Function

    Public Sub ApplyTo(m As MeasureObject)
        m.Kind = MeasureObject.NormalizeKind(Kind)
        m.Points = New List(Of PointF)()
        Dim xs = If(Me.Xs, Array.Empty(Of Single)())
        Dim ys = If(Me.Ys, Array.Empty(Of Single)())
        ' Pairs only as many points as the shorter array holds, so 3 Xs with 2 Ys restore 2
        ' points.
        For i As Integer = 0 To Math.Min(xs.Length, ys.Length) - 1
            m.Points.Add(New PointF(xs(i), ys(i)))
        Next
        m.Text = If(Me.Text, "")
        m.Description = If(Me.Description, "")
        m.TextRotation = Me.TextRotation
        m.LineColor = Color.FromArgb(Me.LineColor)
        ' From here values are clamped rather than rejected: LineWidth 0 becomes 0.1, FillOpacity
        ' 150 becomes 100, Decimals 7 becomes 4, and a non-positive ScaleFactor falls back to 1.
        m.LineWidth = Math.Max(0.1F, Me.LineWidth)
        m.FontSize = Math.Max(1.0F, Me.FontSize)
        m.FillOpacity = Math.Max(0, Math.Min(100, Me.FillOpacity))
        m.ArrowLength = Math.Max(0.0F, Me.ArrowLength)
        m.ArrowWidth = Math.Max(0.0F, Me.ArrowWidth)
        m.ScaleFactor = If(Me.ScaleFactor > 0.0F, Me.ScaleFactor, 1.0F)
        m.Unit = If(String.IsNullOrWhiteSpace(Me.Unit), "mm", Me.Unit)
        m.Decimals = Math.Max(0, Math.Min(4, Me.Decimals))
        ' Runs last so the bounds are computed from the restored points.
        m.UpdateBounds()
    End Sub
End Class
