' Copies a source PDF and writes the editor's objects into it as native PDF annotations: notes,
' lines, ink, arrows, shapes, text, images, markups, dimensions, measures, stamps and sticky
' notes. Each carries its own /AP /N appearance, and several carry custom JSON or flag entries the
' editor reads back. Export opens a PdfReader/PdfStamper pair and walks the parameter collections
' and the Inks, TextMarkups, Dimensions, Measures, Stamps and StickyNotes properties in a fixed
' order. It hands every item, with its page size and /Rotate, to a per-kind Add… method, and each
' of those ends in AddTaggedAnnotation. That method reads the shared _currentObjectId, which
' Export sets before each call, to write /NM, comment metadata and reply notes. After the stamper
' closes, three Normalize passes reopen the written file, rewrite annotation entries into a
' temporary file and copy it back.
Imports System.IO
Imports System.Text.Json
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' The exporter keeps per-call state in _currentObjectId, so two Export calls on one instance must
''' not run at the same time. Some inputs arrive as Export parameters and others through the public
''' collection properties; every source that is Nothing is simply skipped.
''' </summary>
Public Class ITextPdfExporter

    ''' <summary>
    ''' Ink strokes are supplied only through this property, not through an Export parameter; Export
    ''' reads it between the line and free-arrow loops.
    ''' </summary>
    Public Property Inks As IEnumerable(Of PdfExportInk)
    ''' <summary>
    ''' Maps an editor object id to its comment thread. AddTaggedAnnotation calls it only for a
    ''' non-empty id, and any exception it throws is treated as "no comment" rather than stopping
    ''' the export.
    ''' </summary>
    Public Property CommentProvider As Func(Of Guid, DocumentComment)

    ''' <summary>
    ''' Id of the editor object whose annotation is being built right now. Export assigns it just
    ''' before each Add… call and AddTaggedAnnotation reads it afterwards, so the assignment must
    ''' come first. Guid.Empty means no /NM and no comment lookup.
    ''' </summary>
    Private _currentObjectId As Guid = Guid.Empty

    ''' <summary>
    ''' Final step shared by every annotation kind. It tags the annotation with /NM, copies author,
    ''' dates and text from the comment thread, adds it to the 1-based page, and then appends each
    ''' reply as a separate Text annotation linked back by /IRT. Replies are added after the parent,
    ''' so they follow it in the page's /Annots array.
    ''' </summary>
    Private Sub AddTaggedAnnotation(stamper As PdfStamper, annotation As PdfAnnotation, pageNumber As Integer)
        Dim oid As Guid = _currentObjectId
        Dim comment As DocumentComment = Nothing
        If oid <> Guid.Empty AndAlso CommentProvider IsNot Nothing Then
            ' A failing comment provider must not abort a whole export, so any exception
            ' downgrades to "no comment" and the annotation is still written without comment
            ' fields.
            Try
                comment = CommentProvider(oid)
            Catch
                comment = Nothing
            End Try
        End If

        ' Compute a canonical 20x20 pt icon rect for replies (PDF Note icons are 20x20)
        Dim replyRect As Rectangle = Nothing
        ' Reply icons sit at the parent's top-left corner, taken from /Rect whatever corner order
        ' it was stored in. Example: /Rect [100 50 40 80] gives pX 40 and pY 80, so replies occupy
        ' 40,60 to 60,80. If /Rect is missing or short, replyRect stays Nothing and no replies are
        ' exported.
        Dim annotArr As PdfArray = CType(annotation, PdfDictionary).GetAsArray(PdfName.Rect)
        If Not annotArr Is Nothing AndAlso annotArr.Size >= 4 Then
            Dim x1 = annotArr.GetAsNumber(0).FloatValue
            Dim y1 = annotArr.GetAsNumber(1).FloatValue
            Dim x2 = annotArr.GetAsNumber(2).FloatValue
            Dim y2 = annotArr.GetAsNumber(3).FloatValue
            Dim pX = Math.Min(x1, x2)
            Dim pY = Math.Max(y1, y2)
            replyRect = New Rectangle(pX, pY - 20, pX + 20, pY)
        End If

        If oid <> Guid.Empty Then
            ' The GUID is written in "D" form (hyphenated, no braces) as a UTF-16 string. This is
            ' the identity the editor uses to match the annotation back to its object.
            CType(annotation, PdfDictionary).Put(PdfName.Nm, New PdfString(oid.ToString("D"), "UnicodeBig"))
        End If

        If Not comment Is Nothing Then
            ' Author and body are overwritten only when non-empty. A blank comment text therefore
            ' keeps whatever /Contents the Add… method already wrote, such as a dimension's
            ' display text or a sticky note's text.
            If Not String.IsNullOrEmpty(comment.Author) Then CType(annotation, PdfDictionary).Put(PdfName.T, New PdfString(comment.Author, "UnicodeBig"))
            ' Both dates are written whenever a comment exists; ToPdfDate substitutes the current
            ' time for an unset (MinValue) date.
            CType(annotation, PdfDictionary).Put(PdfName.M, New PdfString(ToPdfDate(comment.Modified)))
            CType(annotation, PdfDictionary).Put(New PdfName("CreationDate"), New PdfString(ToPdfDate(comment.Created)))
            If Not String.IsNullOrEmpty(comment.CommentText) Then CType(annotation, PdfDictionary).Put(PdfName.Contents, New PdfString(comment.CommentText, "UnicodeBig"))
        End If

        ' The parent is attached before any reply is built, so the replies reference an annotation
        ' that is already on the page.
        stamper.AddAnnotation(annotation, pageNumber)

        ' Export replies as companion Sticky Note annotations with /IRT and /RT /R.
        If Not comment Is Nothing AndAlso Not comment.Replies Is Nothing AndAlso comment.Replies.Count > 0 AndAlso Not replyRect Is Nothing Then
            ' Every reply points at the same parent via /IRT, and /RT /R marks it as a reply
            ' rather than a grouped annotation, so the thread is flat. Nothing entries and replies
            ' with blank or whitespace text are skipped.
            Dim parentRefForReply = annotation.IndirectReference
            For Each reply As CommentReply In comment.Replies
                If reply Is Nothing OrElse String.IsNullOrWhiteSpace(reply.Text) Then
                    Continue For
                End If

                ' All replies share the same 20x20 rectangle, so they stack exactly on the
                ' parent's top-left corner.
                Dim replyAnnotation = New PdfAnnotation(stamper.Writer, replyRect)
                replyAnnotation.Put(PdfName.Subtype, PdfName.Text)
                replyAnnotation.Put(New PdfName("IRT"), parentRefForReply)
                replyAnnotation.Put(New PdfName("RT"), New PdfName("R"))
                replyAnnotation.Put(PdfName.Name, New PdfName("Comment"))
                ' /Open false keeps the popup closed. F 28 combines the PDF flags Print (4),
                ' NoZoom (8) and NoRotate (16), so the icon prints and keeps its size and upright
                ' orientation when the page is zoomed or rotated.
                replyAnnotation.Put(PdfName.Open, PdfBoolean.PDFFALSE)
                ' A reply without an author still gets an empty /T, so the key is always present
                ' on replies.
                replyAnnotation.Put(PdfName.T, New PdfString(If(reply.Author, ""), "UnicodeBig"))
                replyAnnotation.Put(PdfName.Contents, New PdfString(reply.Text, "UnicodeBig"))
                ' A reply has only a creation time, so the same value fills both /M and
                ' /CreationDate.
                replyAnnotation.Put(PdfName.M, New PdfString(ToPdfDate(reply.Created)))
                replyAnnotation.Put(New PdfName("CreationDate"), New PdfString(ToPdfDate(reply.Created)))
                ' Each reply carries its own GUID as /NM, distinct from the parent's object id.
                replyAnnotation.Put(PdfName.Nm, New PdfString(reply.Id.ToString("D"), "UnicodeBig"))
                replyAnnotation.Put(PdfName.F, New PdfNumber(28))

                ' Reply icons use this fixed RGB colour regardless of the parent annotation's
                ' colour.
                replyAnnotation.Put(PdfName.C, New PdfArray(New Single() {1.0F, 0.82F, 0.0F}))

                stamper.AddAnnotation(replyAnnotation, pageNumber)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a Text (sticky note) annotation as a 20x20 pt icon whose top-left corner is the
    ''' sticky's editor position. On pages rotated 90 or 270 the visible height is the PDF page
    ''' width, hence effH. Example: unrotated page 792 high, sticky at (50, 100), gives pdfY 692 and
    ''' rect 50,672 to 70,692.
    ''' </summary>
    Private Sub AddStickyNoteAnnotation(stamper As PdfStamper, sticky As PdfExportSticky, pageWidth As Single, pageHeight As Single, rotation As Integer)
        ' Normalises any integer rotation to 0..359, including negatives: -90 Mod 360 is -90, plus
        ' 360 is 270, Mod 360 is 270. The same expression recurs in the other Add… methods.
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effH = If(nRot = 90 OrElse nRot = 270, pageWidth, pageHeight)
        Dim pdfY = effH - sticky.Y
        Dim rect As New Rectangle(sticky.X, pdfY - 20, sticky.X + 20, pdfY)

        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, PdfName.Text)
        annotation.Put(PdfName.Contents, New PdfString(If(sticky.Text, ""), "UnicodeBig"))
        ' A blank or whitespace icon name falls back to "Comment"; any other name is written
        ' verbatim as a PDF name.
        annotation.Put(PdfName.Name, New PdfName(If(String.IsNullOrWhiteSpace(sticky.IconName), "Comment", sticky.IconName)))
        annotation.Put(PdfName.Open, PdfBoolean.PDFFALSE)
        annotation.Put(PdfName.F, New PdfNumber(28))
        ' System.Drawing channels (0-255) are scaled to PDF's 0-1 range; for example R 255 becomes
        ' 1.0 and R 51 becomes 0.2.
        annotation.Put(PdfName.C, New PdfArray(New Single() {sticky.NoteColor.R / 255.0F, sticky.NoteColor.G / 255.0F, sticky.NoteColor.B / 255.0F}))
        ' The explicit /AP /N draws the bubble in the note colour, so the icon looks the same
        ' across viewers instead of using each viewer's built-in icon.
        annotation.SetAppearance(PdfName.N, CreateStickyAppearance(stamper, sticky.NoteColor))
        ' Editor page indexes are zero-based, while the stamper's page numbers start at 1.
        AddTaggedAnnotation(stamper, annotation, sticky.PageIndex + 1)
    End Sub

    ''' <summary>
    ''' Turns one markup, made of one or more line rectangles, into a single highlight, underline,
    ''' strikeout or squiggly annotation. Each rectangle is y-flipped against effH, extends a
    ''' running bounding box, and contributes four corners (eight numbers) to /QuadPoints after the
    ''' rotation mapping. /Rect is the union of the y-flipped rectangles.
    ''' </summary>
    Private Sub AddTextMarkupAnnotation(stamper As PdfStamper, markup As PdfExportTextMarkup, pageWidth As Single, pageHeight As Single, rotation As Integer)
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effH = If(nRot = 90 OrElse nRot = 270, pageWidth, pageHeight)
        Dim quadPoints As New List(Of Single)()
        ' The bounds start at the opposite extremes so the first rectangle sets all four. Export
        ' skips markups with no rectangles, so the extremes never reach /Rect unchanged.
        Dim llx As Single = Single.MaxValue, lly As Single = Single.MaxValue
        Dim urx As Single = Single.MinValue, ury As Single = Single.MinValue
        For Each r In markup.Rects
            Dim x1 = r.Left
            Dim x2 = r.Right
            ' Editor y grows downward, so effH minus y gives the upward PDF-style value. Example:
            ' effH 792, Top 100, Bottom 112 gives yt 692 and yb 680, and yt stays the larger
            ' value.
            Dim yt = effH - r.Top
            Dim yb = effH - r.Bottom
            llx = Math.Min(llx, x1)
            urx = Math.Max(urx, x2)
            lly = Math.Min(lly, yb)
            ury = Math.Max(ury, yt)
            ' Q order (PDF): top-left, top-right, bottom-left, bottom-right.
            Dim corners() As PointF = {
                New PointF(x1, yt),
                New PointF(x2, yt),
                New PointF(x1, yb),
                New PointF(x2, yb)
            }
            For Each c In corners
                ' Every corner passes through the same page-rotation mapping used by the other
                ' annotation kinds, with the already flipped y.
                Dim sp = EditorPointToPdfPoint(c.X, c.Y, nRot, pageWidth, pageHeight)
                quadPoints.Add(sp.X)
                quadPoints.Add(sp.Y)
            Next
        Next

        ' Normalize subtype: HighlightText -> Highlight, others passthrough.
        Dim subtype As String = If(markup.Kind = "Underline" OrElse markup.Kind = "StrikeOut" OrElse markup.Kind = "Squiggly", markup.Kind, "Highlight")
        ' Any Kind other than exactly "Underline", "StrikeOut" or "Squiggly" (including Nothing or
        ' "HighlightText") becomes Highlight, so the subtype is always one of four valid names.
        Dim rect As New Rectangle(llx, lly, urx, ury)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, New PdfName(subtype))
        annotation.Put(New PdfName("QuadPoints"), New PdfArray(quadPoints.ToArray()))
        ' F 4 is the PDF Print flag, so the markup appears in printed output; the same value is
        ' used for most annotations in this exporter.
        annotation.Put(PdfName.F, New PdfNumber(4))
        annotation.Put(PdfName.C, New PdfArray(New Single() {markup.MarkupColor.R / 255.0F, markup.MarkupColor.G / 255.0F, markup.MarkupColor.B / 255.0F}))
        AddTaggedAnnotation(stamper, annotation, markup.PageIndex + 1)
    End Sub

    ''' <summary>Export a Dimension as a real PDF /Subtype /Line annotation
    ''' with ISO 32000-1 leader-line entries (/LE, /LL, /LLE, /LLO) for
    ''' native rendering in other viewers.
    ''' The dimension is round-tripped via a custom /QuataViaDim entry holding
    ''' the editor's DimensionMetadata as JSON; native fields stay valid
    ''' so external viewers see a plausible line-with-extensions and text.
    ''' </summary>
    Private Sub AddDimensionAnnotation(stamper As PdfStamper, dimItem As PdfExportDimension, pageWidth As Single, pageHeight As Single, rotation As Integer)
        ' The DimensionGeometry values are in editor space (y down, unrotated). toAnnotPt converts
        ' them to appearance-local coordinates with the origin at the bounds' lower-left and y
        ' pointing up, while /L, /Rect and /LL use page coordinates.
        Dim d = dimItem.Dimension
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effH = If(nRot = 90 OrElse nRot = 270, pageWidth, pageHeight)
        Dim geo = DimensionGeometry.Calculate(d)
        ' Reuse geometry bounds to keep clean bbox handling
        Dim bounds = geo.Bounds
        ' Both sizes are floored at 1 pt, so a degenerate dimension still gets a non-empty
        ' appearance box.
        Dim annotW As Single = Math.Max(1, bounds.Width)
        Dim annotH As Single = Math.Max(1, bounds.Height)
        ' In editor space Bounds.Bottom is the larger y, so bottom minus y flips the axis.
        ' Example: Left 100, Bottom 300, point (120, 280) maps to local (20, 20).
        Dim toAnnotPt As Func(Of PointF, PointF) = Function(p) New PointF(p.X - bounds.Left, bounds.Bottom - p.Y)

        ' Editor Top and Bottom swap roles after flipping. Example: effH 792, Top 250, Bottom 300
        ' gives a PDF vertical range of 492 to 542.
        Dim annotation As New PdfAnnotation(stamper.Writer, New Rectangle(bounds.Left, effH - bounds.Bottom, bounds.Right, effH - bounds.Top))
        annotation.Put(PdfName.Subtype, New PdfName("Line"))
        annotation.Put(PdfName.F, New PdfNumber(4))

        ' /L — line start / end: the first measured point and the end of the
        ' dimension line, converted to PDF coordinates.
        Dim pStartEditor_x = d.P1X, pStartEditor_y = effH - d.P1Y
        ' Both endpoints are flipped against effH and then passed through the rotation mapping.
        ' The start is the measured point P1 itself, not the dimension line's own start D1.
        Dim pEndEditor_x = geo.Q2.X, pEndEditor_y = effH - geo.Q2.Y
        Dim dimStartPdf = EditorPointToPdfPoint(pStartEditor_x, pStartEditor_y, nRot, pageWidth, pageHeight)
        Dim dimEndPdf = EditorPointToPdfPoint(pEndEditor_x, pEndEditor_y, nRot, pageWidth, pageHeight)
        Dim d1Pdf = EditorPointToPdfPoint(geo.D1.X, effH - geo.D1.Y, nRot, pageWidth, pageHeight)
        Dim dx As Double = dimEndPdf.X - dimStartPdf.X, dy As Double = dimEndPdf.Y - dimStartPdf.Y
        ' The 0.0001 floor prevents a division by zero when start and end coincide.
        Dim len = Math.Max(0.0001, Math.Sqrt(dx * dx + dy * dy))
        ' Leader-line length: signed distance from dimension line to extension origins.
        Dim ll As Double = (d1Pdf.X - dimStartPdf.X) * -dy / len + (d1Pdf.Y - dimStartPdf.Y) * dx / len

        annotation.Put(New PdfName("L"), New PdfArray(New Single() {dimStartPdf.X, dimStartPdf.Y, dimEndPdf.X, dimEndPdf.Y}))
        Dim le = New PdfArray()
        ' Both ends use closed arrows, matching the filled triangles drawn in the appearance
        ' below.
        le.Add(New PdfName("ClosedArrow"))
        le.Add(New PdfName("ClosedArrow"))
        annotation.Put(New PdfName("LE"), le)
        annotation.Put(New PdfName("LL"), New PdfNumber(CSng(ll)))
        ' /LLE is the overrun past the dimension line. /LLO is the gap at the measured point,
        ' capped by |Offset| so it never exceeds the offset itself. Example: Offset −8 and
        ' ExtensionGap 2 give 2; Offset 1 and gap 2 give 1.
        annotation.Put(New PdfName("LLE"), New PdfNumber(d.ExtensionOverrun))
        annotation.Put(New PdfName("LLO"), New PdfNumber(Math.Min(Math.Abs(d.Offset), d.ExtensionGap)))
        ' /IT LineDimension together with /Measure marks this as a measuring line for viewers.
        ' /Cap true with /CP Top asks them to show /Contents as a caption above the line.
        annotation.Put(New PdfName("IT"), New PdfName("LineDimension"))
        annotation.Put(New PdfName("Measure"), CreateMeasureDictionary(d))
        annotation.Put(New PdfName("Cap"), PdfBoolean.PDFTRUE)
        annotation.Put(New PdfName("CP"), New PdfName("Top"))
        annotation.Put(PdfName.Contents, New PdfString(d.DisplayText(), "UnicodeBig"))
        Dim c = d.LineColor
        Dim colArr = New PdfArray(New Single() {c.R / 255.0F, c.G / 255.0F, c.B / 255.0F})
        annotation.Put(PdfName.C, colArr)
        ' The interior colour equals the stroke colour, so closed arrowheads are filled in the
        ' line colour by viewers that regenerate the appearance.
        annotation.Put(New PdfName("IC"), New PdfArray(New Single() {c.R / 255.0F, c.G / 255.0F, c.B / 255.0F}))
        Dim bsDict = New PdfDictionary()
        bsDict.Put(PdfName.W, New PdfNumber(d.LineWidth))
        annotation.Put(PdfName.Bs, bsDict)
        ' Preserve round-trip properties that PDF line annotations
        ' do not natively describe.
        annotation.Put(New PdfName("QuataViaDim"), New PdfString(JsonSerializer.Serialize(DimensionMetadata.FromObject(d)), "UnicodeBig"))

        ' Build /AP /N: line segments + arrows + extension lines, drawn in annotation-local coords.
        Dim ap = PdfAppearance.CreateAppearance(stamper.Writer, annotW, annotH)
        ' The form /Matrix rotates the appearance by the page rotation. Rounding cos and sin to
        ' six decimals turns values like cos 90° (about 6e-17) into exact 0, so right-angle
        ' matrices contain clean 0 and ±1 entries.
        Dim angleDeg = nRot
        If angleDeg <> 0 Then
            Dim rad = angleDeg * Math.PI / 180.0
            Dim cos As Single = CSng(Math.Round(Math.Cos(rad), 6))
            Dim sin As Single = CSng(Math.Round(Math.Sin(rad), 6))
            ap.SetMatrix(cos, sin, -sin, cos, 0, 0)
        End If
        ' iTextSharp's SetRgbColorStroke/Fill integer overloads take 0-255 channels directly,
        ' unlike the 0-1 arrays written to /C.
        ap.SetRgbColorStroke(c.R, c.G, c.B)
        ap.SetRgbColorFill(c.R, c.G, c.B)

        ' Extension (overrun) lines first, so the main line draws over them.
        If geo.HasExtensions Then
            ap.SaveState()
            ' Extension lines are drawn at 80% of the main width, never thinner than 0.1 pt, and
            ' dashed 4 on and 3 off. Both segments go into one path with a single Stroke, and
            ' SaveState/RestoreState keeps the dash and width from leaking into the main line.
            ap.SetLineWidth(System.Math.Max(0.1F, d.LineWidth * 0.8F))
            ap.SetLineDash(4, 3, 0)
            For Each seg In New PointF()() {
                New PointF() {geo.Ext1Start, geo.Ext1End},
                New PointF() {geo.Ext2Start, geo.Ext2End}
            }
                Dim a = toAnnotPt(seg(0)), b = toAnnotPt(seg(1))
                ap.MoveTo(a.X, a.Y) : ap.LineTo(b.X, b.Y)
            Next
            ap.Stroke() : ap.RestoreState()
        End If

        ' Main dimension line
        ap.SetLineWidth(System.Math.Max(0.1F, d.LineWidth))
        ' The main line runs from D1 to D2, which are not the /L endpoints; the appearance and the
        ' native /L data describe different point pairs.
        Dim l1 = toAnnotPt(geo.D1), l2 = toAnnotPt(geo.D2)
        ap.MoveTo(l1.X, l1.Y) : ap.LineTo(l2.X, l2.Y) : ap.Stroke()

        ' Arrows (D1 arrow + D2 arrow)
        For Each tri In New PointF()() {geo.Arrow1, geo.Arrow2}
            ' Each arrow is a three-point triangle from the geometry, closed and filled with the
            ' fill colour set above.
            Dim p0 = toAnnotPt(tri(0)), p1 = toAnnotPt(tri(1)), p2 = toAnnotPt(tri(2))
            ap.MoveTo(p0.X, p0.Y) : ap.LineTo(p1.X, p1.Y) : ap.LineTo(p2.X, p2.Y)
            ap.ClosePath() : ap.Fill()
        Next

        ' Text
        Dim txtStr As String = d.DisplayText()
        If txtStr.Length > 0 Then
            ' A standard Helvetica with CP1252 encoding is not embedded, so the PDF carries no
            ' font program for the label.
            Dim bf = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            Dim fs As Single = Math.Max(1, d.FontSize)
            Dim tc = toAnnotPt(geo.TextCenter)
            ' TextUp is an editor-space (y-down) vector, so its Y is negated. The baseline is
            ' moved 0.35 × font size against the up vector so the glyphs sit around TextCenter.
            ' Example: fs 10 and up (0,1) place the baseline 3.5 pt below the centre.
            Dim upX As Single = geo.TextUp.X, upY As Single = -geo.TextUp.Y
            Dim bx = tc.X - upX * fs * 0.35F, by = tc.Y - upY * fs * 0.35F
            ap.BeginText() : ap.SetFontAndSize(bf, fs)
            ' The text angle is negated for the same y-flip, since the editor measures angles in a
            ' y-down frame.
            ap.ShowTextAligned(PdfContentByte.ALIGN_CENTER, txtStr, bx, by, -geo.TextAngle)
            ap.EndText()
        End If

        annotation.SetAppearance(PdfName.N, ap)
        AddTaggedAnnotation(stamper, annotation, dimItem.PageIndex + 1)
    End Sub

    ''' <summary>ISO 32000-1 §12.9 — build /Measure dictionary (Subtype /RL) for a Dimension.</summary>
    Private Shared Function CreateMeasureDictionary(d As DimensionObject) As PdfDictionary
        ' Dimensions go through the same builder as Measures, so both produce identical /Measure
        ' dictionaries for the same unit, scale and decimals.
        Return CreateMeasureDictionary(d.Unit, d.ScaleFactor, d.Decimals)
    End Function

    ''' <summary>Build /Measure for an explicit unit/scale/decimals tuple
    ''' (so Dimension and Measure tools agree on units, scale and precision).</summary>
    Private Shared Function CreateMeasureDictionary(unitValue As String, scaleValue As Single, decimalsValue As Integer) As PdfDictionary
        ' A blank unit becomes "mm". Any unit not listed below also uses the millimetre factor,
        ' but keeps its own name in the labels and ratio string.
        Dim unit = If(String.IsNullOrWhiteSpace(unitValue), "mm", unitValue)
        ' The 1e-6 floor keeps the conversion factor positive even when a zero or negative scale
        ' is stored.
        Dim scale = Math.Max(0.000001, CDbl(scaleValue))
        ' Convert from PDF points to the requested output unit.
        Dim pdfUnitPerPoint As Double
        ' Each factor is output units per PDF point (1/72 inch): 25.4/72 ≈ 0.35278 mm, divided by
        ' 10 for cm and by 1000 for m, and 1/72 for inches. Example: 100 pt at scale 1 in mm gives
        ' 35.28 mm; scale 2 gives 70.56 mm.
        Select Case unit
            Case "cm" : pdfUnitPerPoint = 0.035277777777777776 * scale
            Case "m" : pdfUnitPerPoint = 0.00035277777777777776 * scale
            Case "in" : pdfUnitPerPoint = 0.013888888888888888 * scale
            Case "pt" : pdfUnitPerPoint = scale
            Case Else : pdfUnitPerPoint = 0.35277777777777775 * scale
        End Select

        ' Decimals are clamped to 0..4 and turned into a power of ten that the NumberFormat /D
        ' uses as its precision denominator. Example: 2 gives 100 (hundredths), −1 gives 1 and 7
        ' gives 10000.
        Dim factorDenom As Integer = CInt(Math.Pow(10, CDbl(Math.Max(0, Math.Min(4, decimalsValue)))))
        ' Each NumberFormat array holds one entry: /U is the label, /C the multiplier, /D the
        ' precision from factorDenom, and /F /D requests decimal display.
        Dim makeNf As Func(Of String, Double, PdfArray) =
            Function(u As String, factor As Double) As PdfArray
                Dim nf = New PdfDictionary(New PdfName("NumberFormat"))
                nf.Put(New PdfName("U"), New PdfString(u))
                nf.Put(New PdfName("C"), New PdfNumber(factor))
                nf.Put(New PdfName("D"), New PdfNumber(factorDenom))
                nf.Put(New PdfName("F"), New PdfName("D"))
                Dim arr = New PdfArray() : arr.Add(nf) : Return arr
            End Function

        Dim m = New PdfDictionary(New PdfName("Measure"))
        m.Put(PdfName.Subtype, New PdfName("RL"))
        ' /R is the human-readable scale ratio in invariant culture, with up to three decimals.
        ' Example: unit "cm" and scale 2.5 give "1 cm = 2.5 cm".
        Dim ratio As String = "1 " & unit & " = " & scale.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " " & unit
        m.Put(New PdfName("R"), New PdfString(ratio))
        ' Only /X carries the point-to-unit conversion. /D (distance) and /A (area) apply factor 1
        ' to values already converted by /X, and the area label is prefixed with "sq ".
        m.Put(New PdfName("X"), makeNf.Invoke(unit, pdfUnitPerPoint)) : m.Put(New PdfName("D"), makeNf.Invoke(unit, 1.0)) : m.Put(New PdfName("A"), makeNf.Invoke("sq " & unit, 1.0))
        Return m
    End Function

    ''' <summary>Export a Measure as a real PDF /Subtype /Polygon (area) or
    ''' /PolyLine annotation carrying the editor's measurement metadata
    ''' as custom /QuataViaMeas (JSON). The visible geometry uses native PDF
    ''' vertices; the appearance adds point markers and labels.
    ''' </summary>
    Private Sub AddMeasureAnnotation(stamper As PdfStamper, measureItem As PdfExportMeasure, pageWidth As Single, pageHeight As Single, rotation As Integer)
        Dim m = measureItem.Measure
        ' Count measures need one point and all others at least two. With fewer points, or no
        ' Measure, the method returns and no annotation is written for that item.
        If m Is Nothing OrElse m.Points.Count < (If(m.IsCount, 1, 2)) Then
            Return
        End If
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effH = If(nRot = 90 OrElse nRot = 270, pageWidth, pageHeight)
        ' The editor-space bounds drive /Rect, the form size and the local transform in the same
        ' way as for dimensions.
        Dim bounds = m.GetRectangle()
        Dim annotW As Single = Math.Max(1, bounds.Width)
        Dim annotH As Single = Math.Max(1, bounds.Height)
        Dim toAnnotPt As Func(Of PointF, PointF) = Function(p) New PointF(p.X - bounds.Left, bounds.Bottom - p.Y)

        Dim annotation As New PdfAnnotation(stamper.Writer, New Rectangle(bounds.Left, effH - bounds.Bottom, bounds.Right, effH - bounds.Top))

        ' Area measures are closed polygons; everything else stays a polyline.
        Dim isClosed As Boolean = m.IsArea AndAlso m.Points.Count >= 3
        ' verts is the path drawn in the appearance and startPoints becomes the native /Vertices.
        ' Both start as the raw points; four-point measures replace them below.
        Dim verts As New List(Of PointF)(m.Points)
        Dim innerSets As List(Of PointF()) = Nothing
        Dim innerHoles As New List(Of PointF())
        Dim startPoints As New List(Of PointF)(m.Points)
        If m.IsCount AndAlso startPoints.Count = 1 Then
            startPoints.Add(startPoints(0))  ' degenerate segment creates a visible clickable point marker
        End If

        ' Four-point measures draw generated geometry: the first set is the outer outline and the
        ' remaining sets are inner paths drawn with it. innerSets holds the arrowhead triangles
        ' used further down. If GetGraphic fails or returns no sets, no annotation is written.
        If m.UsesFourPoints Then
            Dim graphicsSets As List(Of PointF()) = Nothing
            If Not m.GetGraphic(graphicsSets, innerSets) OrElse graphicsSets.Count = 0 Then
                Return
            End If
            verts = New List(Of PointF)(graphicsSets(0))
            For i = 1 To graphicsSets.Count - 1
                innerHoles.Add(graphicsSets(i))
            Next
            ' Angle measures expose their first three raw points as vertices. Other four-point
            ' kinds expose only the first two points of the generated outline.
            startPoints = If(m.IsAngle,
                New List(Of PointF) From {m.Points(0), m.Points(1), m.Points(2)},
                verts.GetRange(0, 2))
        End If

        ' Polygon is chosen only for area measures with at least three points; a two-point area
        ' measure stays a PolyLine.
        annotation.Put(PdfName.Subtype, New PdfName(If(isClosed, "Polygon", "PolyLine")))
        annotation.Put(PdfName.F, New PdfNumber(4))
        ' /Vertices — array of [x, y] PDF-coord points (absolute page coords).
        Dim verticesArr = New PdfArray()
        For Each v In startPoints
            ' Vertices are absolute page coordinates: y flipped against effH, then rotated. The
            ' appearance, in contrast, uses local coordinates.
            Dim sp = EditorPointToPdfPoint(v.X, effH - v.Y, nRot, pageWidth, pageHeight)
            verticesArr.Add(New PdfNumber(sp.X)) : verticesArr.Add(New PdfNumber(sp.Y))
        Next
        annotation.Put(New PdfName("Vertices"), verticesArr)
        ' Only distance and area measures get /IT and /Measure; angle and count measures are
        ' written as plain polylines or polygons with their text in /Contents.
        If Not m.IsAngle AndAlso Not m.IsCount Then
            annotation.Put(New PdfName("IT"), New PdfName(If(isClosed, "PolygonDimension", "PolyLineDimension")))
            annotation.Put(New PdfName("Measure"), CreateMeasureDictionary(m.Unit, m.ScaleFactor, m.Decimals))
        End If
        annotation.Put(PdfName.Contents, New PdfString(m.DisplayText(), "UnicodeBig"))
        Dim col = m.LineColor
        annotation.Put(PdfName.C, New PdfArray(New Single() {col.R / 255.0F, col.G / 255.0F, col.B / 255.0F}))
        Dim mBsDict = New PdfDictionary()
        mBsDict.Put(PdfName.W, New PdfNumber(m.LineWidth))
        annotation.Put(PdfName.Bs, mBsDict)
        ' Complete round-trip payload for fields not represented by PDF 1.7.
        Dim metaJson = JsonSerializer.Serialize(MeasureMetadata.FromObject(m))
        ' The JSON payload holds every measure property, so the editor can rebuild the object from
        ' this entry alone.
        annotation.Put(New PdfName("QuataViaMeas"), New PdfString(metaJson, "UnicodeBig"))

        ' Build /AP /N: line/polygon + point markers + label.
        Dim ap = PdfAppearance.CreateAppearance(stamper.Writer, annotW, annotH)
        ' Same rounded rotation matrix as for dimensions, rotating the form by the page rotation.
        Dim angleDeg = nRot
        If angleDeg <> 0 Then
            Dim rad = angleDeg * Math.PI / 180.0
            Dim cos As Single = CSng(Math.Round(Math.Cos(rad), 6))
            Dim sin As Single = CSng(Math.Round(Math.Sin(rad), 6))
            ap.SetMatrix(cos, sin, -sin, cos, 0, 0)
        End If
        Dim c = m.LineColor
        ' Transform every editor-point into annot-local coords once.
        Dim localPts(verts.Count - 1) As PointF
        ' The local points come from verts, not startPoints, so a single-point count measure still
        ' has just one marker here.
        For i = 0 To verts.Count - 1
            localPts(i) = toAnnotPt(verts(i))
        Next
        ' Fill body (polygon only, with opacity from metadata).
        If isClosed AndAlso m.FillOpacity > 0 Then
            ' FillOpacity is a 0-100 percentage, clamped and divided by 100 (40 becomes 0.4). The
            ' GState lives inside SaveState/RestoreState, so the translucency does not reach the
            ' outline or the label.
            ap.SaveState()
            Dim gs As New PdfGState()
            gs.FillOpacity = Math.Max(0, Math.Min(100, m.FillOpacity)) / 100.0F
            ap.SetGState(gs)
            ap.SetRgbColorFill(c.R, c.G, c.B)
            ap.MoveTo(localPts(0).X, localPts(0).Y)
            For i = 1 To localPts.Length - 1
                ap.LineTo(localPts(i).X, localPts(i).Y)
            Next
            ap.ClosePath() : ap.Fill()
            ap.RestoreState()
        End If
        ' Outline.
        ap.SetRgbColorStroke(c.R, c.G, c.B)
        ap.SetLineWidth(System.Math.Max(0.1F, m.LineWidth))
        ap.SetLineJoin(1)
        ' Each count point becomes a white disc stroked in the line colour, with its 1-based
        ' number centred in bold at 80% of the font size. The numbering follows the stored point
        ' order.
        If m.IsCount Then
            Dim countFont = BaseFont.CreateFont(BaseFont.HELVETICA_BOLD, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            Dim markerRadius As Single = m.MarkerRadius
            Dim textSize As Single = Math.Max(1, m.FontSize * 0.8F)
            For i = 0 To localPts.Length - 1
                Dim p = localPts(i)
                ap.SetRgbColorFill(255, 255, 255)
                ap.Circle(p.X, p.Y, markerRadius)
                ap.FillStroke()
                ap.SetRgbColorFill(c.R, c.G, c.B)
                ap.BeginText()
                ap.SetFontAndSize(countFont, textSize)
                ap.ShowTextAligned(PdfContentByte.ALIGN_CENTER, (i + 1).ToString(System.Globalization.CultureInfo.InvariantCulture), p.X, p.Y - textSize * 0.35F, 0)
                ap.EndText()
            Next
        Else
            ' Main path (PDF native coords — origin lower-left, Y up).
            ap.MoveTo(localPts(0).X, localPts(0).Y)
            For i = 1 To localPts.Length - 1
                ap.LineTo(localPts(i).X, localPts(i).Y)
            Next
            If isClosed Then ap.ClosePath()
            For Each hole In innerHoles
                If hole.Length >= 2 Then
                    Dim annotHole = toAnnotPt(hole(0))
                    ap.MoveTo(annotHole.X, annotHole.Y)
                    For i = 1 To hole.Length - 1
                        Dim annotPoint = toAnnotPt(hole(i))
                        ap.LineTo(annotPoint.X, annotPoint.Y)
                    Next
                End If
            Next
            ap.Stroke()
        End If

        ' Arrowhead triangles use points 0, 1 and 2 of each set as apex and wings and are filled
        ' in the line colour. Circle measures also get a centre cross whose arms are max(3, 0.4 ×
        ' font size); for example font 12 gives 4.8 pt.
        If m.UsesFourPoints AndAlso innerSets IsNot Nothing Then
            ap.SetRgbColorFill(c.R, c.G, c.B)
            For Each arrowSet In innerSets
                Dim apex = toAnnotPt(arrowSet(0))
                Dim left = toAnnotPt(arrowSet(1))
                Dim right = toAnnotPt(arrowSet(2))
                ap.MoveTo(apex.X, apex.Y)
                ap.LineTo(left.X, left.Y)
                ap.LineTo(right.X, right.Y)
                ap.ClosePath()
                ap.Fill()
            Next
            If m.IsCircle Then
                Dim circleCenter As PointF
                Dim circleRadius As Single
                If m.TryGetCircle(circleCenter, circleRadius) Then
                    Dim localCenter = toAnnotPt(circleCenter)
                    Dim centerSize As Single = Math.Max(3.0F, m.FontSize * 0.4F)
                    ap.SetLineWidth(0.5F)
                    ap.MoveTo(localCenter.X - centerSize, localCenter.Y)
                    ap.LineTo(localCenter.X + centerSize, localCenter.Y)
                    ap.MoveTo(localCenter.X, localCenter.Y - centerSize)
                    ap.LineTo(localCenter.X, localCenter.Y + centerSize)
                    ap.Stroke()
                End If
            End If
        End If
        ' Start-point cross markers (skip for area — would clutter polygon body).
        If Not isClosed AndAlso Not m.UsesFourPoints AndAlso Not m.IsCount Then
            ' Open distance polylines get a tick at each end, perpendicular to the first and last
            ' segment. The index pairs give the segment direction: (0,1) at the start and (last,
            ' last−1) at the end. At least two points are guaranteed by the earlier count check.
            Dim checkIndexes As Integer()() = {New Integer() {0, 1}, New Integer() {localPts.Length - 1, localPts.Length - 2}}
            For Each indexPair In checkIndexes
                Dim i0 = indexPair(0), i1 = indexPair(1)
                Dim cdx As Double = localPts(i1).X - localPts(i0).X
                Dim cdy As Double = localPts(i1).Y - localPts(i0).Y
                Dim clen = Math.Sqrt(cdx * cdx + cdy * cdy)
                ' Segments shorter than 0.001 are skipped to avoid dividing by zero. The tick
                ' half-length is max(3, 0.4 × font): a segment along +x with font 10 gives a
                ' vertical tick of ±4.
                If clen > 0.001 Then
                    Dim crossLen = Math.Max(3.0, m.FontSize * 0.4)
                    Dim crossX As Double = -cdy / clen * crossLen
                    Dim crossY As Double = cdx / clen * crossLen
                    ap.MoveTo(CSng(localPts(i0).X - crossX), CSng(localPts(i0).Y - crossY))
                    ap.LineTo(CSng(localPts(i0).X + crossX), CSng(localPts(i0).Y + crossY))
                End If
            Next
            ap.Stroke()
        End If
        ' Label text (angle / perimeter / area).
        Dim mTxtStr As String = m.DisplayText()
        If mTxtStr.Length > 0 Then
            Dim bf = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            Dim fs As Single = Math.Max(1, m.FontSize)
            Dim tw As Single = bf.GetWidthPoint(mTxtStr, fs)
            Dim tcen = toAnnotPt(m.LabelCenter())
            ' LabelAngle is in editor (y-down) degrees, so it is negated for the PDF frame.
            Dim rad = -m.LabelAngle() * Math.PI / 180.0
            Dim cosR As Single = CSng(Math.Round(Math.Cos(rad), 6)), sinR As Single = CSng(Math.Round(Math.Sin(rad), 6))
            ' Rotate around the label center; the white background rotates with the label.
            ap.SaveState()
            ' Translating to the label centre and rotating there lets the background and the text
            ' both be drawn around (0,0) in the new frame.
            ap.ConcatCtm(cosR, sinR, -sinR, cosR, tcen.X, tcen.Y)
            ' Background rect centered on 0,0 in the new local coord frame.
            ap.SaveState()
            Dim gs2 As New PdfGState() : gs2.FillOpacity = 0.85F
            ap.SetGState(gs2)
            ap.SetRgbColorFill(255, 255, 255)
            ' The background is the text width plus 2 pt on each side and 1.2 × font size tall, at
            ' 85% opacity. Example: text width 40 and fs 10 give a box from x −22 to 22 and y −6
            ' to 6.
            ap.Rectangle(-tw / 2 - 2, -fs * 0.6F, tw + 4, fs * 1.2F) : ap.Fill()
            ap.RestoreState()
            ap.SetRgbColorFill(c.R, c.G, c.B)
            ap.BeginText() : ap.SetFontAndSize(bf, fs)
            ' Placing the baseline at −0.35 × font size puts the glyphs around the centre of the
            ' background box.
            ap.ShowTextAligned(PdfContentByte.ALIGN_CENTER, mTxtStr, 0, -fs * 0.35F, 0)
            ap.EndText()
            ap.RestoreState()
        End If

        annotation.SetAppearance(PdfName.N, ap)
        AddTaggedAnnotation(stamper, annotation, measureItem.PageIndex + 1)
    End Sub

    Private Sub AddStampAnnotation(stamper As PdfStamper, stampItem As PdfExportStamp, pageWidth As Single, pageHeight As Single, rotation As Integer)
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effH = If(nRot = 90 OrElse nRot = 270, pageWidth, pageHeight)
        ' Stamps are never smaller than 10 × 8 pt, so a degenerate size still produces a readable
        ' frame. The clamped size is also what goes into the JSON metadata.
        Dim stampW = Math.Max(10.0F, stampItem.Width)
        Dim stampH = Math.Max(8.0F, stampItem.Height)

        ' Geometry: /Rect holds the rotated bounding box, /Rotate the stamp angle
        ' and /AP /N the content.
        Dim localBounds = StampObject.RotatedBounds(stampItem.X, stampItem.Y, stampW, stampH, stampItem.Rotation)
        ' RotatedBounds returns the editor-space box of the rotated stamp. Only its top is
        ' flipped, and the bottom is the top minus the box height.
        Dim rectTop = effH - localBounds.Top
        Dim rectBottom = rectTop - localBounds.Height
        Dim rect As New Rectangle(localBounds.Left, rectBottom, localBounds.Right, rectTop)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, PdfName.STAMP)
        ' /Name is built from a fixed prefix and the object id in "N" form (32 hex digits, no
        ' hyphens).
        annotation.Put(PdfName.Name, New PdfName("#TorteNix" & stampItem.ObjectId.ToString("N")))
        ' /Rotate is clockwise, stampItem.Rotation is CCW -> negate.
        Dim annotRotation = ((CInt(-stampItem.Rotation) Mod 360) + 360) Mod 360
        ' Example: Rotation 30 becomes −30 and then 330. CInt rounds fractional angles, and
        ' /Rotate is written only when non-zero.
        If annotRotation <> 0 Then annotation.Put(New PdfName("Rotate"), New PdfNumber(annotRotation))
        annotation.Put(PdfName.F, New PdfNumber(4))
        annotation.Put(PdfName.C, New PdfArray(New Single() {stampItem.StampColor.R / 255.0F,
                                                             stampItem.StampColor.G / 255.0F,
                                                             stampItem.StampColor.B / 255.0F}))

        ' Stamp state for self-contained PDFs, stored as JSON.
        Dim metadata = New StampMetadata() With {
            .X = stampItem.X,
            .Y = stampItem.Y,
            .Width = stampW,
            .Height = stampH,
            .StampText = If(stampItem.StampText, ""),
            .Subtitle = If(stampItem.Subtitle, ""),
            .StampColor = stampItem.StampColor.ToArgb(),
            .ShowSubtitle = Not String.IsNullOrWhiteSpace(stampItem.Subtitle),
            .Rotation = stampItem.Rotation
        }
        ' The JSON keeps the unrotated size, editor position, colour as ARGB and rotation, which
        ' are needed to rebuild the stamp. ShowSubtitle is derived from whether a subtitle exists.
        annotation.Put(New PdfName("QuataViaStamp"), New PdfString(JsonSerializer.Serialize(metadata), "UnicodeBig"))

        Dim ap = PdfAppearance.CreateAppearance(stamper.Writer, stampW, stampH)
        ' The appearance is rotated by the page rotation minus the stamp rotation. Example: page
        ' 90 and stamp 30 give 60°; the matrix is skipped when the difference is effectively zero.
        Dim renderRad = (nRot - stampItem.Rotation) * Math.PI / 180.0
        If Math.Abs(renderRad) > 0.000001 Then
            Dim cos As Single = CSng(Math.Round(Math.Cos(renderRad), 6))
            Dim sin As Single = CSng(Math.Round(Math.Sin(renderRad), 6))
            ap.SetMatrix(cos, sin, -sin, cos, 0, 0)
        End If

        ' Rounded rectangle: stroke color + fill color (11% alpha).
        Dim col = stampItem.StampColor
        ' The 2.2 pt border is inset by half its width, so the stroke stays inside the form box.
        ' The corner radius is 18% of the shorter side: a 100 × 40 stamp gets 7.2 pt.
        Dim strokeWidth As Single = 2.2F
        Dim inset As Single = strokeWidth / 2.0F
        Dim radius As Single = Math.Min(stampH, stampW) * 0.18F
        Dim gs As New PdfGState()
        gs.FillOpacity = 0.11F
        ap.SaveState()
        ' The translucent fill (11% opacity) is painted inside its own state, so the border stroke
        ' that follows stays fully opaque.
        ap.SetGState(gs)
        ap.SetRgbColorFill(col.R, col.G, col.B)
        ap.RoundRectangle(inset, inset, stampW - 2 * inset, stampH - 2 * inset, radius)
        ap.Fill()
        ap.RestoreState()
        ap.SetLineWidth(strokeWidth)
        ap.SetRgbColorStroke(col.R, col.G, col.B)
        ap.RoundRectangle(inset, inset, stampW - 2 * inset, stampH - 2 * inset, radius)
        ap.Stroke()

        ' Texts.
        Dim hasSubtitle = Not String.IsNullOrWhiteSpace(stampItem.Subtitle)
        Dim boldFont = BaseFont.CreateFont(BaseFont.HELVETICA_BOLD, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
        Dim regularFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
        ' With a subtitle, the main band takes 68% of the content height and the subtitle band
        ' 34%; fonts are 62% of their band, or 55% of the full height without a subtitle. Example:
        ' stampH 40 gives inset 1.1, contentH 37.8 and a main font of 20.79 with no subtitle.
        ' maxTextW leaves 30% of contentH as side margin.
        Dim contentH = stampH - 2 * inset
        Dim maxTextW = Math.Max(1.0F, stampW - 2 * inset - contentH * 0.3F)
        Dim mainSize = If(hasSubtitle, contentH * 0.68F, contentH)
        Dim mainFontSize As Single = Math.Max(1, mainSize * If(hasSubtitle, 0.62F, 0.55F))
        Dim mainText = If(stampItem.StampText, "")
        Dim mainWidth = boldFont.GetWidthPoint(mainText, mainFontSize)
        ' Text wider than the limit is scaled down proportionally, never below 1 pt. Example:
        ' width 120 against a limit of 100 multiplies the font size by 100/120.
        If mainWidth > maxTextW AndAlso mainWidth > 0 Then mainFontSize = Math.Max(1.0F, mainFontSize * maxTextW / mainWidth)
        ' The main text is centred in the top band, with the baseline 0.36 × font size below the
        ' band centre.
        Dim mainY = stampH - inset - mainSize / 2 - mainFontSize * 0.36F
        ap.SetRgbColorFill(col.R, col.G, col.B)
        ap.BeginText()
        ap.SetFontAndSize(boldFont, mainFontSize)
        ap.ShowTextAligned(PdfContentByte.ALIGN_CENTER, mainText, stampW / 2, mainY, 0)

        If hasSubtitle Then
            Dim subSize = contentH * 0.34F
            Dim subFontSize As Single = Math.Max(1, subSize * 0.62F)
            Dim subWidth = regularFont.GetWidthPoint(stampItem.Subtitle, subFontSize)
            If subWidth > maxTextW AndAlso subWidth > 0 Then subFontSize = Math.Max(1.0F, subFontSize * maxTextW / subWidth)
            ' The subtitle band starts 6% of the content height above the bottom inset, and its
            ' baseline uses the same 0.36 offset.
            Dim subY = inset + contentH * 0.06F + subSize / 2 - subFontSize * 0.36F
            ap.SetFontAndSize(regularFont, subFontSize)
            ap.ShowTextAligned(PdfContentByte.ALIGN_CENTER, stampItem.Subtitle, stampW / 2, subY, 0)
        End If
        ' One BeginText/EndText block covers both lines; the subtitle only switches font and size.
        ap.EndText()

        annotation.SetAppearance(PdfName.N, ap)
        AddTaggedAnnotation(stamper, annotation, stampItem.PageIndex + 1)
    End Sub

    ''' <summary>Build a renderer-independent 20x20 pt Sticky Note appearance:
    ''' a speech bubble in the note color with a darker outline and two text lines.</summary>
    Private Shared Function CreateStickyAppearance(stamper As PdfStamper, fillColor As System.Drawing.Color) As PdfAppearance
        Dim ap = PdfAppearance.CreateAppearance(stamper.Writer, 20.0F, 20.0F)
        ' The outline colour is the fill darkened by 90 in each channel, floored at 0. Example:
        ' (255, 230, 100) becomes (165, 140, 10).
        Dim strokeColor = System.Drawing.Color.FromArgb(Math.Max(0, fillColor.R - 90),
                                                        Math.Max(0, fillColor.G - 90),
                                                        Math.Max(0, fillColor.B - 90))

        ' Rounded-rectangle bubble geometry.
        Dim left As Single = 1.2F
        Dim right As Single = 18.8F
        Dim top As Single = 18.4F
        Dim bottom As Single = 5.2F
        Dim radius As Single = 2.4F
        ' 0.5523 is the usual Bézier handle factor (4/3·(√2−1)) for approximating a quarter
        ' circle, applied to the 2.4 pt corner radius.
        Dim curve As Single = radius * 0.5523F

        ap.SetRgbColorFill(fillColor.R, fillColor.G, fillColor.B)
        ap.SetRgbColorStroke(strokeColor.R, strokeColor.G, strokeColor.B)
        ap.SetLineWidth(1.1F)
        ap.SetLineJoin(1)  ' round corners

        ' Outer bubble with rounded corners and small speech tail
        ap.MoveTo(left + radius, top)
        ' The outline runs clockwise from the top edge. The bottom edge is interrupted between x
        ' 9.1 and 5.6 by the tail, whose tip is at (4.7, 1.2) below the bubble body.
        ap.LineTo(right - radius, top)
        ap.CurveTo(right - radius + curve, top, right, top - radius + curve, right, top - radius)
        ap.LineTo(right, bottom + radius)
        ap.CurveTo(right, bottom + radius - curve, right - radius + curve, bottom, right - radius, bottom)
        ap.LineTo(9.1F, bottom)
        ap.LineTo(4.7F, 1.2F)
        ap.LineTo(5.6F, bottom)
        ap.LineTo(left + radius, bottom)
        ap.CurveTo(left + radius - curve, bottom, left, bottom + radius - curve, left, bottom + radius)
        ap.LineTo(left, top - radius)
        ap.CurveTo(left, top - radius + curve, left + radius - curve, top, left + radius, top)
        ' A single close-fill-stroke paints the bubble body in the note colour and the outline in
        ' the darker colour.
        ap.ClosePathFillStroke()

        ' Two text lines
        ap.SetLineWidth(1.25F)
        ' Round caps on the two grey-free lines make them look like text strokes; they are drawn
        ' in the outline colour set above.
        ap.SetLineCap(1)  ' round cap
        ap.MoveTo(5.1F, 13.8F)
        ap.LineTo(14.9F, 13.8F)
        ap.MoveTo(5.1F, 9.8F)
        ap.LineTo(12.6F, 9.8F)
        ap.Stroke()

        Return ap
    End Function

    Private Shared Function ToPdfDate(value As DateTime) As String
        ' An unset DateTime (MinValue) is replaced by the current time. UTC values are converted
        ' to local time, so the offset computed next describes the same clock reading.
        Dim local = If(value = DateTime.MinValue, DateTime.Now, value)
        If local.Kind = DateTimeKind.Utc Then local = local.ToLocalTime()
        Dim utcOffset = TimeZoneInfo.Local.GetUtcOffset(local)
        Dim sign As String = If(utcOffset < TimeSpan.Zero, "-", "+")
        ' Duration drops the sign, which is written separately. Example: an offset of −05:30
        ' yields "-05'30'", giving the PDF date form D:YYYYMMDDHHmmSS±HH'mm'.
        Dim offset As TimeSpan = utcOffset.Duration()
        Return "D:" & local.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) & sign & offset.Hours.ToString("00", System.Globalization.CultureInfo.InvariantCulture) & "'" & offset.Minutes.ToString("00", System.Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' These collections are read by Export alongside its parameters; a collection left as Nothing
    ''' is skipped.
    ''' </summary>
    Public Property StickyNotes As IEnumerable(Of PdfExportSticky)
    Public Property TextMarkups As IEnumerable(Of PdfExportTextMarkup)
    Public Property Stamps As IEnumerable(Of PdfExportStamp)
    Public Property Dimensions As IEnumerable(Of PdfExportDimension)
    Public Property Measures As IEnumerable(Of PdfExportMeasure)

    ''' <summary>Map a coordinate from the editor's y-down, non-rotated page space
    ''' to PDF's y-up user space that honours a non-zero /Rotate.</summary>
    Private Function EditorPointToPdfPoint(x As Single, y As Single, rotation As Integer, pageWidth As Single, pageHeight As Single) As PointF
        ' All page-space conversions in this exporter go through PageGeometry, so they share one
        ' definition of how rotation maps editor points.
        Return PageGeometry.VisualToPdf(x, y, rotation, pageWidth, pageHeight)
    End Function

    Private Sub DrawArrowHead(cb As PdfContentByte, fromX As Single, fromY As Single, toX As Single, toY As Single, arrowLength As Single, arrowWidth As Single, arrowColor As System.Drawing.Color, headStyle As ArrowHeadStyle)
        ' Builds a head at (toX, toY) pointing away from (fromX, fromY). The base lies arrowLength
        ' back along the line, and the wings extend arrowWidth to each side, so the total width is
        ' twice arrowWidth. Example: from (0,0) to (100,0) with length 10 and width 5 gives a base
        ' at (90,0) and wings at (90,5) and (90,−5).
        Dim dx As Double = toX - fromX
        Dim dy As Double = toY - fromY
        Dim len = Math.Sqrt(dx * dx + dy * dy)
        ' Segments shorter than 1 pt get no head, and non-positive sizes fall back to length 10
        ' and width 5.
        If len < 1 Then Return
        If arrowLength <= 0 Then arrowLength = 10
        If arrowWidth <= 0 Then arrowWidth = 5

        Dim ux = dx / len
        Dim uy = dy / len

        Dim baseX = toX - ux * arrowLength
        Dim baseY = toY - uy * arrowLength

        Dim px = -uy
        Dim py = ux

        Dim p1x = CSng(baseX + px * arrowWidth)
        Dim p1y = CSng(baseY + py * arrowWidth)
        Dim p2x = CSng(baseX - px * arrowWidth)
        Dim p2y = CSng(baseY - py * arrowWidth)

        cb.SaveState()
        Try
            ' OpenArrow strokes the two wings through the tip; every other style fills a triangle.
            ' The Finally restores the graphics state, so the arrow colour does not leak into
            ' later drawing even if a call throws.
            Select Case headStyle
                Case ArrowHeadStyle.OpenArrow
                    cb.SetRgbColorStroke(arrowColor.R, arrowColor.G, arrowColor.B)
                    cb.MoveTo(p1x, p1y) : cb.LineTo(toX, toY) : cb.LineTo(p2x, p2y)
                    cb.Stroke()
                Case Else
                    cb.SetRgbColorFill(arrowColor.R, arrowColor.G, arrowColor.B)
                    cb.MoveTo(toX, toY) : cb.LineTo(p1x, p1y) : cb.LineTo(p2x, p2y)
                    cb.LineTo(toX, toY)
                    cb.Fill()
            End Select
        Finally
            cb.RestoreState()
        End Try
    End Sub

    Public Sub Export(sourcePdf As String, outputPdf As String, notes As IEnumerable(Of PdfExportNote), lines As IEnumerable(Of PdfExportLine), freeArrows As IEnumerable(Of PdfExportFreeArrow), rectangles As IEnumerable(Of PdfExportRectangle), texts As IEnumerable(Of PdfExportText), images As IEnumerable(Of PdfExportImage))
        ' Validation runs before anything is opened. The same-file check compares the path strings
        ' case-insensitively, without resolving relative paths.
        If String.IsNullOrWhiteSpace(sourcePdf) Then Throw New ArgumentException(Localization.Pick("No source file specified.", "Geen bronbestand opgegeven."), NameOf(sourcePdf))
        If Not IO.File.Exists(sourcePdf) Then Throw New IO.FileNotFoundException(Localization.Pick("The source PDF file does not exist.", "Het bron-PDF-bestand bestaat niet."), sourcePdf)
        If String.IsNullOrWhiteSpace(outputPdf) Then Throw New ArgumentException(Localization.Pick("No output file specified.", "Geen uitvoerbestand opgegeven."), NameOf(outputPdf))
        If String.Equals(sourcePdf, outputPdf, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(Localization.Pick("Export must go to a different file. Use Save for the editable document.", "Exporteren moet naar een ander bestand. Gebruik Opslaan voor het bewerkbare document."))
        End If

        ' Reader and stamper live outside the Using, so the Finally can close them after an
        ' exception. Both are set to Nothing after a normal close, so the Finally does not close
        ' them twice.
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            reader = New PdfReader(sourcePdf)

            ' FileMode.Create truncates any existing output, and FileShare.None keeps other
            ' processes out of the file while it is written.
            Using fs As New FileStream(outputPdf, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, fs)
                ' Preserve the source page's own /Rotate in the exported bytes so the
                ' exported PDF matches the source page orientation.
                stamper.RotateContents = False

                ' Export editable images first, so later annotations draw on top of them.
                If images IsNot Nothing Then
                    ' Every loop follows the same pattern: skip Nothing items and page indexes
                    ' outside 0..NumberOfPages−1, read that page's size and /Rotate, set
                    ' _currentObjectId, then dispatch. Kinds are appended in loop order, so later
                    ' kinds come after earlier ones in each page's /Annots.
                    For Each img In images
                        If img Is Nothing OrElse img.ImageData Is Nothing OrElse img.ImageData.Length = 0 Then Continue For
                        If img.PageIndex < 0 OrElse img.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = img.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        ' The id must be set before the Add… call, because AddTaggedAnnotation
                        ' reads it at the end of that call.
                        _currentObjectId = img.ObjectId
                        AddEditableImageAnnotation(stamper, img, pageRect.Width, pageRect.Height, pageRotation)
                    Next
                End If

                If notes IsNot Nothing Then
                    For Each n In notes
                        If n Is Nothing Then Continue For
                        If n.PageIndex < 0 OrElse n.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = n.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageWidth = pageRect.Width
                        Dim pageHeight = pageRect.Height
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        _currentObjectId = n.ObjectId
                        AddEditableNoteAnnotation(stamper, n, pageWidth, pageHeight, pageRotation)
                    Next
                End If
                If lines IsNot Nothing Then
                    For Each l In lines
                        If l Is Nothing Then Continue For
                        If l.PageIndex < 0 OrElse l.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = l.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        _currentObjectId = l.ObjectId
                        AddEditableLineAnnotation(stamper, l, pageRect.Width, pageRect.Height, reader.GetPageRotation(pageNumber))
                    Next
                End If
                If Inks IsNot Nothing Then
                    For Each ink In Inks
                        If ink Is Nothing OrElse ink.PageIndex < 0 OrElse ink.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = ink.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        _currentObjectId = ink.ObjectId
                        AddEditableInkAnnotation(stamper, ink, pageRect.Width, pageRect.Height, reader.GetPageRotation(pageNumber))
                    Next
                End If
                If freeArrows IsNot Nothing Then
                    For Each a In freeArrows
                        If a Is Nothing OrElse a.PageIndex < 0 OrElse a.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = a.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        _currentObjectId = a.ObjectId
                        AddEditableFreeArrowAnnotation(stamper, a, pageRect.Width, pageRect.Height, reader.GetPageRotation(pageNumber))
                    Next
                End If
                If rectangles IsNot Nothing Then
                    For Each r In rectangles
                        If r Is Nothing OrElse r.PageIndex < 0 OrElse r.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = r.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        _currentObjectId = r.ObjectId
                        AddEditableRectangleAnnotation(stamper, r, pageRect.Width, pageRect.Height, reader.GetPageRotation(pageNumber))
                    Next
                End If
                ' Export Text annotation objects
                If texts IsNot Nothing Then
                    For Each t In texts
                        If t Is Nothing OrElse t.PageIndex < 0 OrElse t.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = t.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        _currentObjectId = t.ObjectId
                        AddEditableTextAnnotation(stamper, t, pageRect.Width, pageRect.Height, reader.GetPageRotation(pageNumber))
                    Next
                End If

                ' Export Text Markup items (highlight / underline / strikeout / squiggly) so the
                ' export keeps every kind of text markup.
                If TextMarkups IsNot Nothing Then
                    For Each tm In TextMarkups
                        ' Markups without rectangles are skipped here, which
                        ' AddTextMarkupAnnotation relies on for its bounding box.
                        If tm Is Nothing OrElse tm.Rects Is Nothing OrElse tm.Rects.Count = 0 Then Continue For
                        If tm.PageIndex < 0 OrElse tm.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = tm.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        _currentObjectId = tm.ObjectId
                        AddTextMarkupAnnotation(stamper, tm, pageRect.Width, pageRect.Height, pageRotation)
                    Next
                    ' Reset after the loop, so no later code sees a stale id; each following loop
                    ' assigns its own id before every call anyway.
                    _currentObjectId = Guid.Empty
                End If

                ' Export Dimension annotations as real PDF Line annotations with
                ' /LE /LL and an embedded /Measure dictionary (ISO 32000-1 §12.6 / §12.9).
                If Dimensions IsNot Nothing Then
                    For Each dimItem In Dimensions
                        ' Dimension and measure items also require their inner geometry object,
                        ' which the Add… methods dereference without checking.
                        If dimItem Is Nothing OrElse dimItem.Dimension Is Nothing OrElse dimItem.PageIndex < 0 OrElse dimItem.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = dimItem.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        _currentObjectId = dimItem.ObjectId
                        AddDimensionAnnotation(stamper, dimItem, pageRect.Width, pageRect.Height, pageRotation)
                    Next
                    _currentObjectId = Guid.Empty
                End If

                ' Export Measure annotations as real PDF Polygon (area) /
                ' PolyLine (distance) annotations carrying /Measure too.
                If Measures IsNot Nothing Then
                    For Each measureItem In Measures
                        If measureItem Is Nothing OrElse measureItem.Measure Is Nothing OrElse measureItem.PageIndex < 0 OrElse measureItem.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = measureItem.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        _currentObjectId = measureItem.ObjectId
                        AddMeasureAnnotation(stamper, measureItem, pageRect.Width, pageRect.Height, pageRotation)
                    Next
                    _currentObjectId = Guid.Empty
                End If

                ' Export logical Stamp items as PDF Stamp annotations with their
                ' visible frame/text in /AP /N for renderers without custom widgets.
                If Stamps IsNot Nothing Then
                    For Each stampItem In Stamps
                        If stampItem Is Nothing OrElse stampItem.PageIndex < 0 OrElse stampItem.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = stampItem.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        _currentObjectId = stampItem.ObjectId
                        AddStampAnnotation(stamper, stampItem, pageRect.Width, pageRect.Height, pageRotation)
                    Next
                    _currentObjectId = Guid.Empty
                End If

                ' Export sticky notes as PDF text annotations, otherwise comments
                ' are visible after loading the original file but disappear after
                ' an editable Save/Export. Keeping /NM lets the editor recreate
                ' stickies with their durable UUID.
                If StickyNotes IsNot Nothing Then
                    For Each sticky In StickyNotes
                        If sticky Is Nothing OrElse sticky.PageIndex < 0 OrElse sticky.PageIndex >= reader.NumberOfPages Then Continue For
                        Dim pageNumber = sticky.PageIndex + 1
                        Dim pageRect = reader.GetPageSize(pageNumber)
                        Dim pageRotation = reader.GetPageRotation(pageNumber)
                        _currentObjectId = sticky.ObjectId
                        AddStickyNoteAnnotation(stamper, sticky, pageRect.Width, pageRect.Height, pageRotation)
                    Next
                    _currentObjectId = Guid.Empty
                End If

                ' Closing the stamper writes the output file and must happen before the reader is
                ' closed. Setting the variable to Nothing disarms the Finally.
                stamper.Close()
                stamper = Nothing
            End Using
            reader.Close()
            reader = Nothing

            ' The post-passes reopen the finished output, so they run only after the Using has
            ' released the file. Each rewrites it through its own temporary file: callout
            ' rectangles, then plain FreeText rectangles, then image stamp appearances.
            NormalizeFreeTextCalloutRects(outputPdf)
            NormalizeFreeTextTextRects(outputPdf)
            NormalizeImageStampAppearances(outputPdf)
        Finally
            If stamper IsNot Nothing Then
                Try : stamper.Close() : Catch : End Try
            End If
            If reader IsNot Nothing Then
                Try : reader.Close() : Catch : End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the /AP /N of every Stamp marked /QuataViaImage in an outer form that paints the
    ''' original form once with an identity matrix and the same /BBox. The file is replaced only
    ''' when at least one stamp changed.
    ''' </summary>
    Private Sub NormalizeImageStampAppearances(pdfPath As String)
        ' A missing or blank path is ignored silently; there is nothing to rewrite.
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not IO.File.Exists(pdfPath) Then Return

        ' The temporary file sits in the session folder with a fresh GUID in its name, so repeated
        ' or parallel passes on the same output never share a temp path.
        Dim tempPath As String = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_" & IO.Path.GetFileNameWithoutExtension(pdfPath) & "_stampfix_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing
        Dim changed As Boolean = False

        Try
            reader = New PdfReader(pdfPath)
            Using fs As New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, fs)

                For pageNumber As Integer = 1 To reader.NumberOfPages
                    Dim annotsArray = reader.GetPageN(pageNumber).GetAsArray(PdfName.Annots)
                    If annotsArray Is Nothing Then Continue For

                    For index As Integer = 0 To annotsArray.Size - 1
                        Dim annotationDict = annotsArray.GetAsDict(index)
                        If annotationDict Is Nothing Then Continue For
                        ' Only Stamp annotations carrying the /QuataViaImage marker written by
                        ' AddEditableImageAnnotation are rewrapped. The marker is checked for
                        ' presence only, not for its value.
                        If Not PdfName.Stamp.Equals(annotationDict.GetAsName(PdfName.Subtype)) Then Continue For
                        If annotationDict.Get(New PdfName("QuataViaImage")) Is Nothing Then Continue For

                        Dim apDict = annotationDict.GetAsDict(PdfName.Ap)
                        If apDict Is Nothing Then Continue For

                        Dim appearanceRef = TryCast(apDict.Get(PdfName.N), PdfIndirectReference)
                        Dim appearanceStream = TryCast(PdfReader.GetPdfObject(appearanceRef), PrStream)
                        ' The current /AP /N must be an indirect reference to a stream with a
                        ' /BBox; anything else is left unchanged.
                        If appearanceRef Is Nothing OrElse appearanceStream Is Nothing Then Continue For
                        Dim bbox = appearanceStream.GetAsArray(PdfName.Bbox)
                        If bbox Is Nothing Then Continue For

                        ' Wrap the image appearance in an outer form that paints it
                        ' exactly once with an identity matrix.
                        Dim outerStream = New PdfStream(System.Text.Encoding.ASCII.GetBytes("q 1 0 0 1 0 0 cm /FRM Do Q"))
                        ' The new outer form copies the inner form's /BBox and paints the inner
                        ' form, registered as /FRM, once under an identity cm. The inner form's
                        ' own /Matrix still applies inside that Do.
                        outerStream.Put(PdfName.TYPE, PdfName.Xobject)
                        outerStream.Put(PdfName.Subtype, PdfName.Form)
                        outerStream.Put(PdfName.Bbox, New PdfArray(bbox))
                        Dim xobjects = New PdfDictionary()
                        xobjects.Put(New PdfName("FRM"), appearanceRef)
                        Dim resources = New PdfDictionary()
                        resources.Put(PdfName.Xobject, xobjects)
                        outerStream.Put(PdfName.Resources, resources)
                        ' AddToBody writes the outer form as a new object, and /AP /N is repointed
                        ' to it. The inner form stays in the file as the outer form's resource.
                        Dim outerRef = stamper.Writer.AddToBody(outerStream).IndirectReference
                        apDict.Put(PdfName.N, outerRef)
                        changed = True
                    Next
                Next

                stamper.Close()
                stamper = Nothing
            End Using
            reader.Close()
            reader = Nothing

            ' The output is replaced only when at least one stamp changed. The temporary file is
            ' deleted in the Finally either way.
            If changed Then IO.File.Copy(tempPath, pdfPath, True)
        Finally
            If stamper IsNot Nothing Then
                Try : stamper.Close() : Catch : End Try
            End If
            If reader IsNot Nothing Then
                Try : reader.Close() : Catch : End Try
            End If
            Try
                If IO.File.Exists(tempPath) Then IO.File.Delete(tempPath)
            Catch
            End Try
        End Try
    End Sub

    Private Sub NormalizeFreeTextCalloutRects(pdfPath As String)
        ' Rewrites /Rect of every FreeText annotation whose /IT is FreeTextCallout into
        ' lower-left/upper-right order. Example: [200 500 100 400] becomes [100 400 200 500]. The
        ' temporary copy replaces the output even when no annotation needed a change.
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not IO.File.Exists(pdfPath) Then Return

        Dim tempPath As String = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_" & IO.Path.GetFileNameWithoutExtension(pdfPath) & "_rectfix_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            reader = New PdfReader(pdfPath)
            Using fs As New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, fs)

                For pageNumber As Integer = 1 To reader.NumberOfPages
                    Dim annotsArray As PdfArray = reader.GetPageN(pageNumber).GetAsArray(PdfName.Annots)
                    If annotsArray Is Nothing Then Continue For

                    For index As Integer = 0 To annotsArray.Size - 1
                        Dim annotationDict As PdfDictionary = annotsArray.GetAsDict(index)
                        If annotationDict Is Nothing Then Continue For

                        Dim subtype = annotationDict.GetAsName(PdfName.Subtype)
                        If subtype Is Nothing OrElse Not subtype.Equals(PdfName.Freetext) Then Continue For

                        Dim itName = annotationDict.GetAsName(New PdfName("IT"))
                        If itName Is Nothing OrElse Not itName.Equals(New PdfName("FreeTextCallout")) Then Continue For

                        Dim rectArray As PdfArray = annotationDict.GetAsArray(PdfName.Rect)
                        If rectArray Is Nothing OrElse rectArray.Size < 4 Then Continue For

                        ' The corners are read as stored, with no assumption about which pair is
                        ' lower-left; min and max below restore the standard order.
                        Dim a As Single = rectArray.GetAsNumber(0).FloatValue
                        Dim b As Single = rectArray.GetAsNumber(1).FloatValue
                        Dim c As Single = rectArray.GetAsNumber(2).FloatValue
                        Dim d As Single = rectArray.GetAsNumber(3).FloatValue

                        Dim fixedLeft As Single = Math.Min(a, c)
                        Dim fixedBottom As Single = Math.Min(b, d)
                        Dim fixedRight As Single = Math.Max(a, c)
                        Dim fixedTop As Single = Math.Max(b, d)

                        annotationDict.Put(PdfName.Rect, New PdfRectangle(fixedLeft, fixedBottom, fixedRight, fixedTop))
                    Next
                Next

                stamper.Close()
                stamper = Nothing
            End Using
            reader.Close()
            reader = Nothing

            IO.File.Copy(tempPath, pdfPath, True)
        Finally
            If stamper IsNot Nothing Then
                Try : stamper.Close() : Catch : End Try
            End If
            If reader IsNot Nothing Then
                Try : reader.Close() : Catch : End Try
            End If
            If IO.File.Exists(tempPath) Then
                Try : IO.File.Delete(tempPath) : Catch : End Try
            End If
        End Try
    End Sub

    Private Sub NormalizeFreeTextTextRects(pdfPath As String)
        ' Same reordering as the callout pass, but for FreeText annotations whose /IT is missing
        ' or is anything other than FreeTextCallout. Together the two passes cover every FreeText
        ' annotation.
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not IO.File.Exists(pdfPath) Then Return

        Dim tempPath As String = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_" & IO.Path.GetFileNameWithoutExtension(pdfPath) & "_textrectfix_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            reader = New PdfReader(pdfPath)
            Using fs As New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, fs)

                For pageNumber As Integer = 1 To reader.NumberOfPages
                    Dim annotsArray As PdfArray = reader.GetPageN(pageNumber).GetAsArray(PdfName.Annots)
                    If annotsArray Is Nothing Then Continue For

                    For index As Integer = 0 To annotsArray.Size - 1
                        Dim annotationDict As PdfDictionary = annotsArray.GetAsDict(index)
                        If annotationDict Is Nothing Then Continue For

                        Dim subtype = annotationDict.GetAsName(PdfName.Subtype)
                        If subtype Is Nothing OrElse Not subtype.Equals(PdfName.Freetext) Then Continue For

                        Dim itName = annotationDict.GetAsName(New PdfName("IT"))
                        ' Callouts are left to the other pass; a missing /IT counts as a plain
                        ' text box here.
                        If itName IsNot Nothing AndAlso itName.Equals(New PdfName("FreeTextCallout")) Then Continue For

                        Dim rectArray As PdfArray = annotationDict.GetAsArray(PdfName.Rect)
                        If rectArray Is Nothing OrElse rectArray.Size < 4 Then Continue For

                        Dim a As Single = rectArray.GetAsNumber(0).FloatValue
                        Dim b As Single = rectArray.GetAsNumber(1).FloatValue
                        Dim c As Single = rectArray.GetAsNumber(2).FloatValue
                        Dim d As Single = rectArray.GetAsNumber(3).FloatValue

                        Dim fixedLeft As Single = Math.Min(a, c)
                        Dim fixedBottom As Single = Math.Min(b, d)
                        Dim fixedRight As Single = Math.Max(a, c)
                        Dim fixedTop As Single = Math.Max(b, d)

                        annotationDict.Put(PdfName.Rect, New PdfRectangle(fixedLeft, fixedBottom, fixedRight, fixedTop))
                    Next
                Next

                stamper.Close()
                stamper = Nothing
            End Using
            reader.Close()
            reader = Nothing

            IO.File.Copy(tempPath, pdfPath, True)
        Finally
            If stamper IsNot Nothing Then
                Try : stamper.Close() : Catch : End Try
            End If
            If reader IsNot Nothing Then
                Try : reader.Close() : Catch : End Try
            End If
            If IO.File.Exists(tempPath) Then
                Try : IO.File.Delete(tempPath) : Catch : End Try
            End If
        End Try
    End Sub

    Private Sub AddEditableNoteAnnotation(stamper As PdfStamper, note As PdfExportNote, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse note Is Nothing Then Return

        ' On 90 and 270 pages the visible width and height are the PDF height and width, so both
        ' effective sizes swap.
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effPageW As Single, effPageH As Single
        If nRot = 90 OrElse nRot = 270 Then
            effPageW = pageHeight
            effPageH = pageWidth
        Else
            effPageW = pageWidth
            effPageH = pageHeight
        End If

        ' pY is the flipped editor y of the note's top and is therefore the larger PDF value,
        ' while pYTop = pY − h is the smaller one. Example: effH 792, PdfY 100 and height 50 give
        ' pY 692 and pYTop 642.
        Dim pX, w, h, pY, pYTop As Single
        pX = note.PdfX
        w = Math.Max(1.0F, note.PdfWidth)
        h = Math.Max(1.0F, note.PdfHeight)
        pY = effPageH - note.PdfY
        pYTop = pY - h
        Dim rightEdge As Single = pX + w
        ' The box is clamped to the visible page. If nothing of it remains, no annotation is
        ' written and the method returns before any page change.
        pX = Math.Max(0.0F, Math.Min(effPageW, pX)) : rightEdge = Math.Max(0.0F, Math.Min(effPageW, rightEdge))
        pYTop = Math.Max(0.0F, Math.Min(effPageH, pYTop)) : pY = Math.Max(0.0F, Math.Min(effPageH, pY))
        If rightEdge <= pX OrElse pY <= pYTop Then Return
        w = rightEdge - pX : h = pY - pYTop
        Dim rect As New Rectangle(pX, pYTop, rightEdge, pY)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, New PdfName("FreeText"))
        annotation.Put(New PdfName("IT"), New PdfName("FreeTextCallout"))
        ' /Rotate is the page rotation minus the note rotation, kept in 0..359. Example: page 90
        ' and note 0 give 90; page 0 and note 90 give 270.
        Dim noteRot = ((note.Rotation Mod 360) + 360) Mod 360
        Dim annotRot = ((nRot - noteRot) Mod 360 + 360) Mod 360
        annotation.Put(PdfName.Rotate, New PdfNumber(annotRot))
        annotation.Put(New PdfName("QuataViaPadding"), New PdfNumber(Math.Max(0.5F, note.Padding)))
        annotation.Put(PdfName.Contents, New PdfString(If(note.Text, String.Empty), "UnicodeBig"))
        Dim fontSize As Single = Math.Max(4, note.FontSize)
        Dim borderR As Single = note.BorderColor.R / 255.0F
        Dim borderG As Single = note.BorderColor.G / 255.0F
        Dim borderB As Single = note.BorderColor.B / 255.0F
        ' The /DA text colour comes from the border colour, while /DS and /RC use ForeColor.
        ' Invariant culture keeps decimal points in the numbers.
        Dim defaultAppearance As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "/Helv {0} Tf {1} {2} {3} rg", fontSize, borderR, borderG, borderB)
        annotation.Put(New PdfName("DA"), New PdfString(defaultAppearance))
        Dim defaultStyle As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "font-family:'Arial';font-size:{0}pt;color:#{1:X2}{2:X2}{3:X2};font-style:normal;font-weight:normal;", fontSize, note.ForeColor.R, note.ForeColor.G, note.ForeColor.B)
        annotation.Put(New PdfName("DS"), New PdfString(defaultStyle, "UnicodeBig"))
        Dim escapedDefaultText As String = EscapeRichText(If(note.Text, String.Empty))
        ' /RC is an XHTML body with a single paragraph. The note text is escaped first, so
        ' characters like < or & cannot break the markup.
        Dim rich As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "<?xml version=""1.0""?><body xmlns=""http://www.w3.org/1999/xhtml""><p style=""font-family:'Arial';font-size:{0}pt;color:#{1:X2}{2:X2}{3:X2};"">{4}</p></body>", fontSize, note.ForeColor.R, note.ForeColor.G, note.ForeColor.B, escapedDefaultText)
        annotation.Put(New PdfName("RC"), New PdfString(rich, "UnicodeBig"))
        Dim noteBorderStyle As New PdfDictionary()
        noteBorderStyle.Put(PdfName.W, New PdfNumber(1.0F))
        ' PdfName.S serves both as key and as value here: /S /S marks a solid 1 pt border.
        noteBorderStyle.Put(PdfName.S, PdfName.S)
        annotation.Put(New PdfName("BS"), noteBorderStyle)
        Dim bgColorArr As New PdfArray()
        bgColorArr.Add(New PdfNumber(note.BackgroundColor.R / 255.0F))
        bgColorArr.Add(New PdfNumber(note.BackgroundColor.G / 255.0F))
        bgColorArr.Add(New PdfNumber(note.BackgroundColor.B / 255.0F))
        annotation.Put(PdfName.C, bgColorArr)

        ' Calloutline landt op het draagpunt en is beperkt tot het balkvlak.
        Dim targetPdfX As Single = note.TargetPdfX
        Dim targetPdfY As Single = note.TargetPdfY
        Dim centerPdfX As Single = pX + w / 2.0F
        Dim centerPdfY As Single = pYTop + h / 2.0F
        ' Finds where the ray from the box centre towards the target leaves the box. Comparing
        ' |dX|·h with |dY|·w decides between a side edge and the top or bottom. Example: a 100 ×
        ' 50 box centred at the origin with target (200, 50): 10000 > 5000, so the Right edge is
        ' used at y = 50·50/200 = 12.5. A target at the centre leaves boxEdge empty and the point
        ' at the centre.
        Dim dX As Single = targetPdfX - centerPdfX
        Dim dY As Single = targetPdfY - centerPdfY
        Dim boxPdfX As Single = centerPdfX
        Dim boxPdfY As Single = centerPdfY
        Dim boxEdge As String = String.Empty
        If Math.Abs(dX) > 0.001F OrElse Math.Abs(dY) > 0.001F Then
            If Math.Abs(dX) * h > Math.Abs(dY) * w Then
                If dX > 0 Then boxPdfX = rightEdge : boxEdge = "Right" Else boxPdfX = pX : boxEdge = "Left"
                boxPdfY = centerPdfY + dY * (w / 2.0F) / Math.Abs(dX)
            Else
                If dY > 0 Then boxPdfY = pY : boxEdge = "Top" Else boxPdfY = pYTop : boxEdge = "Bottom"
                boxPdfX = centerPdfX + dX * (h / 2.0F) / Math.Abs(dY)
            End If
        End If
        ' The clamp keeps the connection point on the box even with rounding from the slope
        ' division.
        boxPdfX = Math.Max(pX, Math.Min(rightEdge, boxPdfX))
        boxPdfY = Math.Max(pYTop, Math.Min(pY, boxPdfY))

        ' With kneeLength 0 the knee coincides with the box point; the Select only moves it
        ' outward along the chosen edge when a length is set.
        Dim kneeLength As Single = 0.0F
        Dim kneeX As Single = boxPdfX
        Dim kneeY As Single = boxPdfY

        Select Case boxEdge
            Case "Right" : kneeX += kneeLength
            Case "Left" : kneeX -= kneeLength
            Case "Top" : kneeY += kneeLength
            Case "Bottom" : kneeY -= kneeLength
        End Select

        ' Target, knee and box point go through the rotation mapping; the target values are used
        ' as given, in the same space as the box.
        Dim arrowStartEditor = EditorPointToPdfPoint(targetPdfX, targetPdfY, nRot, pageWidth, pageHeight)
        Dim arrowEndEditor = EditorPointToPdfPoint(kneeX, kneeY, nRot, pageWidth, pageHeight)
        Dim calloutLineEndPoint = EditorPointToPdfPoint(boxPdfX, boxPdfY, nRot, pageWidth, pageHeight)

        ' Kant-callout padding moet in het annotation bbox.
        Dim calloutPad As Single = 1.0F
        ' The editor-space bounding box covers the text box, the target and the knee plus 1 pt of
        ' padding, clamped to the visible page.
        Dim bboxLeftEditorX As Single = Math.Min(pX, Math.Min(targetPdfX, kneeX)) - calloutPad
        Dim bboxRightEditorX As Single = Math.Max(rightEdge, Math.Max(targetPdfX, kneeX)) + calloutPad
        Dim bboxBottomEditorY As Single = Math.Min(pYTop, Math.Min(targetPdfY, kneeY)) - calloutPad
        Dim bboxTopEditorY As Single = Math.Max(pY, Math.Max(targetPdfY, kneeY)) + calloutPad
        bboxLeftEditorX = Math.Max(0.0F, Math.Min(effPageW, bboxLeftEditorX))
        bboxRightEditorX = Math.Max(0.0F, Math.Min(effPageW, bboxRightEditorX))
        bboxBottomEditorY = Math.Max(0.0F, Math.Min(effPageH, bboxBottomEditorY))
        bboxTopEditorY = Math.Max(0.0F, Math.Min(effPageH, bboxTopEditorY))

        ' Mapping all four corners and taking min and max gives an axis-aligned PDF box even when
        ' rotation swaps or mirrors the axes.
        Dim bboxBottomLeftPdfPoint = EditorPointToPdfPoint(bboxLeftEditorX, bboxBottomEditorY, nRot, pageWidth, pageHeight)
        Dim bboxBottomRightPdfPoint = EditorPointToPdfPoint(bboxRightEditorX, bboxBottomEditorY, nRot, pageWidth, pageHeight)
        Dim bboxTopRightPdfPoint = EditorPointToPdfPoint(bboxRightEditorX, bboxTopEditorY, nRot, pageWidth, pageHeight)
        Dim bboxTopLeftPdfPoint = EditorPointToPdfPoint(bboxLeftEditorX, bboxTopEditorY, nRot, pageWidth, pageHeight)
        Dim bboxFinalPdfLeftX As Single = Math.Min(Math.Min(bboxBottomLeftPdfPoint.X, bboxBottomRightPdfPoint.X), Math.Min(bboxTopRightPdfPoint.X, bboxTopLeftPdfPoint.X))
        Dim bboxFinalPdfRightX As Single = Math.Max(Math.Max(bboxBottomLeftPdfPoint.X, bboxBottomRightPdfPoint.X), Math.Max(bboxTopRightPdfPoint.X, bboxTopLeftPdfPoint.X))
        Dim bboxFinalPdfBottomY As Single = Math.Min(Math.Min(bboxBottomLeftPdfPoint.Y, bboxBottomRightPdfPoint.Y), Math.Min(bboxTopRightPdfPoint.Y, bboxTopLeftPdfPoint.Y))
        Dim bboxFinalPdfTopY As Single = Math.Max(Math.Max(bboxBottomLeftPdfPoint.Y, bboxBottomRightPdfPoint.Y), Math.Max(bboxTopRightPdfPoint.Y, bboxTopLeftPdfPoint.Y))

        ' /Rect is written from the clamped editor-space values, while /RD and the appearance use
        ' the mapped box computed above.
        Dim bboxAnnotationRect As New PdfRectangle(bboxLeftEditorX, Math.Min(bboxBottomEditorY, bboxTopEditorY), bboxRightEditorX, Math.Max(bboxBottomEditorY, bboxTopEditorY))
        annotation.Put(PdfName.Rect, bboxAnnotationRect)

        ' Tekstvlak in PDF-coordinaten.
        Dim textBottomLeftPdfPoint = EditorPointToPdfPoint(pX, pYTop, nRot, pageWidth, pageHeight)
        Dim textBottomRightPdfPoint = EditorPointToPdfPoint(rightEdge, pYTop, nRot, pageWidth, pageHeight)
        Dim textTopRightPdfPoint = EditorPointToPdfPoint(rightEdge, pY, nRot, pageWidth, pageHeight)
        Dim textTopLeftPdfPoint = EditorPointToPdfPoint(pX, pY, nRot, pageWidth, pageHeight)
        Dim textPdfLeftX As Single = Math.Min(Math.Min(textBottomLeftPdfPoint.X, textBottomRightPdfPoint.X), Math.Min(textTopRightPdfPoint.X, textTopLeftPdfPoint.X))
        Dim textPdfRightX As Single = Math.Max(Math.Max(textBottomLeftPdfPoint.X, textBottomRightPdfPoint.X), Math.Max(textTopRightPdfPoint.X, textTopLeftPdfPoint.X))
        Dim textPdfBottomY As Single = Math.Min(Math.Min(textBottomLeftPdfPoint.Y, textBottomRightPdfPoint.Y), Math.Min(textTopRightPdfPoint.Y, textTopLeftPdfPoint.Y))
        Dim textPdfTopY As Single = Math.Max(Math.Max(textBottomLeftPdfPoint.Y, textBottomRightPdfPoint.Y), Math.Max(textTopRightPdfPoint.Y, textTopLeftPdfPoint.Y))

        ' /RD: afstand tussen bbox en tekstvlak, met kleine inset (beperkt clipping van de native tekst).
        Dim rdInset As Single = 0.5F
        ' Each /RD margin is the distance between the bbox edge and the text box edge minus 0.5,
        ' floored at 0. Example: text left 110 and bbox left 99 give 10.5.
        Dim rdLeft As Single = Math.Max(0.0F, textPdfLeftX - bboxFinalPdfLeftX - rdInset)
        Dim rdBottom As Single = Math.Max(0.0F, textPdfBottomY - bboxFinalPdfBottomY - rdInset)
        Dim rdRight As Single = Math.Max(0.0F, bboxFinalPdfRightX - textPdfRightX - rdInset)
        Dim rdTop As Single = Math.Max(0.0F, bboxFinalPdfTopY - textPdfTopY - rdInset)
        Dim rdArray As New PdfArray()
        rdArray.Add(New PdfNumber(rdLeft))
        rdArray.Add(New PdfNumber(rdBottom))
        rdArray.Add(New PdfNumber(rdRight))
        rdArray.Add(New PdfNumber(rdTop))
        annotation.Put(New PdfName("RD"), rdArray)

        ' CL: draagpunt en aansluitpunt op de box.
        Dim clArray As New PdfArray()
        ' /CL holds two points: the target first, then the box connection point. The knee is not
        ' part of the native callout line.
        clArray.Add(New PdfNumber(arrowStartEditor.X))
        clArray.Add(New PdfNumber(arrowStartEditor.Y))
        clArray.Add(New PdfNumber(calloutLineEndPoint.X))
        clArray.Add(New PdfNumber(calloutLineEndPoint.Y))
        annotation.Put(New PdfName("CL"), clArray)

        Dim calloutHeadStyle = note.ArrowHeadStyle
        If calloutHeadStyle = ArrowHeadStyle.OpenArrow Then
            annotation.Put(New PdfName("LE"), New PdfName("OpenArrow"))
        Else
            annotation.Put(New PdfName("LE"), New PdfName("ClosedArrow"))
        End If
        ' Q 0 requests left-justified text.
        annotation.Put(New PdfName("Q"), New PdfNumber(0))

        Dim apWidth As Single = Math.Max(1.0F, bboxFinalPdfRightX - bboxFinalPdfLeftX)
        Dim apHeight As Single = Math.Max(1.0F, bboxFinalPdfTopY - bboxFinalPdfBottomY)
        Dim appearance As PdfAppearance = PdfAppearance.CreateAppearance(stamper.Writer, apWidth, apHeight)
        ' The appearance origin is the mapped bbox's lower-left corner; every drawing coordinate
        ' below subtracts it.
        Dim apOriginX As Single = bboxFinalPdfLeftX
        Dim apOriginY As Single = bboxFinalPdfBottomY

        ' AP origin moet aansluiten op de bbox.
        Dim apRectLeftX As Single = textPdfLeftX - apOriginX
        Dim apRectBottomY As Single = textPdfBottomY - apOriginY
        Dim apRectRightX As Single = textPdfRightX - apOriginX
        Dim apRectTopY As Single = textPdfTopY - apOriginY
        Dim boxWidthInAppearance As Single = apRectRightX - apRectLeftX
        Dim boxHeightInAppearance As Single = apRectTopY - apRectBottomY

        appearance.SaveState()
        appearance.SetRgbColorFill(note.BackgroundColor.R, note.BackgroundColor.G, note.BackgroundColor.B)
        appearance.Rectangle(apRectLeftX, apRectBottomY, boxWidthInAppearance, boxHeightInAppearance)
        appearance.Fill()
        appearance.RestoreState()
        appearance.SaveState()
        appearance.SetRgbColorStroke(note.BorderColor.R, note.BorderColor.G, note.BorderColor.B)
        appearance.SetLineWidth(1.0F)
        ' Inset by 0.5 pt, the 1 pt border stroke lies fully inside the filled text box.
        appearance.Rectangle(apRectLeftX + 0.5F, apRectBottomY + 0.5F, Math.Max(0.0F, boxWidthInAppearance - 1.0F), Math.Max(0.0F, boxHeightInAppearance - 1.0F))
        appearance.Stroke()
        appearance.RestoreState()

        Dim arrowStartLocalPdfX As Single = arrowStartEditor.X - apOriginX
        Dim arrowStartLocalPdfY As Single = arrowStartEditor.Y - apOriginY
        Dim arrowKneeLocalPdfX As Single = arrowEndEditor.X - apOriginX
        Dim arrowKneeLocalPdfY As Single = arrowEndEditor.Y - apOriginY
        Dim arrowEndLocalPdfX As Single = calloutLineEndPoint.X - apOriginX
        Dim arrowEndLocalPdfY As Single = calloutLineEndPoint.Y - apOriginY
        Dim arrowLineWidth As Single = Math.Max(1.0F, note.ArrowLineWidth)

        appearance.SaveState()
        appearance.SetRgbColorStroke(note.ArrowColor.R, note.ArrowColor.G, note.ArrowColor.B)
        appearance.SetLineWidth(arrowLineWidth)
        appearance.MoveTo(arrowStartLocalPdfX, arrowStartLocalPdfY)
        appearance.LineTo(arrowKneeLocalPdfX, arrowKneeLocalPdfY)
        appearance.LineTo(arrowEndLocalPdfX, arrowEndLocalPdfY)
        appearance.Stroke()
        appearance.RestoreState()

        ' The head sits on the target and points from the knee towards it; with the knee on the
        ' box, that is the direction from the box to the target. The geometry matches
        ' DrawArrowHead, except that the open style here also sets the arrow line width.
        Dim arrowDirectionPdfX As Double = arrowStartLocalPdfX - arrowKneeLocalPdfX
        Dim arrowDirectionPdfY As Double = arrowStartLocalPdfY - arrowKneeLocalPdfY
        Dim arrowDirectionLength As Double = Math.Sqrt(arrowDirectionPdfX * arrowDirectionPdfX + arrowDirectionPdfY * arrowDirectionPdfY)
        ' A target that coincides with the knee has no direction, so no head is drawn.
        ' Non-positive head sizes default to length 10 and width 5.
        If arrowDirectionLength > 0.001 Then
            Dim headLength As Single = note.ArrowHeadLength
            If headLength <= 0 Then headLength = 10.0F
            Dim headWidth As Single = note.ArrowHeadWidth
            If headWidth <= 0 Then headWidth = 5.0F

            Dim forwardX As Double = arrowDirectionPdfX / arrowDirectionLength
            Dim forwardY As Double = arrowDirectionPdfY / arrowDirectionLength
            Dim baseX As Double = arrowStartLocalPdfX - forwardX * headLength
            Dim baseY As Double = arrowStartLocalPdfY - forwardY * headLength
            Dim perpX As Double = -forwardY
            Dim perpY As Double = forwardX

            Dim wing1X As Double = baseX + perpX * headWidth
            Dim wing1Y As Double = baseY + perpY * headWidth
            Dim wing2X As Double = baseX - perpX * headWidth
            Dim wing2Y As Double = baseY - perpY * headWidth

            appearance.SaveState()
            Try
                Select Case note.ArrowHeadStyle
                    Case ArrowHeadStyle.OpenArrow
                        appearance.SetRgbColorStroke(note.ArrowColor.R, note.ArrowColor.G, note.ArrowColor.B)
                        appearance.SetLineWidth(arrowLineWidth)
                        appearance.MoveTo(CSng(wing1X), CSng(wing1Y))
                        appearance.LineTo(arrowStartLocalPdfX, arrowStartLocalPdfY)
                        appearance.LineTo(CSng(wing2X), CSng(wing2Y))
                        appearance.Stroke()
                    Case Else
                        appearance.SetRgbColorFill(note.ArrowColor.R, note.ArrowColor.G, note.ArrowColor.B)
                        appearance.MoveTo(arrowStartLocalPdfX, arrowStartLocalPdfY)
                        appearance.LineTo(CSng(wing1X), CSng(wing1Y))
                        appearance.LineTo(CSng(wing2X), CSng(wing2Y))
                        appearance.LineTo(arrowStartLocalPdfX, arrowStartLocalPdfY)
                        appearance.Fill()
                End Select
            Finally
                appearance.RestoreState()
            End Try
        End If

        ' The text is inset by the padding (at least 0.5 pt) and skipped when nothing remains, for
        ' example a 1 pt box with 0.5 pt padding.
        Dim textPadding As Single = Math.Max(0.5F, note.Padding)
        Dim textLeft As Single = apRectLeftX + textPadding
        Dim textBottom As Single = apRectBottomY + textPadding
        Dim textRight As Single = apRectRightX - textPadding
        Dim textTop As Single = apRectTopY - textPadding
        If textRight > textLeft AndAlso textTop > textBottom Then
            Dim bf As iTextSharp.text.pdf.BaseFont = iTextSharp.text.pdf.BaseFont.CreateFont(iTextSharp.text.pdf.BaseFont.HELVETICA, iTextSharp.text.pdf.BaseFont.CP1252, iTextSharp.text.pdf.BaseFont.NOT_EMBEDDED)
            Dim font As iTextSharp.text.Font = New iTextSharp.text.Font(bf, fontSize, iTextSharp.text.Font.NORMAL)
            Dim phrase As iTextSharp.text.Phrase = New iTextSharp.text.Phrase(If(note.Text, String.Empty), font)

            Dim textRectWidth As Single = textRight - textLeft
            Dim textRectHeight As Single = textTop - textBottom
            Dim ctW As Single = textRectWidth
            Dim ctH As Single = textRectHeight
            appearance.SaveState()
            ' The CTM moves the origin to the corner where rotated text starts and rotates the
            ' axes, with width and height swapped for 90 and 270. Example: a 100 × 40 text area at
            ' 90 becomes a column 40 wide and 100 tall.
            Select Case annotRot
                Case 90
                    ctW = textRectHeight : ctH = textRectWidth
                    appearance.ConcatCtm(0, 1, -1, 0, textRight, textBottom)
                Case 180
                    appearance.ConcatCtm(-1, 0, 0, -1, textRight, textTop)
                Case 270
                    ctW = textRectHeight : ctH = textRectWidth
                    appearance.ConcatCtm(0, -1, 1, 0, textLeft, textTop)
                Case Else
                    appearance.ConcatCtm(1, 0, 0, 1, textLeft, textBottom)
            End Select

            Dim ct As New iTextSharp.text.pdf.ColumnText(appearance)
            ' Leading is 1.15 × font size and text wraps left-aligned inside the rotated column.
            ' Text that does not fit is not drawn, because Go is called only once.
            ct.SetSimpleColumn(phrase, 0, 0, ctW, ctH, fontSize * 1.15F, iTextSharp.text.Element.ALIGN_LEFT)
            ct.Go()

            appearance.RestoreState()
        End If

        annotation.SetAppearance(PdfName.N, appearance)
        ' The Print flag is set after the appearance; AddTaggedAnnotation then adds the annotation
        ' to the 1-based page.
        annotation.Put(PdfName.F, New PdfNumber(4))
        AddTaggedAnnotation(stamper, annotation, note.PageIndex + 1)
    End Sub

    ''' <summary>Export an image object as a PDF Stamp annotation. Its /AP shows
    ''' the image at the right page position for every /Rotate value; the raw
    ''' image bytes are embedded Flate-compressed in /QuataViaImageData together with
    ''' the image rotation so the editor can restore the object.</summary>
    Private Sub AddEditableImageAnnotation(stamper As PdfStamper, imageObject As PdfExportImage, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse imageObject Is Nothing Then Return
        ' Without image bytes there is nothing to embed or draw, so no annotation is written.
        If imageObject.ImageData Is Nothing OrElse imageObject.ImageData.Length = 0 Then Return

        Dim normalizedPageRotation = ((rotation Mod 360) + 360) Mod 360
        Dim effectivePageHeight As Single
        If normalizedPageRotation = 90 OrElse normalizedPageRotation = 270 Then
            effectivePageHeight = pageWidth
        Else
            effectivePageHeight = pageHeight
        End If

        ' Only right angles are kept; any other value (such as 45) is treated as 0.
        Dim normalizedRotation = ((imageObject.Rotation Mod 360) + 360) Mod 360
        If normalizedRotation <> 0 AndAlso normalizedRotation <> 90 AndAlso normalizedRotation <> 180 AndAlso normalizedRotation <> 270 Then
            normalizedRotation = 0
        End If

        ' The appearance turns the opposite way from the stored rotation: 90 becomes 270 and 270
        ' becomes 90.
        Dim appearanceRotation As Integer = ((360 - normalizedRotation) Mod 360)

        Dim visualX As Single = imageObject.X
        Dim visualWidth As Single = Math.Max(1.0F, imageObject.Width)
        Dim visualHeight As Single = Math.Max(1.0F, imageObject.Height)
        ' The editor's top is flipped against the effective height, and the bottom lies one image
        ' height lower in that flipped space.
        Dim localTopPdf As Single = effectivePageHeight - imageObject.Y
        Dim localBottomPdf As Single = localTopPdf - visualHeight
        Dim visualRight As Single = visualX + visualWidth

        ' All four corners are mapped to find the PDF-space bounding box that sizes the appearance
        ' form.
        Dim pdfBottomLeft = EditorPointToPdfPoint(visualX, localBottomPdf, normalizedPageRotation, pageWidth, pageHeight)
        Dim pdfBottomRight = EditorPointToPdfPoint(visualRight, localBottomPdf, normalizedPageRotation, pageWidth, pageHeight)
        Dim pdfTopRight = EditorPointToPdfPoint(visualRight, localTopPdf, normalizedPageRotation, pageWidth, pageHeight)
        Dim pdfTopLeft = EditorPointToPdfPoint(visualX, localTopPdf, normalizedPageRotation, pageWidth, pageHeight)
        Dim bboxLeft = Math.Min(Math.Min(pdfBottomLeft.X, pdfBottomRight.X), Math.Min(pdfTopRight.X, pdfTopLeft.X))
        Dim bboxRight = Math.Max(Math.Max(pdfBottomLeft.X, pdfBottomRight.X), Math.Max(pdfTopRight.X, pdfTopLeft.X))
        Dim bboxBottom = Math.Min(Math.Min(pdfBottomLeft.Y, pdfBottomRight.Y), Math.Min(pdfTopRight.Y, pdfTopLeft.Y))
        Dim bboxTop = Math.Max(Math.Max(pdfBottomLeft.Y, pdfBottomRight.Y), Math.Max(pdfTopRight.Y, pdfTopLeft.Y))
        Dim bboxWidth As Single = Math.Max(1.0F, bboxRight - bboxLeft)
        Dim bboxHeight As Single = Math.Max(1.0F, bboxTop - bboxBottom)

        ' /Rect comes from the unmapped, flipped editor box, while the form size comes from the
        ' mapped corners.
        Dim rect As New Rectangle(visualX, localBottomPdf, visualRight, localTopPdf)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, PdfName.STAMP)
        ' The /QuataViaImage marker is what NormalizeImageStampAppearances looks for when it wraps
        ' the appearance.
        annotation.Put(PdfName.Name, New PdfName("#QuataViaImage"))
        annotation.Put(New PdfName("QuataViaImage"), PdfBoolean.PDFTRUE)

        Dim imageStreamObj As New PdfStream(imageObject.ImageData)
        ' The original bytes are kept Flate-compressed in their own stream, which
        ' /QuataViaImageData refers to. NormalizeImageStampAppearances later wraps this
        ' appearance.
        imageStreamObj.FlateCompress()
        ' The image bytes get their own compressed stream, referenced indirectly from the
        ' annotation together with the stored rotation.
        Dim imageStreamRef As PdfIndirectReference = stamper.Writer.AddToBody(imageStreamObj).IndirectReference
        annotation.Put(New PdfName("QuataViaImageData"), imageStreamRef)
        annotation.Put(New PdfName("QuataViaImageRotation"), New PdfNumber(normalizedRotation))
        ' These six values become AddImage's matrix (a, b, c, d, e, f), mapping the unit image
        ' square into the box. With 0 rotation that is (w, 0, 0, h, x, bottom). For 180, corner
        ' (0,0) lands at (x+w, bottom+h) and (1,1) at (x, bottom), so the image is turned within
        ' the same box.
        Dim imageLeft As Single = visualWidth
        Dim imageBottom As Single = 0.0F
        Dim imageRight As Single = 0.0F
        Dim imageTop As Single = visualHeight
        Dim placementLeft As Single = visualX
        Dim placementBottom As Single = localBottomPdf
        Select Case appearanceRotation
            Case 90
                imageLeft = 0.0F : imageBottom = visualHeight : imageRight = -visualWidth : imageTop = 0.0F
                placementLeft = visualX + visualWidth : placementBottom = localBottomPdf
            Case 180
                imageLeft = -visualWidth : imageBottom = 0.0F : imageRight = 0.0F : imageTop = -visualHeight
                placementLeft = visualX + visualWidth : placementBottom = localBottomPdf + visualHeight
            Case 270
                imageLeft = 0.0F : imageBottom = -visualHeight : imageRight = visualWidth : imageTop = 0.0F
                placementLeft = visualX : placementBottom = localBottomPdf + visualHeight
        End Select

        Dim ap = PdfAppearance.CreateAppearance(stamper.Writer, bboxWidth, bboxHeight)
        Dim pdfImg = iTextSharp.text.Image.GetInstance(imageObject.ImageData)
        ap.SaveState()
        ' Concatenated CTMs apply in reverse order. Points are first mapped by the visual-to-PDF
        ' matrix and then shifted by the bbox origin, so an image placed in visual coordinates
        ' lands at its page position inside the form.
        ap.ConcatCtm(1, 0, 0, 1, -bboxLeft, -bboxBottom)
        Dim visualToPdfMatrix = PageGeometry.VisualToPdfMatrix(normalizedPageRotation, pageWidth, pageHeight)
        ap.ConcatCtm(visualToPdfMatrix(0), visualToPdfMatrix(1), visualToPdfMatrix(2), visualToPdfMatrix(3), visualToPdfMatrix(4), visualToPdfMatrix(5))
        ap.AddImage(pdfImg, imageLeft, imageBottom, imageRight, imageTop, placementLeft, placementBottom)
        ap.RestoreState()
        annotation.SetAppearance(PdfName.N, ap)

        annotation.Put(PdfName.F, New PdfNumber(4))
        AddTaggedAnnotation(stamper, annotation, imageObject.PageIndex + 1)
    End Sub

    Private Function GetFreeTextFontResource(fontFamily As String, bold As Boolean, italic As Boolean) As String
        Dim resource As String
        ' The family name is trimmed and lower-cased before matching. Nothing and unknown families
        ' fall back to the Helvetica set, and Symbol and ZapfDingbats ignore bold and italic.
        Select Case If(fontFamily, String.Empty).Trim().ToLowerInvariant()
            Case "times new roman", "times", "times roman"
                If bold AndAlso italic Then
                    resource = "TiBI"
                ElseIf bold Then
                    resource = "TiBo"
                ElseIf italic Then
                    resource = "TiIt"
                Else
                    resource = "TiRo"
                End If
            Case "courier new", "courier"
                If bold AndAlso italic Then
                    resource = "CoBO"
                ElseIf bold Then
                    resource = "CoBo"
                ElseIf italic Then
                    resource = "CoOb"
                Else
                    resource = "Cour"
                End If
            Case "symbol"
                resource = "Symb"
            Case "zapf dingbats", "zapfdingbats"
                resource = "ZaDb"
            Case Else
                If bold AndAlso italic Then
                    resource = "HeBO"
                ElseIf bold Then
                    resource = "HeBo"
                ElseIf italic Then
                    resource = "HeOb"
                Else
                    resource = "Helv"
                End If
        End Select
        Return resource
    End Function

    Private Function EscapeRichText(value As String) As String
        If value Is Nothing Then Return String.Empty
        ' & is replaced first, so the entities produced by the later replacements are not escaped
        ' again. Example: "a<b&c" becomes "a&lt;b&amp;c".
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    Private Sub AddEditableTextAnnotation(stamper As PdfStamper, textObject As PdfExportText, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse textObject Is Nothing Then Return

        ' Like the note export, the effective height and width swap on 90 and 270 pages; the text
        ' box is given in the visible page's frame.
        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effectivePageHeight As Single
        If nRot = 90 OrElse nRot = 270 Then
            effectivePageHeight = pageWidth
        Else
            effectivePageHeight = pageHeight
        End If
        Dim effectivePageWidth As Single
        Select Case nRot
            Case 90, 270 : effectivePageWidth = pageHeight
            Case Else : effectivePageWidth = pageWidth
        End Select

        Dim visualX As Single = textObject.X
        Dim visualTopPdf As Single = effectivePageHeight - textObject.Y
        Dim visualWidth As Single = Math.Max(1.0F, textObject.Width)
        Dim visualHeight As Single = Math.Max(1.0F, textObject.Height)
        Dim visualBottomPdf As Single = visualTopPdf - visualHeight
        Dim annotationLeft As Single = visualX
        Dim annotationRight As Single = visualX + visualWidth
        Dim annotationBottom As Single = visualBottomPdf
        Dim annotationTop As Single = visualTopPdf

        ' The box is clamped to the visible page, and a box with no area left produces no
        ' annotation.
        annotationLeft = Math.Max(0.0F, Math.Min(effectivePageWidth, annotationLeft))
        annotationRight = Math.Max(0.0F, Math.Min(effectivePageWidth, annotationRight))
        annotationBottom = Math.Max(0.0F, Math.Min(effectivePageHeight, annotationBottom))
        annotationTop = Math.Max(0.0F, Math.Min(effectivePageHeight, annotationTop))

        If annotationRight <= annotationLeft OrElse annotationTop <= annotationBottom Then Return

        Dim rect As New Rectangle(annotationLeft, annotationBottom, annotationRight, annotationTop)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, New PdfName("FreeText"))
        ' /Rotate is the page rotation minus the text rotation, both normalised through
        ' PageGeometry.
        annotation.Put(PdfName.Rotate, New PdfNumber(PageGeometry.NormalizeRotation(nRot - PageGeometry.NormalizeRotation(textObject.Rotation))))
        annotation.Put(PdfName.Contents, New PdfString(If(textObject.Text, String.Empty), "UnicodeBig"))
        Dim fontSize As Single = Math.Max(1.0F, textObject.FontSize)
        Dim textR As Single = textObject.TextColor.R / 255.0F
        Dim textG As Single = textObject.TextColor.G / 255.0F
        Dim textB As Single = textObject.TextColor.B / 255.0F
        ' /DA uses the short font resource name. /DS and /RC name a CSS family instead, and Symbol
        ' or ZapfDingbats map to Arial there.
        Dim fontResource As String = GetFreeTextFontResource(textObject.FontFamily, textObject.Bold, textObject.Italic)
        Dim defaultAppearance As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "/{0} {1} Tf {2} {3} {4} rg", fontResource, fontSize, textR, textG, textB)
        annotation.Put(New PdfName("DA"), New PdfString(defaultAppearance))
        Dim defaultStyleFamily As String
        Select Case If(textObject.FontFamily, String.Empty).Trim().ToLowerInvariant()
            Case "times new roman", "times", "times roman"
                defaultStyleFamily = "Times New Roman"
            Case "courier new", "courier"
                defaultStyleFamily = "Courier New"
            Case Else
                defaultStyleFamily = "Arial"
        End Select
        Dim defaultStyleItalic As String = If(textObject.Italic, "italic", "normal")
        Dim defaultStyleBold As String = If(textObject.Bold, "bold", "normal")
        Dim defaultStyle As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "font-family:'{0}';font-size:{1}pt;color:#{2:X2}{3:X2}{4:X2};font-style:{5};font-weight:{6};", defaultStyleFamily, fontSize, textObject.TextColor.R, textObject.TextColor.G, textObject.TextColor.B, defaultStyleItalic, defaultStyleBold)
        annotation.Put(New PdfName("DS"), New PdfString(defaultStyle, "UnicodeBig"))
        Dim escapedText As String = EscapeRichText(If(textObject.Text, String.Empty))
        Dim htmlStyleFamily As String = EscapeRichText(defaultStyleFamily)
        Dim rich As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "<?xml version=""1.0""?><body xmlns=""http://www.w3.org/1999/xhtml""><p style=""font-family:'{0}';font-size:{1}pt;color:#{2:X2}{3:X2}{4:X2};font-style:{5};font-weight:{6};text-decoration:{7};"">{8}</p></body>", htmlStyleFamily, fontSize, textObject.TextColor.R, textObject.TextColor.G, textObject.TextColor.B, defaultStyleItalic, defaultStyleBold, If(textObject.Underline, "underline", "none"), escapedText)
        annotation.Put(New PdfName("RC"), New PdfString(rich, "UnicodeBig"))
        ' An enabled border with positive width gets a solid /BS. Otherwise /BS W 0 is written
        ' explicitly, so viewers draw no default border.
        If textObject.BorderEnabled AndAlso textObject.BorderWidth > 0 Then
            Dim bsDict As New PdfDictionary()
            bsDict.Put(PdfName.W, New PdfNumber(textObject.BorderWidth))
            bsDict.Put(PdfName.S, PdfName.S)
            annotation.Put(New PdfName("BS"), bsDict)
        Else
            Dim bsDict As New PdfDictionary()
            bsDict.Put(PdfName.W, New PdfNumber(0))
            annotation.Put(New PdfName("BS"), bsDict)
        End If
        annotation.Put(New PdfName("Q"), New PdfNumber(0))

        ' Vaste RD-inset van 3 pt aan elke kant.
        Dim inset As Single = 3.0F
        Dim rdArray As New PdfArray()
        rdArray.Add(New PdfNumber(inset))
        rdArray.Add(New PdfNumber(inset))
        rdArray.Add(New PdfNumber(inset))
        rdArray.Add(New PdfNumber(inset))
        annotation.Put(New PdfName("RD"), rdArray)

        ' No /AP is built for text objects, so how they look depends on the viewer generating an
        ' appearance from /DA, /DS and /RC.
        annotation.Put(PdfName.F, New PdfNumber(4))
        AddTaggedAnnotation(stamper, annotation, textObject.PageIndex + 1)
    End Sub

    Private Sub AddEditableRectangleAnnotation(stamper As PdfStamper, rectangle As PdfExportRectangle, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse rectangle Is Nothing Then Return

        Dim nRot = ((rotation Mod 360) + 360) Mod 360
        Dim effectivePageWidth As Single
        Dim effectivePageHeight As Single
        If nRot = 90 OrElse nRot = 270 Then
            effectivePageWidth = pageHeight
            effectivePageHeight = pageWidth
        Else
            effectivePageWidth = pageWidth
            effectivePageHeight = pageHeight
        End If

        ' The editor's y-down box values are used directly, clamped to the visible page; an empty
        ' result writes nothing.
        Dim left As Single = rectangle.X
        Dim top As Single = rectangle.Y
        Dim right As Single = rectangle.X + rectangle.Width
        Dim bottom As Single = rectangle.Y + rectangle.Height
        left = Math.Max(0.0F, Math.Min(effectivePageWidth, left))
        right = Math.Max(0.0F, Math.Min(effectivePageWidth, right))
        top = Math.Max(0.0F, Math.Min(effectivePageHeight, top))
        bottom = Math.Max(0.0F, Math.Min(effectivePageHeight, bottom))
        If right <= left OrElse bottom <= top Then Return

        Dim annotationRect As New Rectangle(left, top, right, bottom)
        Dim annotation As New PdfAnnotation(stamper.Writer, annotationRect)
        ' IsEllipse selects the Circle subtype, otherwise Square; both use /C for the border and
        ' /IC for the interior.
        annotation.Put(PdfName.Subtype, If(rectangle.IsEllipse, PdfName.Circle, PdfName.Square))

        Dim lineColor As New PdfArray()
        lineColor.Add(New PdfNumber(rectangle.LineColor.R / 255.0F))
        lineColor.Add(New PdfNumber(rectangle.LineColor.G / 255.0F))
        lineColor.Add(New PdfNumber(rectangle.LineColor.B / 255.0F))
        annotation.Put(PdfName.C, lineColor)

        Dim drawingLineWidth As Single = rectangle.LineWidth
        ' A non-positive line width becomes 1 pt, and that same value drives both /BS and the
        ' appearance.
        If drawingLineWidth <= 0 Then drawingLineWidth = 1.0F
        Dim borderStyle As New PdfDictionary()
        borderStyle.Put(PdfName.W, New PdfNumber(drawingLineWidth))
        borderStyle.Put(PdfName.S, PdfName.S)
        annotation.Put(New PdfName("BS"), borderStyle)

        If rectangle.FillEnabled Then
            Dim fillColor As New PdfArray()
            fillColor.Add(New PdfNumber(rectangle.FillColor.R / 255.0F))
            fillColor.Add(New PdfNumber(rectangle.FillColor.G / 255.0F))
            fillColor.Add(New PdfNumber(rectangle.FillColor.B / 255.0F))
            annotation.Put(New PdfName("IC"), fillColor)
            ' /CA is clamped to 0..1 and written only when fill is enabled, so an unfilled shape
            ' keeps full opacity.
            Dim fillOpacity As Single = Math.Max(0.0F, Math.Min(1.0F, rectangle.FillOpacity))
            annotation.Put(New PdfName("CA"), New PdfNumber(fillOpacity))
        End If

        ' The appearance is sized from the clamped box, so it matches the written /Rect.
        AddShapeAppearance(stamper, annotation, rectangle, right - left, bottom - top, drawingLineWidth, nRot)
        annotation.Put(PdfName.F, New PdfNumber(4))
        AddTaggedAnnotation(stamper, annotation, rectangle.PageIndex + 1)
    End Sub

    Private Sub AddShapeAppearance(stamper As PdfStamper, annotation As PdfAnnotation, shape As PdfExportRectangle, width As Single, height As Single, lineWidth As Single, normalizedRotation As Integer)
        ' Zero-size boxes get no appearance; the annotation is still exported without one.
        If width <= 0 OrElse height <= 0 Then Return

        Dim appearance = PdfAppearance.CreateAppearance(stamper.Writer, width, height)
        ' On 90 and 270 pages the form /Matrix rotates the drawing by 90°, exchanging its axes.
        If normalizedRotation = 90 OrElse normalizedRotation = 270 Then appearance.SetMatrix(0.0F, 1.0F, -1.0F, 0.0F, 0.0F, 0.0F)
        ' The inset is half the line width, capped at half the shorter side, so the stroke stays
        ' inside the box. Example: a 3 pt line on a 100 × 2 box gives min(1.5, 1) = 1.
        Dim inset As Single = Math.Min(lineWidth / 2.0F, Math.Min(width, height) / 2.0F)
        appearance.SetLineWidth(lineWidth)
        appearance.SetRgbColorStroke(shape.LineColor.R, shape.LineColor.G, shape.LineColor.B)
        If shape.FillEnabled Then
            appearance.SetRgbColorFill(shape.FillColor.R, shape.FillColor.G, shape.FillColor.B)
            Dim fillOpacity As Single = Math.Max(0.0F, Math.Min(1.0F, shape.FillOpacity))
            ' The translucency GState is applied only below 0.999, and it sets fill opacity only,
            ' so the outline stays opaque.
            If fillOpacity < 0.999F Then
                Dim gs As New PdfGState()
                gs.FillOpacity = fillOpacity
                appearance.SetGState(gs)
            End If
        End If
        If shape.IsEllipse Then
            ' Ellipse takes two corners, whereas Rectangle below takes origin, width and height;
            ' hence the different inset arithmetic.
            appearance.Ellipse(inset, inset, width - inset, height - inset)
        Else
            appearance.Rectangle(inset, inset, Math.Max(0.0F, width - 2.0F * inset), Math.Max(0.0F, height - 2.0F * inset))
        End If
        If shape.FillEnabled Then
            appearance.FillStroke()
        Else
            appearance.Stroke()
        End If
        annotation.SetAppearance(PdfName.N, appearance)
    End Sub

    Private Sub AddEditableInkAnnotation(stamper As PdfStamper, ink As PdfExportInk, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse ink Is Nothing OrElse ink.Strokes Is Nothing OrElse ink.Strokes.Count = 0 Then Return

        Dim pdfStrokes As New List(Of List(Of PointF))()
        Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
        ' Each stroke is mapped to PDF space while the bounds are accumulated; Nothing or empty
        ' strokes are skipped.
        For Each stroke In ink.Strokes
            If stroke Is Nothing OrElse stroke.Count = 0 Then Continue For
            Dim pdfStroke As New List(Of PointF)()
            For Each p In stroke
                Dim pdfP = EditorPointToPdfPoint(p.X, p.Y, rotation, pageWidth, pageHeight)
                pdfStroke.Add(pdfP)
                minX = Math.Min(minX, pdfP.X) : minY = Math.Min(minY, pdfP.Y)
                maxX = Math.Max(maxX, pdfP.X) : maxY = Math.Max(maxY, pdfP.Y)
            Next
            pdfStrokes.Add(pdfStroke)
        Next
        ' If every stroke was empty, there is no geometry and no annotation.
        If pdfStrokes.Count = 0 Then Return
        Dim lineWidth As Single = If(ink.LineWidth > 0, ink.LineWidth, 2.0F)
        ' The bounds are padded by the line width (at least 2 pt) and clamped to the unrotated
        ' page.
        Dim pad As Single = Math.Max(2.0F, lineWidth)
        Dim l = Math.Max(0.0F, minX - pad), b = Math.Max(0.0F, minY - pad)
        Dim r = Math.Min(pageWidth, maxX + pad), t = Math.Min(pageHeight, maxY + pad)
        ' Zero-extent bounds, such as a single dot at the page edge, still yield a box at least 1
        ' pt wide and high.
        If r <= l Then r = l + 1.0F
        If t <= b Then t = b + 1.0F
        Dim visualRect As RectangleF = PageGeometry.PdfRectToVisualRect(l, b, r, t, rotation, pageWidth, pageHeight)
        Dim rect As New Rectangle(visualRect.X, visualRect.Y, visualRect.X + visualRect.Width, visualRect.Y + visualRect.Height)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, New PdfName("Ink"))
        Dim inkList As New PdfArray()
        For Each s In pdfStrokes
            Dim arr As New PdfArray()
            For Each p In s
                arr.Add(New PdfNumber(p.X)) : arr.Add(New PdfNumber(p.Y))
            Next
            inkList.Add(arr)
        Next
        ' /InkList holds one array per stroke of x,y pairs in PDF page coordinates, in drawing
        ' order.
        annotation.Put(New PdfName("InkList"), inkList)
        Dim col As New PdfArray()
        col.Add(New PdfNumber(ink.LineColor.R / 255.0F)) : col.Add(New PdfNumber(ink.LineColor.G / 255.0F)) : col.Add(New PdfNumber(ink.LineColor.B / 255.0F))
        annotation.Put(PdfName.C, col)
        Dim bsDict As New PdfDictionary() : bsDict.Put(PdfName.W, New PdfNumber(lineWidth)) : bsDict.Put(PdfName.S, PdfName.S)
        annotation.Put(New PdfName("BS"), bsDict)
        Dim opacity As Single = Math.Max(0.0F, Math.Min(1.0F, ink.Opacity))
        ' /CA is written only for translucent ink; fully opaque ink leaves it out.
        If opacity < 0.999F Then annotation.Put(New PdfName("CA"), New PdfNumber(opacity))
        annotation.Put(PdfName.F, New PdfNumber(4))

        Dim appearance As PdfAppearance = PdfAppearance.CreateAppearance(stamper.Writer, r - l, t - b)
        ' Shifting by (−l, −b) lets the page-space stroke points be drawn unchanged inside the
        ' form.
        appearance.SaveState() : appearance.ConcatCtm(1.0F, 0.0F, 0.0F, 1.0F, -l, -b)
        If opacity < 0.999F Then
            Dim gs As New PdfGState()
            gs.StrokeOpacity = opacity
            gs.FillOpacity = opacity
            ' Translucent strokes use Multiply blending at the given opacity, so overlapping ink
            ' darkens what lies beneath.
            gs.BlendMode = New PdfName("Multiply")
            appearance.SetGState(gs)
        End If
        appearance.SetRgbColorStroke(ink.LineColor.R, ink.LineColor.G, ink.LineColor.B)
        appearance.SetLineWidth(lineWidth) : appearance.SetLineCap(PdfContentByte.LINE_CAP_ROUND) : appearance.SetLineJoin(PdfContentByte.LINE_JOIN_ROUND)
        For Each s In pdfStrokes
            appearance.MoveTo(s(0).X, s(0).Y)
            ' Strokes are added as subpaths and stroked together by the single Stroke after the
            ' loop.
            If s.Count = 1 Then
                ' A single point gets a tiny segment so the round cap draws a dot.
                appearance.LineTo(s(0).X + 0.01F, s(0).Y)
            Else
                For i = 1 To s.Count - 1 : appearance.LineTo(s(i).X, s(i).Y) : Next
            End If
        Next
        appearance.Stroke() : appearance.RestoreState()
        annotation.SetAppearance(PdfName.N, appearance)
        AddTaggedAnnotation(stamper, annotation, ink.PageIndex + 1)
    End Sub

    Private Sub AddEditableLineAnnotation(stamper As PdfStamper, line As PdfExportLine, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse line Is Nothing Then Return
        ' Both endpoints are mapped to PDF space and clamped to the unrotated page. The bounds are
        ' padded by twice the line width (at least 4 pt), and /LE None None marks a plain line.
        Dim p1 = EditorPointToPdfPoint(line.StartX, line.StartY, rotation, pageWidth, pageHeight)
        Dim p2 = EditorPointToPdfPoint(line.EndX, line.EndY, rotation, pageWidth, pageHeight)
        Dim sx = Math.Max(0.0F, Math.Min(pageWidth, p1.X)), sy = Math.Max(0.0F, Math.Min(pageHeight, p1.Y))
        Dim ex = Math.Max(0.0F, Math.Min(pageWidth, p2.X)), ey = Math.Max(0.0F, Math.Min(pageHeight, p2.Y))
        Dim lineWidth As Single = line.LineWidth : If lineWidth <= 0 Then lineWidth = 2.0F
        Dim pad As Single = Math.Max(4.0F, lineWidth * 2.0F)
        Dim l = Math.Max(0.0F, Math.Min(sx, ex) - pad), r = Math.Min(pageWidth, Math.Max(sx, ex) + pad)
        Dim b = Math.Max(0.0F, Math.Min(sy, ey) - pad), t = Math.Min(pageHeight, Math.Max(sy, ey) + pad)
        Dim visualRect As RectangleF = PageGeometry.PdfRectToVisualRect(l, b, r, t, rotation, pageWidth, pageHeight)
        Dim rect As New Rectangle(visualRect.X, visualRect.Y, visualRect.X + visualRect.Width, visualRect.Y + visualRect.Height)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, New PdfName("Line"))
        Dim lArr As New PdfArray()
        lArr.Add(New PdfNumber(sx)) : lArr.Add(New PdfNumber(sy)) : lArr.Add(New PdfNumber(ex)) : lArr.Add(New PdfNumber(ey))
        annotation.Put(New PdfName("L"), lArr)
        Dim col As New PdfArray()
        col.Add(New PdfNumber(line.LineColor.R / 255.0F)) : col.Add(New PdfNumber(line.LineColor.G / 255.0F)) : col.Add(New PdfNumber(line.LineColor.B / 255.0F))
        annotation.Put(PdfName.C, col)
        Dim bsDict As New PdfDictionary() : bsDict.Put(PdfName.W, New PdfNumber(lineWidth)) : bsDict.Put(PdfName.S, PdfName.S)
        annotation.Put(New PdfName("BS"), bsDict)
        Dim lineEndings As New PdfArray() : lineEndings.Add(New PdfName("None")) : lineEndings.Add(New PdfName("None")) : annotation.Put(New PdfName("LE"), lineEndings)
        annotation.Put(PdfName.F, New PdfNumber(4))

        ' The form is at least 1 × 1 pt, and the CTM shift lets the page-space endpoints be drawn
        ' unchanged.
        Dim appearance As PdfAppearance = PdfAppearance.CreateAppearance(stamper.Writer, Math.Max(1, r - l), Math.Max(1, t - b))
        appearance.SaveState()
        appearance.ConcatCtm(1.0F, 0.0F, 0.0F, 1.0F, -l, -b)
        appearance.SetRgbColorStroke(line.LineColor.R, line.LineColor.G, line.LineColor.B)
        appearance.SetLineWidth(lineWidth)
        appearance.SetLineCap(PdfContentByte.LINE_CAP_ROUND)
        appearance.MoveTo(sx, sy) : appearance.LineTo(ex, ey) : appearance.Stroke()
        appearance.RestoreState()
        annotation.SetAppearance(PdfName.N, appearance)
        AddTaggedAnnotation(stamper, annotation, line.PageIndex + 1)
    End Sub

    Private Sub AddEditableFreeArrowAnnotation(stamper As PdfStamper, arrow As PdfExportFreeArrow, pageWidth As Single, pageHeight As Single, rotation As Integer)
        If stamper Is Nothing OrElse arrow Is Nothing Then Return
        ' Like a plain line, but padded by the larger head size (at least 8 pt), so heads near the
        ' ends stay inside the box.
        Dim p1 = EditorPointToPdfPoint(arrow.StartX, arrow.StartY, rotation, pageWidth, pageHeight)
        Dim p2 = EditorPointToPdfPoint(arrow.EndX, arrow.EndY, rotation, pageWidth, pageHeight)
        Dim sx = Math.Max(0.0F, Math.Min(pageWidth, p1.X)), sy = Math.Max(0.0F, Math.Min(pageHeight, p1.Y))
        Dim ex = Math.Max(0.0F, Math.Min(pageWidth, p2.X)), ey = Math.Max(0.0F, Math.Min(pageHeight, p2.Y))
        Dim lineWidth As Single = arrow.LineWidth : If lineWidth <= 0 Then lineWidth = 2.0F
        Dim pad As Single = Math.Max(8.0F, Math.Max(arrow.HeadLength, arrow.HeadWidth))
        Dim l = Math.Max(0.0F, Math.Min(sx, ex) - pad), r = Math.Min(pageWidth, Math.Max(sx, ex) + pad)
        Dim b = Math.Max(0.0F, Math.Min(sy, ey) - pad), t = Math.Min(pageHeight, Math.Max(sy, ey) + pad)
        Dim visualRect As RectangleF = PageGeometry.PdfRectToVisualRect(l, b, r, t, rotation, pageWidth, pageHeight)
        Dim rect As New Rectangle(visualRect.X, visualRect.Y, visualRect.X + visualRect.Width, visualRect.Y + visualRect.Height)
        Dim annotation As New PdfAnnotation(stamper.Writer, rect)
        annotation.Put(PdfName.Subtype, New PdfName("Line"))
        Dim lArr As New PdfArray()
        lArr.Add(New PdfNumber(sx)) : lArr.Add(New PdfNumber(sy)) : lArr.Add(New PdfNumber(ex)) : lArr.Add(New PdfNumber(ey))
        annotation.Put(New PdfName("L"), lArr)
        Dim col As New PdfArray()
        col.Add(New PdfNumber(arrow.LineColor.R / 255.0F)) : col.Add(New PdfNumber(arrow.LineColor.G / 255.0F)) : col.Add(New PdfNumber(arrow.LineColor.B / 255.0F))
        annotation.Put(PdfName.C, col)
        Dim bsDict As New PdfDictionary() : bsDict.Put(PdfName.W, New PdfNumber(lineWidth)) : bsDict.Put(PdfName.S, PdfName.S)
        annotation.Put(New PdfName("BS"), bsDict)
        Dim lineEndings As New PdfArray()
        ' The start ending is None unless HasStartHead is set; the end always gets a head, open or
        ' closed by style.
        lineEndings.Add(New PdfName(If(Not arrow.HasStartHead, "None", If(arrow.StartHeadStyle = ArrowHeadStyle.OpenArrow, "OpenArrow", "ClosedArrow"))))
        lineEndings.Add(New PdfName(If(arrow.HeadStyle = ArrowHeadStyle.OpenArrow, "OpenArrow", "ClosedArrow")))
        annotation.Put(New PdfName("LE"), lineEndings)
        Dim interiorColor As New PdfArray()
        interiorColor.Add(New PdfNumber(arrow.LineColor.R / 255.0F)) : interiorColor.Add(New PdfNumber(arrow.LineColor.G / 255.0F)) : interiorColor.Add(New PdfNumber(arrow.LineColor.B / 255.0F))
        ' The interior colour equals the line colour, so closed heads are filled in the line
        ' colour by viewers that rebuild the appearance.
        annotation.Put(New PdfName("IC"), interiorColor)
        annotation.Put(PdfName.F, New PdfNumber(4))

        Dim appearance As PdfAppearance = PdfAppearance.CreateAppearance(stamper.Writer, Math.Max(1, r - l), Math.Max(1, t - b))
        appearance.SaveState()
        appearance.ConcatCtm(1.0F, 0.0F, 0.0F, 1.0F, -l, -b)
        appearance.SetRgbColorStroke(arrow.LineColor.R, arrow.LineColor.G, arrow.LineColor.B)
        appearance.SetLineWidth(lineWidth)
        appearance.SetLineCap(PdfContentByte.LINE_CAP_ROUND)
        appearance.MoveTo(sx, sy) : appearance.LineTo(ex, ey) : appearance.Stroke()
        ' The end head is always drawn. The optional start head reuses DrawArrowHead with the
        ' endpoints swapped, so it points at the start.
        DrawArrowHead(appearance, sx, sy, ex, ey, arrow.HeadLength, arrow.HeadWidth, arrow.LineColor, arrow.HeadStyle)
        If arrow.HasStartHead Then DrawArrowHead(appearance, ex, ey, sx, sy, arrow.HeadLength, arrow.HeadWidth, arrow.LineColor, arrow.StartHeadStyle)
        appearance.RestoreState()
        annotation.SetAppearance(PdfName.N, appearance)
        AddTaggedAnnotation(stamper, annotation, arrow.PageIndex + 1)
    End Sub

End Class
