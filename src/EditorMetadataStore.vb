' Saves the editor's objects into a PDF as hidden text annotations and rebuilds them on load. On
' save, AddMetadataToStamper walks each page's objects and turns each saveable object into a
' payload string: a type prefix ending in a pipe, followed by JSON or by pipe-separated fields.
' That payload is attached to a 1x1 annotation under a custom dictionary key. On load, LoadFromPdf
' clears the editor manager and reads that key from every annotation. It routes the payload by
' prefix to the JSON reader, the older pipe-field readers or the note readers, and imports plain
' text annotations that no reader consumed as notes. RemoveEditorMetadata strips the keyed
' annotations again, and ContainsQuataviaMetadata only probes for them.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Text.Json

''' <summary>
''' Holds no per-instance state: every member is a constant, the shared key or a method. One
''' instance can therefore serve loads, saves and removals in any sequence.
''' </summary>
Public Class EditorMetadataStore
    ''' <summary>
    ''' Each prefix names one payload format and ends with a pipe. Because of that, no prefix is the
    ''' start of another, and the ordinal StartsWith checks can be reordered without one format
    ''' capturing another's payload.
    ''' </summary>
    Private Const NOTE_METADATA_PREFIX_V3 As String = "VBPDFNOTE3|"
    Private Const NOTE_METADATA_PREFIX_V2 As String = "VBPDFNOTE2|"
    Private Const NOTE_METADATA_PREFIX_V1 As String = "VBPDFNOTE1|"
    Private Const NOTE_METADATA_PREFIX_V4 As String = "VBPDFNOTE4|"
    Private Const NOTE_METADATA_PREFIX_V5 As String = "VBPDFNOTE5|"
    Private Const NOTE_METADATA_PREFIX_V6 As String = "VBPDFNOTE6|"
    Private Const NOTE_METADATA_PREFIX_V7 As String = "VBPDFNOTE7|"
    Private Const LINE_METADATA_PREFIX_V1 As String = "VBPDFLINE1|"
    Private Const FREE_ARROW_METADATA_PREFIX_V1 As String = "VBPDFFREEARROW1|"
    Private Const RECTANGLE_METADATA_PREFIX_V1 As String = "VBPDFRECT1|"
    Private Const TEXT_METADATA_PREFIX_V1 As String = "VBPDFTEXT1|"
    Private Const IMAGE_METADATA_PREFIX_V1 As String = "VBPDFIMAGE1|"
    ''' <summary>
    ''' Fallback note size, used when a stored width or height is unparsable or not positive. The
    ''' legacy import also uses it as the minimum note size, and the text V1 reader uses the width
    ''' as its default.
    ''' </summary>
    Private Const DEFAULT_NOTE_WIDTH As Single = 180.0F
    Private Const DEFAULT_NOTE_HEIGHT As Single = 60.0F
    ''' <summary>
    ''' Fallback head length, head width and line width for note arrows when the payload has no
    ''' usable value. V1 note payloads carry none of the three, so they always get these.
    ''' </summary>
    Private Const DEFAULT_ARROW_LENGTH As Single = 10.0F
    Private Const DEFAULT_ARROW_WIDTH As Single = 5.0F
    Private Const DEFAULT_ARROW_LINE_WIDTH As Single = 2.0F
    ''' <summary>
    ''' JSON formats. TryDeserializeJsonObject cuts everything up to the first pipe and deserializes
    ''' the rest into the matching metadata class.
    ''' </summary>
    Private Const LINE_METADATA_PREFIX_V2 As String = "VBPDFLINE2|"
    Private Const FREE_ARROW_METADATA_PREFIX_V2 As String = "VBPDFFREEARROW2|"
    Private Const RECTANGLE_METADATA_PREFIX_V2 As String = "VBPDFRECT2|"
    Private Const TEXT_METADATA_PREFIX_V2 As String = "VBPDFTEXT2|"
    Private Const IMAGE_METADATA_PREFIX_V2 As String = "VBPDFIMAGE2|"
    Private Const INK_METADATA_PREFIX_V2 As String = "VBPDFINK2|"
    Private Const STICKY_METADATA_PREFIX_V1 As String = "VBPDFSTICKY1|"
    Private Const MARKUP_METADATA_PREFIX_V1 As String = "VBPDFMARKUP1|"
    Private Const STAMP_METADATA_PREFIX_V1 As String = "VBPDFSTAMP1|"
    Private Const DIMENSION_METADATA_PREFIX_V1 As String = "VBPDFDIM1|"
    Private Const MEASURE_METADATA_PREFIX_V1 As String = "VBPDFMEAS1|"
    Private Const PAGESCALE_METADATA_PREFIX_V1 As String = "VBPDFSCALE1|"
    ''' <summary>
    ''' Custom annotation key holding the payload string. The readers look only at this key, never
    ''' at Contents. RemoveEditorMetadata deletes any annotation that has it, whatever the payload
    ''' says.
    ''' </summary>
    Private Shared ReadOnly NOTE_METADATA_KEY As New PdfName("VBPDFNOTE")

    ' ---------------------------------------------------------
    ' HILFSFUNKTION: Erkennt JSON-serialisierte Objekte (V2-Präfixe)
    ' ---------------------------------------------------------
    Private Shared Function IsJsonObjectPayload(payload As String) As Boolean
        If String.IsNullOrEmpty(payload) Then Return False
        ' This list must hold every JSON prefix except the note V7 one. TryDeserializeJsonObject
        ' rejects anything missing here, and IsQuataviaMetadataPayload relies on it to recognise
        ' these formats.
        Dim knownPrefixes = {LINE_METADATA_PREFIX_V2, FREE_ARROW_METADATA_PREFIX_V2,
                             RECTANGLE_METADATA_PREFIX_V2, TEXT_METADATA_PREFIX_V2,
                             IMAGE_METADATA_PREFIX_V2, INK_METADATA_PREFIX_V2,
                             STICKY_METADATA_PREFIX_V1, MARKUP_METADATA_PREFIX_V1,
                             STAMP_METADATA_PREFIX_V1, DIMENSION_METADATA_PREFIX_V1,
                             MEASURE_METADATA_PREFIX_V1, PAGESCALE_METADATA_PREFIX_V1}
        ' The comparison is ordinal and case-sensitive, so a payload starting with "vbpdfline2|"
        ' is not recognised.
        For Each pfx As String In knownPrefixes
            If payload.StartsWith(pfx, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function

    ' ---------------------------------------------------------
    ' HILFSFUNKTION: JSON-serialisiertes Objekt deserialisieren
    ' ---------------------------------------------------------
    Private Function TryDeserializeJsonObject(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        ' Non-JSON payloads return False at once, so LoadFromPdf moves on to the pipe-field
        ' readers.
        If Not IsJsonObjectPayload(payload) Then Return False
        Try
            ' The first pipe in the payload is the last character of the prefix. For
            ' "VBPDFLINE2|{...}" the pipe is at index 10, so jsonStart is 11 and jsonData begins
            ' at the opening brace.
            Dim jsonStart As Integer = payload.IndexOf("|"c) + 1
            Dim jsonData As String = payload.Substring(jsonStart)

            ' V2 Line
            If payload.StartsWith(LINE_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
                ' If the JSON text is literally null, the result is Nothing and the method returns
                ' False. Malformed JSON throws and ends in the Catch below, which also returns
                ' False, so LoadFromPdf tries its other handlers.
                Dim meta = JsonSerializer.Deserialize(Of LineMetadata)(jsonData)
                If meta Is Nothing Then Return False
                ' Every branch follows the same duplicate rule. An Id the manager already holds
                ' counts as handled (True), so the annotation is consumed without adding a second
                ' copy. An empty Id skips the check, and the new object keeps its own Id.
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim lineObj As New LineObject()
                If meta.Id <> Guid.Empty Then lineObj.Id = meta.Id
                ' The page comes from the page the annotation sits on, not from the payload, so
                ' moving the annotation to another page moves the object with it.
                lineObj.PageIndex = pageIndex
                lineObj.StartX = meta.StartX : lineObj.StartY = meta.StartY
                lineObj.EndX = meta.EndX : lineObj.EndY = meta.EndY
                ' Zero or negative widths fall back to 2: a stored 0 gives 2, a stored 0.5 stays
                ' 0.5.
                lineObj.LineWidth = If(meta.LineWidth > 0, meta.LineWidth, 2.0F)
                ' Colors are stored as the packed ARGB integer from ToArgb, so FromArgb restores
                ' alpha together with RGB.
                lineObj.LineColor = Color.FromArgb(meta.LineColor)
                editorManager.AddObject(lineObj)
                Return True
            End If

            ' V2 FreeArrow
            If payload.StartsWith(FREE_ARROW_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of FreeArrowMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim arrowObj As New FreeArrowObject()
                If meta.Id <> Guid.Empty Then arrowObj.Id = meta.Id
                arrowObj.PageIndex = pageIndex
                arrowObj.StartX = meta.StartX : arrowObj.StartY = meta.StartY
                arrowObj.EndX = meta.EndX : arrowObj.EndY = meta.EndY
                arrowObj.LineWidth = If(meta.LineWidth > 0, meta.LineWidth, 2.0F)
                arrowObj.LineColor = Color.FromArgb(meta.LineColor)
                ' Head sizes fall back to 12 long and 7 wide. These are the same values the
                ' pipe-field free-arrow reader uses for unparsable head fields.
                arrowObj.HeadLength = If(meta.HeadLength > 0, meta.HeadLength, 12.0F)
                arrowObj.HeadWidth = If(meta.HeadWidth > 0, meta.HeadWidth, 7.0F)
                ' ToHeadStyle turns only a stored 1 into OpenArrow. Any other stored integer
                ' becomes ClosedArrow, for both the end head and the start head.
                arrowObj.HeadStyle = ToHeadStyle(meta.HeadStyle)
                arrowObj.HasStartHead = meta.HasStartHead
                arrowObj.StartHeadStyle = ToHeadStyle(meta.StartHeadStyle)
                editorManager.AddObject(arrowObj)
                Return True
            End If

            ' V2 Rectangle
            If payload.StartsWith(RECTANGLE_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of RectangleMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim rectObj As New RectangleObject()
                If meta.Id <> Guid.Empty Then rectObj.Id = meta.Id
                rectObj.PageIndex = pageIndex
                rectObj.X = meta.X : rectObj.Y = meta.Y
                rectObj.Width = meta.Width : rectObj.Height = meta.Height
                ' Unlike lines and arrows, the rectangle's line width is taken as stored, even
                ' when it is zero.
                rectObj.LineWidth = meta.LineWidth
                rectObj.LineColor = Color.FromArgb(meta.LineColor)
                rectObj.FillEnabled = meta.FillEnabled
                rectObj.FillColor = Color.FromArgb(meta.FillColor)
                ' Fill opacity is clamped to 0..100: a stored 130 becomes 100 and -5 becomes 0.
                rectObj.FillOpacity = Math.Max(0, Math.Min(100, meta.FillOpacity))
                rectObj.IsEllipse = meta.IsEllipse
                editorManager.AddObject(rectObj)
                Return True
            End If

            ' V2 Text
            If payload.StartsWith(TEXT_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of TextMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim textObj As New TextObject()
                If meta.Id <> Guid.Empty Then textObj.Id = meta.Id
                textObj.PageIndex = pageIndex
                textObj.X = meta.X : textObj.Y = meta.Y
                textObj.Width = meta.Width : textObj.Height = meta.Height
                ' Null text becomes an empty string. A blank font name falls back to Segoe UI, and
                ' a non-positive font size falls back to 12.
                textObj.Text = If(meta.Text, String.Empty)
                textObj.FontFamily = If(String.IsNullOrWhiteSpace(meta.FontFamily), "Segoe UI", meta.FontFamily)
                textObj.FontSize = If(meta.FontSize > 0, meta.FontSize, 12.0F)
                textObj.TextColor = Color.FromArgb(meta.TextColor)
                textObj.Bold = meta.Bold
                textObj.Italic = meta.Italic
                textObj.Underline = meta.Underline
                textObj.BorderEnabled = meta.BorderEnabled
                textObj.BorderColor = Color.FromArgb(meta.BorderColor)
                textObj.BorderWidth = meta.BorderWidth
                ' Rotation passes through ToQuarterTurn, so anything that is not a multiple of 90
                ' after normalising loads as 0.
                textObj.Rotation = ToQuarterTurn(meta.Rotation)
                editorManager.AddObject(textObj)
                Return True
            End If

            ' V1 Dimension
            If payload.StartsWith(DIMENSION_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of DimensionMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim dimObj As New DimensionObject()
                If meta.Id <> Guid.Empty Then dimObj.Id = meta.Id
                dimObj.PageIndex = pageIndex
                ' ApplyTo runs after PageIndex is set and supplies the remaining fields of the
                ' dimension from the metadata.
                meta.ApplyTo(dimObj)
                editorManager.AddObject(dimObj)
                Return True
            End If

            ' V1 PageScale
            If payload.StartsWith(PAGESCALE_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of PageScaleMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                ' A non-positive scale factor falls back to 1 and a blank unit to mm. The stored
                ' Id is applied after the initializer, and only when it is not empty.
                Dim scaleObj As New PageScaleObject() With {
                    .PageIndex = pageIndex,
                    .ScaleFactor = If(meta.ScaleFactor > 0, meta.ScaleFactor, 1.0F),
                    .Unit = If(String.IsNullOrWhiteSpace(meta.Unit), "mm", meta.Unit)
                }
                If meta.Id <> Guid.Empty Then scaleObj.Id = meta.Id
                editorManager.AddObject(scaleObj)
                Return True
            End If

            ' V1 Measure
            If payload.StartsWith(MEASURE_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of MeasureMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim measObj As New MeasureObject()
                If meta.Id <> Guid.Empty Then measObj.Id = meta.Id
                measObj.PageIndex = pageIndex
                meta.ApplyTo(measObj)
                ' A measure with too few points is dropped: fewer than 1 for a count, fewer than 2
                ' otherwise. It still returns True, so LoadFromPdf treats the annotation as
                ' handled. AddMeasureMetadata applies the same threshold when saving.
                If measObj.Points.Count < (If(measObj.IsCount, 1, 2)) Then Return True
                editorManager.AddObject(measObj)
                Return True
            End If

            ' V1 Stamp
            If payload.StartsWith(STAMP_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of StampMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim stampObj As New StampObject()
                If meta.Id <> Guid.Empty Then stampObj.Id = meta.Id
                stampObj.PageIndex = pageIndex
                stampObj.X = meta.X : stampObj.Y = meta.Y
                ' Width stays at least 10 and height at least 8, so a
                ' stored zero size still gives a visible stamp.
                stampObj.Width = Math.Max(10.0F, meta.Width)
                stampObj.Height = Math.Max(8, meta.Height)
                stampObj.StampText = If(meta.StampText, String.Empty)
                stampObj.Subtitle = If(meta.Subtitle, String.Empty)
                stampObj.StampColor = Color.FromArgb(meta.StampColor)
                stampObj.ShowSubtitle = meta.ShowSubtitle
                stampObj.Rotation = meta.Rotation
                editorManager.AddObject(stampObj)
                Return True
            End If

            ' V1 TextMarkup
            If payload.StartsWith(MARKUP_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of TextMarkupMetadata)(jsonData)
                ' A missing Rects list fails the whole payload instead of producing an empty
                ' markup.
                If meta Is Nothing OrElse meta.Rects Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim markObj As New TextMarkupObject()
                If meta.Id <> Guid.Empty Then markObj.Id = meta.Id
                markObj.PageIndex = pageIndex
                ' A blank kind defaults to Highlight. Any other kind string is kept as stored.
                markObj.Kind = If(String.IsNullOrWhiteSpace(meta.Kind), "Highlight", meta.Kind)
                markObj.MarkupColor = Color.FromArgb(meta.MarkupColor)
                markObj.MarkedText = If(meta.MarkedText, String.Empty)
                ' Each entry is read as [x, y, width, height]. Null entries and entries with fewer
                ' than 4 values are skipped, and extra values are ignored: [10, 20, 30, 5, 99]
                ' gives a rectangle at (10, 20) of 30 by 5.
                For Each r As Single() In meta.Rects
                    If r IsNot Nothing AndAlso r.Length >= 4 Then
                        markObj.Rects.Add(New Drawing.RectangleF(r(0), r(1), r(2), r(3)))
                    End If
                Next
                ' If no entry was usable, the payload fails. Otherwise UpdateBounds runs only once
                ' all rectangles are in the list, and the object is added afterwards.
                If markObj.Rects.Count = 0 Then Return False
                markObj.UpdateBounds()
                editorManager.AddObject(markObj)
                Return True
            End If

            ' V1 Sticky
            If payload.StartsWith(STICKY_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of StickyMetadata)(jsonData)
                If meta Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim stickyObj As New StickyNoteObject()
                If meta.Id <> Guid.Empty Then stickyObj.Id = meta.Id
                stickyObj.PageIndex = pageIndex
                stickyObj.X = meta.X : stickyObj.Y = meta.Y
                stickyObj.Text = If(meta.Text, String.Empty)
                stickyObj.NoteColor = Color.FromArgb(meta.NoteColor)
                ' A blank icon name falls back to Comment.
                stickyObj.IconName = If(String.IsNullOrWhiteSpace(meta.IconName), "Comment", meta.IconName)
                editorManager.AddObject(stickyObj)
                Return True
            End If

            ' V2 Ink (Strokes as JSON array of float[])
            If payload.StartsWith(INK_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of InkMetadata)(jsonData)
                ' A missing Strokes list fails the payload before the duplicate check.
                If meta Is Nothing OrElse meta.Strokes Is Nothing Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim inkObj As New InkObject()
                If meta.Id <> Guid.Empty Then inkObj.Id = meta.Id
                inkObj.PageIndex = pageIndex
                inkObj.LineWidth = If(meta.LineWidth > 0, meta.LineWidth, 2.0F)
                inkObj.LineColor = Color.FromArgb(meta.LineColor)
                ' Opacity is clamped to 0..100, the same way as rectangle fill opacity.
                inkObj.Opacity = Math.Max(0, Math.Min(100, meta.Opacity))
                inkObj.IsHighlighter = meta.IsHighlighter
                ' Strokes are stored flat as x, y, x, y and read back two values at a time,
                ' dropping a trailing odd value: [1, 2, 3, 4, 5] gives points (1, 2) and (3, 4).
                ' Arrays shorter than 2 are skipped entirely.
                For Each flat In meta.Strokes
                    If flat IsNot Nothing AndAlso flat.Length >= 2 Then
                        Dim stroke As New List(Of Drawing.PointF)
                        For i As Integer = 0 To flat.Length - 2 Step 2
                            stroke.Add(New Drawing.PointF(flat(i), flat(i + 1)))
                        Next
                        inkObj.Strokes.Add(stroke)
                    End If
                Next
                ' With no usable stroke, the payload fails. Otherwise the object's X, Y, Width and
                ' Height are filled from GetBounds over the strokes just read, not from any stored
                ' box.
                If inkObj.Strokes.Count = 0 Then Return False
                Dim bounds = inkObj.GetBounds()
                inkObj.X = bounds.X : inkObj.Y = bounds.Y
                inkObj.Width = bounds.Width : inkObj.Height = bounds.Height
                editorManager.AddObject(inkObj)
                Return True
            End If

            ' V2 Image
            If payload.StartsWith(IMAGE_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
                Dim meta = JsonSerializer.Deserialize(Of ImageMetadata)(jsonData)
                ' Image payloads without bytes fail before the duplicate check, so they count as
                ' unhandled.
                If meta Is Nothing OrElse meta.ImageData Is Nothing OrElse meta.ImageData.Length = 0 Then Return False
                If meta.Id <> Guid.Empty AndAlso editorManager.ContainsObject(meta.Id) Then Return True
                Dim imgObj As New ImageObject()
                If meta.Id <> Guid.Empty Then imgObj.Id = meta.Id
                imgObj.PageIndex = pageIndex
                imgObj.X = meta.X : imgObj.Y = meta.Y
                imgObj.Width = meta.Width : imgObj.Height = meta.Height
                imgObj.Rotation = ToQuarterTurn(meta.Rotation)
                imgObj.ImageData = meta.ImageData
                editorManager.AddObject(imgObj)
                Return True
            End If

        Catch ex As Exception
            ' Fallback: andere Handler versuchen lassen
        End Try
        ' Reached only after an exception, because every prefix IsJsonObjectPayload accepts has a
        ' branch above that returns.
        Return False
    End Function

    ''' <summary>
    ''' Maps a stored integer to a head style: 1 gives OpenArrow, and every other value, such as 0,
    ''' 2 or -1, gives ClosedArrow.
    ''' </summary>
    Private Shared Function ToHeadStyle(value As Integer) As ArrowHeadStyle
        Return If(value = 1, ArrowHeadStyle.OpenArrow, ArrowHeadStyle.ClosedArrow)
    End Function

    ''' <summary>
    ''' Normalises the angle with PageGeometry.NormalizeRotation and keeps it only if the result is
    ''' a multiple of 90. Any other result becomes 0; it is not rounded to the nearest quarter turn.
    ''' </summary>
    Private Shared Function ToQuarterTurn(value As Integer) As Integer
        Dim n = PageGeometry.NormalizeRotation(value)
        Return If(n Mod 90 = 0, n, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the editor's objects from the annotations of the PDF at filePath. It returns True
    ''' if at least one annotation carried a recognised prefix. Errors opening or reading the file
    ''' propagate once the reader is closed, and objects added before the error stay in the manager.
    ''' </summary>
    Public Function LoadFromPdf(filePath As String, editorManager As EditorDocumentManager) As Boolean
        If editorManager Is Nothing Then Throw New ArgumentNullException(NameOf(editorManager))

        ' The manager is cleared before the file is opened, so a file that fails to open still
        ' leaves it empty. It also means the readers' duplicate-Id checks only match objects read
        ' earlier from this same file.
        editorManager.ClearAllObjects()

        ' Set on prefix alone, before any parsing, so a recognised but unreadable payload still
        ' makes the method return True.
        Dim hasQuataviaMetadata As Boolean = False

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(filePath)

            ' PdfReader pages are 1-based. Every reader receives pageNumber - 1 because editor
            ' objects use 0-based page indexes.
            For pageNumber = 1 To reader.NumberOfPages
                Dim pageDict = reader.GetPageN(pageNumber)
                Dim annotations = pageDict.GetAsArray(PdfName.Annots)
                If annotations Is Nothing Then Continue For

                For i = 0 To annotations.Size - 1
                    ' Annots entries are usually indirect references, and GetPdfObject resolves
                    ' them. Entries that do not resolve to a dictionary are skipped.
                    Dim pdfObj As PdfObject = PdfReader.GetPdfObject(annotations(i))
                    If pdfObj Is Nothing OrElse Not pdfObj.IsDictionary() Then Continue For

                    Dim dict As PdfDictionary = DirectCast(pdfObj, PdfDictionary)

                    ' Zuerst: Neue modulare Editor-Objekte versuchen.
                    Dim noteMetadata = dict.GetAsString(NOTE_METADATA_KEY)
                    ' Only annotations with the custom key enter this block. Annotations without
                    ' it go straight to the legacy import below.
                    If noteMetadata IsNot Nothing Then
                        Dim payload = noteMetadata.ToUnicodeString()
                        If IsQuataviaMetadataPayload(payload) Then
                            hasQuataviaMetadata = True
                        End If

                        ' Neues JSON-Format (V2+) versuchen
                        If TryDeserializeJsonObject(payload, pageNumber - 1, editorManager) Then
                            Continue For
                        End If

                        ' Bild-Metadaten haben Vorrang vor Text oder Note importieren
                        If payload.StartsWith(IMAGE_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                            If DeserializeImageV1(payload, pageNumber - 1, editorManager) Then Continue For
                        End If
                        ' Neue Text-Metadaten (eigenständiger Textblock)
                        If payload.StartsWith(TEXT_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                            ' The text, line and free-arrow V1 readers each take their payload
                            ' only on success. When one returns False, the payload continues on to
                            ' DeserializeEditorNote and the legacy import.
                            If DeserializeTextV1(payload, pageNumber - 1, editorManager) Then Continue For
                        End If
                        ' Linien-Metadaten
                        If payload.StartsWith(LINE_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                            If DeserializeLineV1(payload, pageNumber - 1, editorManager) Then Continue For
                        End If
                        ' Freihand-Pfeil-Metadaten
                        If payload.StartsWith(FREE_ARROW_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
                            If DeserializeFreeArrowV1(payload, pageNumber - 1, editorManager) Then Continue For
                        End If

                        ' Versuche zuerst die echten EditorNotes mit Pfeil wiederherzustellen.
                        If DeserializeEditorNote(payload, pageNumber - 1, editorManager) Then
                            Continue For
                        End If

                    End If

                    ' Fremde Textnotizen ohne eigene Metadaten ebenfalls importieren.
                    ImportLegacyTextAnnotation(reader, dict, pageNumber, editorManager)
                Next
            Next
        Finally
            ' Errors from Close are swallowed so they cannot replace an exception already thrown
            ' from the loop.
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try
        Return hasQuataviaMetadata
    End Function

    ''' <summary>
    ''' Read-only probe that returns True at the first annotation with a recognised payload. A blank
    ''' path, a missing file or any error while reading gives False instead of an exception, unlike
    ''' LoadFromPdf. Nothing is added to any editor manager.
    ''' </summary>
    Public Function ContainsQuataviaMetadata(filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Return False
        End If

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(filePath)
            For pageNumber = 1 To reader.NumberOfPages
                Dim pageDict = reader.GetPageN(pageNumber)
                Dim annotations = pageDict.GetAsArray(PdfName.Annots)
                If annotations Is Nothing Then Continue For

                For i = 0 To annotations.Size - 1
                    ' TryCast folds the null check and the non-dictionary check into one test.
                    Dim dict As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotations(i)), PdfDictionary)
                    If dict Is Nothing Then Continue For

                    Dim noteMetadata = dict.GetAsString(NOTE_METADATA_KEY)
                    If noteMetadata IsNot Nothing AndAlso IsQuataviaMetadataPayload(noteMetadata.ToUnicodeString()) Then
                        Return True
                    End If
                Next
            Next
        Catch
            Return False
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Must know every prefix that any reader handles, JSON and pipe-separated alike. Otherwise
    ''' LoadFromPdf and ContainsQuataviaMetadata miss that format.
    ''' </summary>
    Private Function IsQuataviaMetadataPayload(payload As String) As Boolean
        If String.IsNullOrEmpty(payload) Then Return False
        ' JSON prefixes are delegated to IsJsonObjectPayload. The pipe-field prefixes and every
        ' note version, V7 included, are listed below because that list does not hold them.
        If IsJsonObjectPayload(payload) Then Return True
        Return payload.StartsWith(IMAGE_METADATA_PREFIX_V1, StringComparison.Ordinal) OrElse
               payload.StartsWith(TEXT_METADATA_PREFIX_V1, StringComparison.Ordinal) OrElse
               payload.StartsWith(LINE_METADATA_PREFIX_V1, StringComparison.Ordinal) OrElse
               payload.StartsWith(FREE_ARROW_METADATA_PREFIX_V1, StringComparison.Ordinal) OrElse
               payload.StartsWith(RECTANGLE_METADATA_PREFIX_V1, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V1, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V2, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V3, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V4, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V5, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V6, StringComparison.Ordinal) OrElse
               payload.StartsWith(NOTE_METADATA_PREFIX_V7, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Writes one hidden annotation per saveable object across all pages. The type checks run in
    ''' this order and the first match wins, so if one of these types derives from another, moving a
    ''' check changes which serializer runs. Objects that match none of the types and are not notes
    ''' are not written.
    ''' </summary>
    Public Sub AddMetadataToStamper(stamper As PdfStamper, editorManager As EditorDocumentManager)
        If stamper Is Nothing Then Throw New ArgumentNullException(NameOf(stamper))
        If editorManager Is Nothing Then Throw New ArgumentNullException(NameOf(editorManager))

        ' Tracks note Ids already written, so a note that shows up more than once in the page
        ' lists produces only one annotation.
        Dim processedNotes As New HashSet(Of Guid)
        For Each page In editorManager.Document.Pages
            For Each editorObj In page.Objects
                Dim inkObj = TryCast(editorObj, InkObject)
                If inkObj IsNot Nothing Then
                    AddInkMetadata(stamper, inkObj)
                    Continue For
                End If
                Dim dimObj = TryCast(editorObj, DimensionObject)
                If dimObj IsNot Nothing Then
                    AddDimensionMetadata(stamper, dimObj)
                    Continue For
                End If
                Dim measureObj = TryCast(editorObj, MeasureObject)
                If measureObj IsNot Nothing Then
                    AddMeasureMetadata(stamper, measureObj)
                    Continue For
                End If
                Dim scaleObj = TryCast(editorObj, PageScaleObject)
                If scaleObj IsNot Nothing Then
                    AddPageScaleMetadata(stamper, scaleObj)
                    Continue For
                End If
                Dim stampObj = TryCast(editorObj, StampObject)
                If stampObj IsNot Nothing Then
                    AddStampMetadata(stamper, stampObj)
                    Continue For
                End If
                Dim markupObj = TryCast(editorObj, TextMarkupObject)
                If markupObj IsNot Nothing Then
                    AddMarkupMetadata(stamper, markupObj)
                    Continue For
                End If
                Dim stickyObj = TryCast(editorObj, StickyNoteObject)
                If stickyObj IsNot Nothing Then
                    AddStickyMetadata(stamper, stickyObj)
                    Continue For
                End If
                Dim imageObj = TryCast(editorObj, ImageObject)
                If imageObj IsNot Nothing Then
                    AddImageMetadata(stamper, imageObj)
                    Continue For
                End If
                Dim textObj = TryCast(editorObj, TextObject)
                If textObj IsNot Nothing Then
                    AddTextMetadata(stamper, textObj)
                    Continue For
                End If
                Dim rectObj = TryCast(editorObj, RectangleObject)
                If rectObj IsNot Nothing Then
                    AddRectangleMetadata(stamper, rectObj)
                    Continue For
                End If
                Dim freeArrowObj = TryCast(editorObj, FreeArrowObject)
                If freeArrowObj IsNot Nothing Then
                    AddFreeArrowMetadata(stamper, freeArrowObj)
                    Continue For
                End If
                Dim lineObj = TryCast(editorObj, LineObject)
                If lineObj IsNot Nothing Then
                    AddLineMetadata(stamper, lineObj)
                    Continue For
                End If
                Dim note = TryCast(editorObj, NoteObject)
                If note Is Nothing OrElse processedNotes.Contains(note.Id) Then
                    Continue For
                End If

                processedNotes.Add(note.Id)
                ' The arrow found for the note is folded into the note's own payload. When none is
                ' found, SerializeEditorNote receives Nothing and leaves the arrow section as
                ' NoteMetadata created it.
                Dim arrow = editorManager.FindArrowForNote(note)
                AddNoteMetadata(stamper, note, arrow)
            Next
        Next
    End Sub


    ''' <summary>
    ''' ImageData is a byte array, which System.Text.Json writes as a Base64 string inside the JSON.
    ''' </summary>
    Private Function SerializeImage(imageObject As ImageObject) As String
        Dim meta As New ImageMetadata()
        meta.Id = imageObject.Id
        meta.X = imageObject.X
        meta.Y = imageObject.Y
        meta.Width = imageObject.Width
        meta.Height = imageObject.Height
        meta.Rotation = imageObject.Rotation
        meta.ImageData = imageObject.ImageData
        Return IMAGE_METADATA_PREFIX_V2 & JsonSerializer.Serialize(meta)
    End Function

    Private Sub AddImageMetadata(stamper As PdfStamper, imageObject As ImageObject)
        ' Objects without image bytes are not saved at all. This matches the loader, which rejects
        ' image payloads with empty data.
        If imageObject Is Nothing OrElse imageObject.ImageData Is Nothing OrElse imageObject.ImageData.Length = 0 Then
            Return
        End If

        Dim payload = SerializeImage(imageObject)
        ' A 1x1 rectangle at the image's X and Y that only anchors the annotation on the page. The
        ' real geometry is carried in the payload.
        Dim rectangle As New Rectangle(imageObject.X, imageObject.Y, imageObject.X + 1.0F, imageObject.Y + 1.0F)
        ' The payload is also passed as the annotation's Contents. LoadFromPdf ignores Contents
        ' for keyed annotations and reads the custom key instead.
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        ' 34 is the sum of the PDF annotation flags Hidden (2) and NoView (32), so viewers neither
        ' show nor print the marker annotation.
        Const hiddenNoViewFlags As Integer = 34
        annot.Put(PdfName.F, New PdfNumber(hiddenNoViewFlags))
        ' This key, not Contents, is what LoadFromPdf, ContainsQuataviaMetadata and
        ' RemoveEditorMetadata look for.
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        ' Stamper pages are 1-based and editor page indexes 0-based, hence the + 1; LoadFromPdf
        ' subtracts it again on the way back.
        stamper.AddAnnotation(annot, imageObject.PageIndex + 1)
    End Sub


    ''' <summary>
    ''' Reads the pipe-separated image format: Id, X, Y, Width, Height, rotation, Base64 image
    ''' bytes. Fewer than 7 fields fail. Any exception, such as invalid Base64, is caught and
    ''' returns False.
    ''' </summary>
    Private Function DeserializeImageV1(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(IMAGE_METADATA_PREFIX_V1.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 7 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim imageObject As New ImageObject()
            Dim parsedId As Guid
            ' An unparsable Id is not an error: the object keeps its own Id and the duplicate
            ' check is skipped.
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                imageObject.Id = parsedId
            End If

            imageObject.PageIndex = pageIndex
            imageObject.X = ParseSingle(raw(1), ci)
            imageObject.Y = ParseSingle(raw(2), ci)
            ' Unparsable sizes default to 100, and then any size below 1 is raised to 1: a stored
            ' 0 or -20 loads as 1.
            imageObject.Width = ParseSingle(raw(3), ci, 100.0F)
            imageObject.Height = ParseSingle(raw(4), ci, 100.0F)
            imageObject.Width = Math.Max(1.0F, imageObject.Width)
            imageObject.Height = Math.Max(1.0F, imageObject.Height)
            imageObject.Rotation = 0
            Dim rotValue As Integer
            If Integer.TryParse(raw(5), NumberStyles.Integer, ci, rotValue) Then
                ' Brings any integer into 0..359: -90 gives (-90 + 360) mod 360 = 270, and 450
                ' gives 90. Only exact quarter turns are kept, so 45 leaves the rotation at 0.
                rotValue = ((rotValue Mod 360) + 360) Mod 360
                Select Case rotValue
                    Case 0, 90, 180, 270
                        imageObject.Rotation = rotValue
                End Select
            End If

            ' A blank image field fails before decoding. A field that decodes to no bytes also
            ' fails.
            If String.IsNullOrWhiteSpace(raw(6)) Then Return False

            imageObject.ImageData = Convert.FromBase64String(raw(6))
            If imageObject.ImageData Is Nothing OrElse imageObject.ImageData.Length = 0 Then Return False

            editorManager.AddObject(imageObject)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Text objects are saved in the V2 JSON format. The V1 pipe format is handled only by the
    ''' reader below.
    ''' </summary>
    Private Function SerializeText(textObject As TextObject) As String
        Dim meta As New TextMetadata()
        meta.Id = textObject.Id
        meta.X = textObject.X
        meta.Y = textObject.Y
        meta.Width = textObject.Width
        meta.Height = textObject.Height
        meta.Text = If(textObject.Text, String.Empty)
        meta.FontFamily = textObject.FontFamily
        meta.FontSize = textObject.FontSize
        meta.TextColor = textObject.TextColor.ToArgb()
        meta.Bold = textObject.Bold
        meta.Italic = textObject.Italic
        meta.Underline = textObject.Underline
        meta.BorderEnabled = textObject.BorderEnabled
        meta.BorderColor = textObject.BorderColor.ToArgb()
        meta.BorderWidth = textObject.BorderWidth
        meta.Rotation = textObject.Rotation
        Return TEXT_METADATA_PREFIX_V2 & JsonSerializer.Serialize(meta)
    End Function

    ''' <summary>
    ''' Fields: Id, X, Y, Width, Height, Base64 text, Base64 font name, font size, text color, bold,
    ''' italic. Border enabled, border color, border width, underline and rotation follow at indexes
    ''' 11 to 15. At least 11 fields are required; each optional field is read only when the payload
    ''' is long enough, so shorter payloads keep the defaults set before them.
    ''' </summary>
    Private Function DeserializeTextV1(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(TEXT_METADATA_PREFIX_V1.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 11 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim textObject As New TextObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                textObject.Id = parsedId
            End If

            textObject.PageIndex = pageIndex
            textObject.X = ParseSingle(raw(1), ci)
            textObject.Y = ParseSingle(raw(2), ci)
            textObject.Width = ParseSingle(raw(3), ci, DEFAULT_NOTE_WIDTH)
            textObject.Height = ParseSingle(raw(4), ci, 40.0F)
            ' Text and font name are UTF-8 encoded as Base64. The Base64 alphabet has no pipe, so
            ' a pipe inside them cannot shift the field positions. Invalid Base64 throws, and the
            ' method returns False.
            textObject.Text = Text.Encoding.UTF8.GetString(Convert.FromBase64String(raw(5)))
            textObject.FontFamily = Text.Encoding.UTF8.GetString(Convert.FromBase64String(raw(6)))
            If String.IsNullOrWhiteSpace(textObject.FontFamily) Then textObject.FontFamily = "Segoe UI"
            textObject.FontSize = ParseSingle(raw(7), ci, 12.0F)
            ' The font size falls back to 12 when unparsable and is then raised to at least 1.
            textObject.FontSize = Math.Max(1.0F, textObject.FontSize)
            textObject.TextColor = ParseColor(raw(8), Color.Black)

            Dim parsedBold As Boolean
            ' Boolean.TryParse accepts true or false in any letter case; anything else leaves the
            ' flag False.
            If Boolean.TryParse(raw(9), parsedBold) Then
                textObject.Bold = parsedBold
            Else
                textObject.Bold = False
            End If

            Dim parsedItalic As Boolean
            If Boolean.TryParse(raw(10), parsedItalic) Then
                textObject.Italic = parsedItalic
            Else
                textObject.Italic = False
            End If

            ' Defaults for the optional trailing fields, set before those fields are read so
            ' shorter payloads still get defined values.
            textObject.BorderEnabled = False
            textObject.BorderColor = Color.Black
            textObject.BorderWidth = 1.0F
            textObject.Underline = False

            textObject.Rotation = 0

            Dim parsedBorderEnabled As Boolean
            If raw.Length >= 12 AndAlso Boolean.TryParse(raw(11), parsedBorderEnabled) Then
                textObject.BorderEnabled = parsedBorderEnabled
            End If

            If raw.Length >= 13 Then
                textObject.BorderColor = ParseColor(raw(12), Color.Black)
            End If

            If raw.Length >= 14 Then
                ' An unparsable border width gives 1, and a negative one becomes 0.
                textObject.BorderWidth = ParseSingle(raw(13), ci, 1.0F)
                textObject.BorderWidth = Math.Max(0.0F, textObject.BorderWidth)
            End If

            Dim parsedUnderline As Boolean
            If raw.Length >= 15 AndAlso Boolean.TryParse(raw(14), parsedUnderline) Then
                textObject.Underline = parsedUnderline
            End If

            If raw.Length >= 16 Then
                Dim rotParsed As Integer
                If Integer.TryParse(raw(15), NumberStyles.Integer, ci, rotParsed) Then
                    rotParsed = ((rotParsed Mod 360) + 360) Mod 360
                    Select Case rotParsed
                        Case 0, 90, 180, 270
                            textObject.Rotation = rotParsed
                    End Select
                End If
            End If
            ' Size clamping runs after all fields are read, so a width or height of 0 loads as 1.
            textObject.Width = Math.Max(1.0F, textObject.Width)
            textObject.Height = Math.Max(1.0F, textObject.Height)

            editorManager.AddObject(textObject)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Head styles are stored as integers and read back by ToHeadStyle, which maps 1 to OpenArrow
    ''' and everything else to ClosedArrow. The round trip therefore depends on the enum's integer
    ''' values.
    ''' </summary>
    Private Function SerializeFreeArrow(arrow As FreeArrowObject) As String
        Dim meta As New FreeArrowMetadata()
        meta.Id = arrow.Id
        meta.StartX = arrow.StartX
        meta.StartY = arrow.StartY
        meta.EndX = arrow.EndX
        meta.EndY = arrow.EndY
        meta.LineWidth = arrow.LineWidth
        meta.LineColor = arrow.LineColor.ToArgb()
        meta.HeadLength = arrow.HeadLength
        meta.HeadWidth = arrow.HeadWidth
        meta.HeadStyle = CInt(arrow.HeadStyle)
        meta.HasStartHead = arrow.HasStartHead
        meta.StartHeadStyle = CInt(arrow.StartHeadStyle)
        Return FREE_ARROW_METADATA_PREFIX_V2 & JsonSerializer.Serialize(meta)
    End Function

    Private Sub AddFreeArrowMetadata(stamper As PdfStamper, arrow As FreeArrowObject)
        Dim payload = SerializeFreeArrow(arrow)
        ' Anchored at the arrow's start point; the end point and head settings are carried only in
        ' the payload.
        Dim rectangle As New Rectangle(arrow.StartX, arrow.StartY, arrow.StartX + 1.0F, arrow.StartY + 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        Const hiddenNoViewFlags As Integer = 34
        annot.Put(PdfName.F, New PdfNumber(hiddenNoViewFlags))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, arrow.PageIndex + 1)
    End Sub

    ''' <summary>
    ''' Lines are saved in the V2 JSON format, with color as a packed ARGB integer.
    ''' </summary>
    Private Function SerializeLine(line As LineObject) As String
        Dim meta As New LineMetadata()
        meta.Id = line.Id
        meta.StartX = line.StartX
        meta.StartY = line.StartY
        meta.EndX = line.EndX
        meta.EndY = line.EndY
        meta.LineWidth = line.LineWidth
        meta.LineColor = line.LineColor.ToArgb()
        Return LINE_METADATA_PREFIX_V2 & JsonSerializer.Serialize(meta)
    End Function

    Private Sub AddLineMetadata(stamper As PdfStamper, line As LineObject)
        Dim payload = SerializeLine(line)
        Dim rectangle As New Rectangle(line.StartX, line.StartY, line.StartX + 1.0F, line.StartY + 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        Const hiddenNoViewFlags As Integer = 34
        annot.Put(PdfName.F, New PdfNumber(hiddenNoViewFlags))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, line.PageIndex + 1)
    End Sub

    Private Sub AddNoteMetadata(stamper As PdfStamper, note As NoteObject, arrow As ArrowObject)
        Dim payload = SerializeEditorNote(note, arrow)
        ' Unlike the other anchors, this 1x1 rectangle lies just below note.Y, spanning Y - 1 to
        ' Y.
        Dim rectangle As New Rectangle(note.X, note.Y - 1.0F, note.X + 1.0F, note.Y)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        Const hiddenNoViewFlags As Integer = 34
        annot.Put(PdfName.F, New PdfNumber(hiddenNoViewFlags))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, note.PageIndex + 1)
    End Sub

    Private Sub AddInkMetadata(stamper As PdfStamper, ink As InkObject)
        ' An ink object without strokes is not saved. The loader would reject such a payload
        ' anyway.
        If ink Is Nothing OrElse ink.Strokes.Count = 0 Then Return
        Dim meta As New InkMetadata()
        meta.Id = ink.Id
        meta.LineWidth = ink.LineWidth
        meta.LineColor = ink.LineColor.ToArgb()
        meta.Opacity = ink.Opacity
        meta.IsHighlighter = ink.IsHighlighter
        ' Strokes als flaches float[] serialisieren (x,y,x,y,...)
        For Each strokePoints In ink.Strokes
            Dim flat(strokePoints.Count * 2 - 1) As Single
            For i = 0 To strokePoints.Count - 1
                flat(i * 2) = strokePoints(i).X
                flat(i * 2 + 1) = strokePoints(i).Y
            Next
            meta.Strokes.Add(flat)
        Next
        Dim payload = INK_METADATA_PREFIX_V2 & JsonSerializer.Serialize(meta)
        ' The annotation is anchored at the first point of the first stroke.
        Dim firstPt = ink.Strokes(0)(0)
        Dim rectangle As New Rectangle(firstPt.X, firstPt.Y, firstPt.X + 1.0F, firstPt.Y + 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, ink.PageIndex + 1)
    End Sub

    Private Sub AddDimensionMetadata(stamper As PdfStamper, dimension As DimensionObject)
        If dimension Is Nothing Then Return
        Dim meta = DimensionMetadata.FromObject(dimension)
        Dim payload = DIMENSION_METADATA_PREFIX_V1 & JsonSerializer.Serialize(meta)
        ' Dimensions, page scales, measures, stamps, markups and sticky notes use a fixed 1x1
        ' anchor at the page origin. All their geometry is carried in the payload.
        Dim rectangle As New Rectangle(0, 0, 1.0F, 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, dimension.PageIndex + 1)
    End Sub

    Private Sub AddPageScaleMetadata(stamper As PdfStamper, pageScale As PageScaleObject)
        If pageScale Is Nothing Then Return
        Dim meta As New PageScaleMetadata() With {
            .Id = pageScale.Id,
            .ScaleFactor = pageScale.ScaleFactor,
            .Unit = If(pageScale.Unit, "mm")
        }
        Dim payload = PAGESCALE_METADATA_PREFIX_V1 & JsonSerializer.Serialize(meta)
        Dim rectangle As New Rectangle(0, 0, 1.0F, 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, pageScale.PageIndex + 1)
    End Sub

    Private Sub AddMeasureMetadata(stamper As PdfStamper, measure As MeasureObject)
        If measure Is Nothing Then Return
        ' Measures below the loader's point threshold are not saved: fewer than 1 point for a
        ' count, fewer than 2 otherwise.
        If measure.Points.Count < If(measure.IsCount, 1, 2) Then Return
        Dim meta = MeasureMetadata.FromObject(measure)
        Dim payload = MEASURE_METADATA_PREFIX_V1 & JsonSerializer.Serialize(meta)
        Dim rectangle As New Rectangle(0, 0, 1.0F, 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, measure.PageIndex + 1)
    End Sub

    Private Sub AddStampMetadata(stamper As PdfStamper, stamp As StampObject)
        If stamp Is Nothing Then Return
        Dim meta As New StampMetadata() With {
            .Id = stamp.Id,
            .X = stamp.X,
            .Y = stamp.Y,
            .Width = stamp.Width,
            .Height = stamp.Height,
            .StampText = If(stamp.StampText, ""),
            .Subtitle = If(stamp.Subtitle, ""),
            .StampColor = stamp.StampColor.ToArgb(),
            .ShowSubtitle = stamp.ShowSubtitle,
            .Rotation = stamp.Rotation
        }
        Dim payload = STAMP_METADATA_PREFIX_V1 & JsonSerializer.Serialize(meta)
        Dim rectangle As New Rectangle(0, 0, 1.0F, 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, stamp.PageIndex + 1)
    End Sub

    Private Sub AddMarkupMetadata(stamper As PdfStamper, markup As TextMarkupObject)
        ' Nothing is saved for a markup without rectangles. Each rectangle is stored as [X, Y,
        ' Width, Height], the layout the loader expects.
        If markup Is Nothing OrElse markup.Rects.Count = 0 Then Return
        Dim meta As New TextMarkupMetadata() With {
            .Id = markup.Id,
            .Kind = If(markup.Kind, "Highlight"),
            .MarkupColor = markup.MarkupColor.ToArgb(),
            .MarkedText = If(markup.MarkedText, "")
        }
        For Each r As Drawing.RectangleF In markup.Rects
            meta.Rects.Add(New Single() {r.X, r.Y, r.Width, r.Height})
        Next
        Dim payload = MARKUP_METADATA_PREFIX_V1 & JsonSerializer.Serialize(meta)
        Dim rectangle As New Rectangle(0, 0, 1.0F, 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, markup.PageIndex + 1)
    End Sub

    Private Sub AddStickyMetadata(stamper As PdfStamper, sticky As StickyNoteObject)
        If sticky Is Nothing Then Return
        Dim meta As New StickyMetadata() With {
            .Id = sticky.Id,
            .X = sticky.X,
            .Y = sticky.Y,
            .Text = If(sticky.Text, ""),
            .NoteColor = sticky.NoteColor.ToArgb(),
            .IconName = If(sticky.IconName, "Comment")
        }
        Dim payload = STICKY_METADATA_PREFIX_V1 & JsonSerializer.Serialize(meta)
        Dim rectangle As New Rectangle(0, 0, 1.0F, 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        annot.Put(PdfName.F, New PdfNumber(34))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, sticky.PageIndex + 1)
    End Sub

    Private Sub AddRectangleMetadata(stamper As PdfStamper, rectangle As RectangleObject)
        If rectangle Is Nothing Then
            Return
        End If

        Dim payload = SerializeRectangle(rectangle)
        ' Anchored at the rectangle's X and Y. Size, colors and the ellipse flag are carried in
        ' the payload.
        Dim drawingRectangle As New Rectangle(rectangle.X, rectangle.Y, rectangle.X + 1.0F, rectangle.Y + 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, drawingRectangle, "VB PDF Editor", payload, False, "Comment")
        Const hiddenNoViewFlags As Integer = 34
        annot.Put(PdfName.F, New PdfNumber(hiddenNoViewFlags))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, rectangle.PageIndex + 1)
    End Sub

    Private Sub AddTextMetadata(stamper As PdfStamper, textObject As TextObject)
        If textObject Is Nothing Then
            Return
        End If

        Dim payload = SerializeText(textObject)
        ' Anchored at the text block's X and Y. Text, font, border and rotation are carried in the
        ' JSON payload.
        Dim rectangle As New Rectangle(textObject.X, textObject.Y, textObject.X + 1.0F, textObject.Y + 1.0F)
        Dim annot = PdfAnnotation.CreateText(stamper.Writer, rectangle, "VB PDF Editor", payload, False, "Comment")
        Const hiddenNoViewFlags As Integer = 34
        annot.Put(PdfName.F, New PdfNumber(hiddenNoViewFlags))
        annot.Put(NOTE_METADATA_KEY, New PdfString(payload))
        stamper.AddAnnotation(annot, textObject.PageIndex + 1)
    End Sub

    Private Function SerializeRectangle(rectangle As RectangleObject) As String
        Dim meta As New RectangleMetadata()
        meta.Id = rectangle.Id
        meta.X = rectangle.X
        meta.Y = rectangle.Y
        meta.Width = rectangle.Width
        meta.Height = rectangle.Height
        meta.LineWidth = rectangle.LineWidth
        meta.LineColor = rectangle.LineColor.ToArgb()
        meta.FillEnabled = rectangle.FillEnabled
        meta.FillColor = rectangle.FillColor.ToArgb()
        meta.FillOpacity = rectangle.FillOpacity
        meta.IsEllipse = rectangle.IsEllipse
        Return RECTANGLE_METADATA_PREFIX_V2 & JsonSerializer.Serialize(meta)
    End Function

    ''' <summary>
    ''' Notes are saved in the V7 JSON format, with the linked arrow's fields inside the same
    ''' payload. Null title and text are written as empty strings.
    ''' </summary>
    Private Function SerializeEditorNote(note As NoteObject, arrow As ArrowObject) As String
        Dim meta As New NoteMetadata()
        meta.NoteId = note.Id
        meta.X = note.X
        meta.Y = note.Y
        meta.Width = note.Width
        meta.Height = note.Height
        meta.Title = If(note.Title, String.Empty)
        meta.Text = If(note.Text, String.Empty)
        meta.FontSize = note.FontSize
        meta.Padding = note.Padding
        meta.Rotation = note.Rotation
        meta.AutoSizeToText = note.AutoSizeToText
        meta.ImportedOldNote = note.ImportedOldNote
        meta.BackgroundColor = note.BackgroundColor.ToArgb()
        meta.ForeColor = note.ForeColor.ToArgb()
        meta.BorderColor = note.BorderColor.ToArgb()

        ' Only the arrow's end point, head sizes, line settings and head style are stored; no
        ' start point is written.
        If arrow IsNot Nothing Then
            meta.Arrow.Id = arrow.Id
            meta.Arrow.EndX = arrow.EndX
            meta.Arrow.EndY = arrow.EndY
            meta.Arrow.HeadLength = arrow.HeadLength
            meta.Arrow.HeadWidth = arrow.HeadWidth
            meta.Arrow.LineWidth = arrow.LineWidth
            meta.Arrow.LineColor = arrow.LineColor.ToArgb()
            meta.Arrow.HeadStyle = CInt(arrow.HeadStyle)
        End If

        Return NOTE_METADATA_PREFIX_V7 & JsonSerializer.Serialize(meta)
    End Function

    ''' <summary>
    ''' Rebuilds a note and its arrow from V7 JSON. Non-positive sizes fall back to width 180,
    ''' height 60 and font size 9, and a negative padding becomes 0. The note is always added
    ''' together with an arrow, even when the payload has no arrow section. Any exception returns
    ''' False.
    ''' </summary>
    Private Function DeserializeV7(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim meta = JsonSerializer.Deserialize(Of NoteMetadata)(payload.Substring(NOTE_METADATA_PREFIX_V7.Length))
            If meta Is Nothing Then Return False
            ' Only the note's Id is checked against the manager; the arrow's Id is not.
            If meta.NoteId <> Guid.Empty AndAlso editorManager.ContainsObject(meta.NoteId) Then Return True
            Dim note As New NoteObject()
            If meta.NoteId <> Guid.Empty Then
                note.Id = meta.NoteId
            End If
            note.PageIndex = pageIndex
            note.X = meta.X
            note.Y = meta.Y
            note.Width = If(meta.Width > 0.0F, meta.Width, DEFAULT_NOTE_WIDTH)
            note.Height = If(meta.Height > 0.0F, meta.Height, DEFAULT_NOTE_HEIGHT)
            note.Title = If(meta.Title, String.Empty)
            note.Text = If(meta.Text, String.Empty)
            note.FontSize = If(meta.FontSize > 0.0F, meta.FontSize, 9.0F)
            note.Padding = Math.Max(0.0F, meta.Padding)
            note.AutoSizeToText = meta.AutoSizeToText
            note.ImportedOldNote = meta.ImportedOldNote
            note.BackgroundColor = Color.FromArgb(meta.BackgroundColor)
            note.ForeColor = Color.FromArgb(meta.ForeColor)
            note.BorderColor = Color.FromArgb(meta.BorderColor)

            ' Same quarter-turn rule as ToQuarterTurn, written out inline: a normalised angle that
            ' is not a multiple of 90 becomes 0.
            Dim noteNormalizedRotation = PageGeometry.NormalizeRotation(meta.Rotation)
            note.Rotation = If(noteNormalizedRotation Mod 90 = 0, noteNormalizedRotation, 0)

            ' A payload with a null Arrow still yields an arrow, built from a fresh
            ' NoteArrowMetadata and the default sizes below.
            Dim arrowMeta = If(meta.Arrow, New NoteArrowMetadata())
            Dim arrow As New ArrowObject()
            If arrowMeta.Id <> Guid.Empty Then
                arrow.Id = arrowMeta.Id
            End If
            arrow.PageIndex = pageIndex
            arrow.EndX = arrowMeta.EndX
            arrow.EndY = arrowMeta.EndY
            arrow.HeadLength = If(arrowMeta.HeadLength > 0.0F, arrowMeta.HeadLength, DEFAULT_ARROW_LENGTH)
            arrow.HeadWidth = If(arrowMeta.HeadWidth > 0.0F, arrowMeta.HeadWidth, DEFAULT_ARROW_WIDTH)
            arrow.LineWidth = If(arrowMeta.LineWidth > 0.0F, arrowMeta.LineWidth, DEFAULT_ARROW_LINE_WIDTH)
            arrow.LineColor = Color.FromArgb(arrowMeta.LineColor)
            ' A stored 1 gives OpenArrow; anything else gives ClosedArrow.
            arrow.HeadStyle = If(arrowMeta.HeadStyle = 1, ArrowHeadStyle.OpenArrow, ArrowHeadStyle.ClosedArrow)

            ' AddNoteWithArrow registers the note and its arrow together, so the arrow is not
            ' added separately.
            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fields: Id, StartX, StartY, EndX, EndY, line width, line color, head length, head width.
    ''' These are optionally followed by head style, start-head flag and start-head style. At least
    ''' 9 fields are required.
    ''' </summary>
    Private Function DeserializeFreeArrowV1(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(FREE_ARROW_METADATA_PREFIX_V1.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 9 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim arrow As New FreeArrowObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                arrow.Id = parsedId
            End If

            arrow.PageIndex = pageIndex
            arrow.StartX = ParseSingle(raw(1), ci)
            arrow.StartY = ParseSingle(raw(2), ci)
            arrow.EndX = ParseSingle(raw(3), ci)
            arrow.EndY = ParseSingle(raw(4), ci)
            ' Unparsable values fall back to line width 2, black, head length 12 and head width 7.
            ' Unparsable coordinates become 0.
            arrow.LineWidth = ParseSingle(raw(5), ci, 2.0F)
            arrow.LineColor = ParseColor(raw(6), Color.Black)
            arrow.HeadLength = ParseSingle(raw(7), ci, 12.0F)
            arrow.HeadWidth = ParseSingle(raw(8), ci, 7.0F)

            Dim headStyleValue As Integer
            ' The head style at index 9 is optional. Only 1 switches it to OpenArrow; anything
            ' else keeps the object's default.
            If raw.Length >= 10 AndAlso Integer.TryParse(raw(9), NumberStyles.Integer, ci, headStyleValue) Then
                If headStyleValue = 1 Then arrow.HeadStyle = ArrowHeadStyle.OpenArrow
            End If
            ' The start-head fields at 10 and 11 are read only as a pair, so with exactly 11
            ' fields the start head keeps its defaults. HasStartHead is true only for the text "1"
            ' after trimming.
            If raw.Length >= 12 Then
                arrow.HasStartHead = (raw(10).Trim() = "1")
                Dim startHeadValue As Integer
                If Integer.TryParse(raw(11), NumberStyles.Integer, ci, startHeadValue) Then
                    If startHeadValue = 1 Then arrow.StartHeadStyle = ArrowHeadStyle.OpenArrow
                End If
            End If

            editorManager.AddObject(arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fields: Id, StartX, StartY, EndX, EndY, line width, line color. At least 7 are required.
    ''' Unparsable values give 0 coordinates, width 2 and black.
    ''' </summary>
    Private Function DeserializeLineV1(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(LINE_METADATA_PREFIX_V1.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 7 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim line As New LineObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                line.Id = parsedId
            End If

            line.PageIndex = pageIndex
            line.StartX = ParseSingle(raw(1), ci)
            line.StartY = ParseSingle(raw(2), ci)
            line.EndX = ParseSingle(raw(3), ci)
            line.EndY = ParseSingle(raw(4), ci)
            line.LineWidth = ParseSingle(raw(5), ci, 2.0F)
            line.LineColor = ParseColor(raw(6), Color.Black)
            editorManager.AddObject(line)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Routes rectangle V1 and note V1 to V7 payloads to their readers. A blank payload or any
    ''' other prefix gives False, which sends the annotation on to the legacy import in LoadFromPdf.
    ''' </summary>
    Private Function DeserializeEditorNote(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        If String.IsNullOrWhiteSpace(payload) Then
            Return False
        ElseIf payload.StartsWith(RECTANGLE_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
            Return DeserializeRectangleV1(payload, pageIndex, editorManager)
        ElseIf payload.StartsWith(NOTE_METADATA_PREFIX_V7, StringComparison.Ordinal) Then
            Return DeserializeV7(payload, pageIndex, editorManager)
        End If
        If payload.StartsWith(NOTE_METADATA_PREFIX_V6, StringComparison.Ordinal) Then
            Return DeserializeV6(payload, pageIndex, editorManager)
        ElseIf payload.StartsWith(NOTE_METADATA_PREFIX_V5, StringComparison.Ordinal) Then
            Return DeserializeV5(payload, pageIndex, editorManager)
        ElseIf payload.StartsWith(NOTE_METADATA_PREFIX_V4, StringComparison.Ordinal) Then
            Return DeserializeV4(payload, pageIndex, editorManager)
        ElseIf payload.StartsWith(NOTE_METADATA_PREFIX_V3, StringComparison.Ordinal) Then
            Return DeserializeV3(payload, pageIndex, editorManager)
        ElseIf payload.StartsWith(NOTE_METADATA_PREFIX_V2, StringComparison.Ordinal) Then
            Return DeserializeV2(payload, pageIndex, editorManager)
        ElseIf payload.StartsWith(NOTE_METADATA_PREFIX_V1, StringComparison.Ordinal) Then
            Return DeserializeV1(payload, pageIndex, editorManager)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fields: Id, X, Y, Width, Height, line width, line color, fill color, fill enabled, fill
    ''' opacity. At least 10 are required. Unparsable values give a black line of width 2, a
    ''' LightYellow fill and fill disabled.
    ''' </summary>
    Private Function DeserializeRectangleV1(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(RECTANGLE_METADATA_PREFIX_V1.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 10 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim rectangle As New RectangleObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                rectangle.Id = parsedId
            End If

            rectangle.PageIndex = pageIndex
            rectangle.X = ParseSingle(raw(1), ci)
            rectangle.Y = ParseSingle(raw(2), ci)
            rectangle.Width = ParseSingle(raw(3), ci)
            rectangle.Height = ParseSingle(raw(4), ci)
            rectangle.LineWidth = ParseSingle(raw(5), ci, 2.0F)
            rectangle.LineColor = ParseColor(raw(6), Color.Black)
            rectangle.FillColor = ParseColor(raw(7), Color.LightYellow)

            Dim parsedFillEnabled As Boolean
            If Boolean.TryParse(raw(8), parsedFillEnabled) Then
                rectangle.FillEnabled = parsedFillEnabled
            Else
                rectangle.FillEnabled = False
            End If

            Dim parsedOpacity As Integer
            If Integer.TryParse(raw(9), NumberStyles.Integer, ci, parsedOpacity) Then
                ' Opacity is clamped to 0..100, and unparsable text gives 25: "150" becomes 100,
                ' "-5" becomes 0, and "abc" becomes 25.
                rectangle.FillOpacity = Math.Max(0, Math.Min(100, parsedOpacity))
            Else
                rectangle.FillOpacity = 25
            End If
            ' Sizes are raised to at least 1 after parsing, so an unparsable width (parsed as 0)
            ' loads as 1.
            rectangle.Width = Math.Max(1.0F, rectangle.Width)
            rectangle.Height = Math.Max(1.0F, rectangle.Height)

            editorManager.AddObject(rectangle)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fields: note Id, arrow Id, X, Y, Width, Height, arrow EndX, EndY, Base64 title, Base64 text,
    ''' head length, head width, arrow line width, auto-size, font size, background, fore and border
    ''' colors, and arrow color. Rotation at 19 and padding at 20 are optional. At least 19 fields
    ''' are required.
    ''' </summary>
    Private Function DeserializeV6(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(NOTE_METADATA_PREFIX_V6.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 19 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim note As New NoteObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                note.Id = parsedId
            End If
            note.PageIndex = pageIndex
            note.X = ParseSingle(raw(2), ci)
            note.Y = ParseSingle(raw(3), ci)
            note.Width = ParseSingle(raw(4), ci, DEFAULT_NOTE_WIDTH)
            note.Height = ParseSingle(raw(5), ci, DEFAULT_NOTE_HEIGHT)
            note.Title = FromBase64(raw(8))
            note.Text = FromBase64(raw(9))
            Dim autoSizeParsed As Boolean
            If Boolean.TryParse(raw(13), autoSizeParsed) Then
                note.AutoSizeToText = autoSizeParsed
            Else
                ' A missing or unreadable auto-size flag defaults to True.
                note.AutoSizeToText = True
            End If
            note.FontSize = ParseSingle(raw(14), ci, 9.0F)
            ' Unparsable colors fall back to fixed defaults: RGB 255,255,180 for the background,
            ' black text, RGB 180,150,0 for the border, and red for the arrow.
            note.BackgroundColor = ParseColor(raw(15), Color.FromArgb(255, 255, 180))
            note.ForeColor = ParseColor(raw(16), Color.Black)
            note.BorderColor = ParseColor(raw(17), Color.FromArgb(180, 150, 0))
            note.Rotation = 0
            ' Rotation at index 19 is optional and follows the same 0..359 and quarter-turn rule
            ' as the other readers; anything else leaves 0.
            If raw.Length >= 20 Then
                Dim parsedRotation As Integer
                If Integer.TryParse(raw(19), NumberStyles.Integer, ci, parsedRotation) Then
                    parsedRotation = ((parsedRotation Mod 360) + 360) Mod 360
                    Select Case parsedRotation
                        Case 0, 90, 180, 270
                            note.Rotation = parsedRotation
                    End Select
                End If
            End If
            If raw.Length >= 21 Then
                ' Padding at index 20 is optional. An unparsable value keeps the note's current
                ' padding, and a negative one becomes 0.
                note.Padding = Math.Max(0.0F, ParseSingle(raw(20), ci, note.Padding))
            End If

            Dim arrow As New ArrowObject()
            Dim arrowGuid As Guid
            ' Only V6 carries an arrow Id, at index 1. An empty or unparsable value leaves the
            ' arrow with its own Id.
            If Guid.TryParse(raw(1), arrowGuid) AndAlso arrowGuid <> Guid.Empty Then
                arrow.Id = arrowGuid
            End If
            arrow.PageIndex = pageIndex
            arrow.EndX = ParseSingle(raw(6), ci)
            arrow.EndY = ParseSingle(raw(7), ci)
            arrow.HeadLength = ParseSingle(raw(10), ci, DEFAULT_ARROW_LENGTH)
            arrow.HeadWidth = ParseSingle(raw(11), ci, DEFAULT_ARROW_WIDTH)
            arrow.LineWidth = ParseSingle(raw(12), ci, DEFAULT_ARROW_LINE_WIDTH)
            arrow.LineColor = ParseColor(raw(18), Color.Red)

            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same fields as V6 without the arrow Id and without rotation or padding: note Id, X, Y,
    ''' Width, Height, arrow end, title, text, head length, head width, line width, auto-size, font
    ''' size, background, fore, border and arrow color. At least 18 fields are required.
    ''' </summary>
    Private Function DeserializeV5(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(NOTE_METADATA_PREFIX_V5.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 18 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim note As New NoteObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                note.Id = parsedId
            End If
            note.PageIndex = pageIndex
            note.X = ParseSingle(raw(1), ci)
            note.Y = ParseSingle(raw(2), ci)
            note.Width = ParseSingle(raw(3), ci, DEFAULT_NOTE_WIDTH)
            note.Height = ParseSingle(raw(4), ci, DEFAULT_NOTE_HEIGHT)
            note.Title = FromBase64(raw(7))
            note.Text = FromBase64(raw(8))
            Dim autoSizeParsed As Boolean
            If Boolean.TryParse(raw(12), autoSizeParsed) Then
                note.AutoSizeToText = autoSizeParsed
            Else
                note.AutoSizeToText = True
            End If
            note.FontSize = ParseSingle(raw(13), ci, 9.0F)
            note.BackgroundColor = ParseColor(raw(14), Color.FromArgb(255, 255, 180))
            note.ForeColor = ParseColor(raw(15), Color.Black)
            note.BorderColor = ParseColor(raw(16), Color.FromArgb(180, 150, 0))

            Dim arrow As New ArrowObject()
            arrow.PageIndex = pageIndex
            arrow.EndX = ParseSingle(raw(5), ci)
            arrow.EndY = ParseSingle(raw(6), ci)
            arrow.HeadLength = ParseSingle(raw(9), ci, DEFAULT_ARROW_LENGTH)
            arrow.HeadWidth = ParseSingle(raw(10), ci, DEFAULT_ARROW_WIDTH)
            arrow.LineWidth = ParseSingle(raw(11), ci, DEFAULT_ARROW_LINE_WIDTH)
            arrow.LineColor = ParseColor(raw(17), Color.Red)

            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Layout matches V5 up to the auto-size flag at index 12, and at least 13 fields are required.
    ''' Font size, colors and arrow color are not stored, so the new objects keep their own defaults
    ''' for these.
    ''' </summary>
    Private Function DeserializeV4(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(NOTE_METADATA_PREFIX_V4.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 13 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim note As New NoteObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                note.Id = parsedId
            End If
            note.PageIndex = pageIndex
            note.X = ParseSingle(raw(1), ci)
            note.Y = ParseSingle(raw(2), ci)
            note.Width = ParseSingle(raw(3), ci, DEFAULT_NOTE_WIDTH)
            note.Height = ParseSingle(raw(4), ci, DEFAULT_NOTE_HEIGHT)
            note.Title = FromBase64(raw(7))
            note.Text = FromBase64(raw(8))
            Dim autoSizeParsed As Boolean
            If Boolean.TryParse(raw(12), autoSizeParsed) Then
                note.AutoSizeToText = autoSizeParsed
            Else
                note.AutoSizeToText = True
            End If

            Dim arrow As New ArrowObject()
            arrow.PageIndex = pageIndex
            arrow.EndX = ParseSingle(raw(5), ci)
            arrow.EndY = ParseSingle(raw(6), ci)
            arrow.HeadLength = ParseSingle(raw(9), ci, DEFAULT_ARROW_LENGTH)
            arrow.HeadWidth = ParseSingle(raw(10), ci, DEFAULT_ARROW_WIDTH)
            arrow.LineWidth = ParseSingle(raw(11), ci, DEFAULT_ARROW_LINE_WIDTH)

            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Layout matches V4 without the auto-size flag, and at least 12 fields are required. Width and
    ''' height have no fallback here, so unparsable values load as 0. Auto-size is always on.
    ''' </summary>
    Private Function DeserializeV3(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(NOTE_METADATA_PREFIX_V3.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 12 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim note As New NoteObject()
            Dim parsedId As Guid
            If Guid.TryParse(raw(0), parsedId) Then
                If editorManager.ContainsObject(parsedId) Then
                    Return True
                End If
                note.Id = parsedId
            End If
            note.PageIndex = pageIndex
            note.X = ParseSingle(raw(1), ci)
            note.Y = ParseSingle(raw(2), ci)
            note.Width = ParseSingle(raw(3), ci)
            note.Height = ParseSingle(raw(4), ci)
            note.Title = FromBase64(raw(7))
            note.Text = FromBase64(raw(8))
            ' V1 to V3 payloads carry no auto-size flag, so these notes always load with auto-size
            ' enabled.
            note.AutoSizeToText = True

            Dim arrow As New ArrowObject()
            arrow.PageIndex = pageIndex
            arrow.EndX = ParseSingle(raw(5), ci)
            arrow.EndY = ParseSingle(raw(6), ci)
            arrow.HeadLength = ParseSingle(raw(9), ci, DEFAULT_ARROW_LENGTH)
            arrow.HeadWidth = ParseSingle(raw(10), ci, DEFAULT_ARROW_WIDTH)
            arrow.LineWidth = ParseSingle(raw(11), ci, DEFAULT_ARROW_LINE_WIDTH)

            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' V2 has no Id field, so no duplicate check runs and every read adds a new note. Fields: X, Y,
    ''' Width, Height, arrow EndX, EndY, Base64 title, Base64 text, head length, head width, line
    ''' width. At least 11 fields are required.
    ''' </summary>
    Private Function DeserializeV2(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(NOTE_METADATA_PREFIX_V2.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 11 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim note As New NoteObject() With {.PageIndex = pageIndex}
            note.X = ParseSingle(raw(0), ci)
            note.Y = ParseSingle(raw(1), ci)
            note.Width = ParseSingle(raw(2), ci, DEFAULT_NOTE_WIDTH)
            note.Height = ParseSingle(raw(3), ci, DEFAULT_NOTE_HEIGHT)
            note.Title = FromBase64(raw(6))
            note.Text = FromBase64(raw(7))
            note.AutoSizeToText = True

            Dim arrow As New ArrowObject() With {.PageIndex = pageIndex}
            arrow.EndX = ParseSingle(raw(4), ci)
            arrow.EndY = ParseSingle(raw(5), ci)
            arrow.HeadLength = ParseSingle(raw(8), ci, DEFAULT_ARROW_LENGTH)
            arrow.HeadWidth = ParseSingle(raw(9), ci, DEFAULT_ARROW_WIDTH)
            arrow.LineWidth = ParseSingle(raw(10), ci, DEFAULT_ARROW_LINE_WIDTH)

            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like V2 but without arrow sizes, and at least 8 fields are required. The arrow always gets
    ''' the default head length, head width and line width.
    ''' </summary>
    Private Function DeserializeV1(payload As String, pageIndex As Integer, editorManager As EditorDocumentManager) As Boolean
        Try
            Dim raw = payload.Substring(NOTE_METADATA_PREFIX_V1.Length).Split({"|"c}, StringSplitOptions.None)
            If raw.Length < 8 Then Return False

            Dim ci = CultureInfo.InvariantCulture
            Dim note As New NoteObject() With {.PageIndex = pageIndex}
            note.X = ParseSingle(raw(0), ci)
            note.Y = ParseSingle(raw(1), ci)
            note.Width = ParseSingle(raw(2), ci, DEFAULT_NOTE_WIDTH)
            note.Height = ParseSingle(raw(3), ci, DEFAULT_NOTE_HEIGHT)
            note.Title = FromBase64(raw(6))
            note.Text = FromBase64(raw(7))
            note.AutoSizeToText = True

            Dim arrow As New ArrowObject() With {.PageIndex = pageIndex}
            arrow.EndX = ParseSingle(raw(4), ci)
            arrow.EndY = ParseSingle(raw(5), ci)
            arrow.HeadLength = DEFAULT_ARROW_LENGTH
            arrow.HeadWidth = DEFAULT_ARROW_WIDTH
            arrow.LineWidth = DEFAULT_ARROW_LINE_WIDTH

            editorManager.AddNoteWithArrow(note, arrow)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a plain PDF Text annotation into a note with an arrow, marked ImportedOldNote. The
    ''' annotation is silently ignored if it is not a Text annotation, has blank Contents, or lacks
    ''' a four-number Rect. A blank or missing T entry gives the title "Note".
    ''' </summary>
    Private Sub ImportLegacyTextAnnotation(reader As PdfReader, annotation As PdfDictionary, pageNumber As Integer, editorManager As EditorDocumentManager)
        Dim subtype = annotation.GetAsName(PdfName.Subtype)
        If subtype Is Nothing OrElse Not PdfName.Text.Equals(subtype) Then Return

        Dim contentString = annotation.GetAsString(PdfName.Contents)
        If contentString Is Nothing Then Return

        Dim contentText = contentString.ToUnicodeString()
        If String.IsNullOrWhiteSpace(contentText) Then Return

        Dim rectArray = annotation.GetAsArray(PdfName.Rect)
        If rectArray Is Nothing OrElse rectArray.Size < 4 Then Return

        ' The Rect corners may be stored in either order, so min and max are taken per axis before
        ' use.
        Dim x1 = rectArray.GetAsNumber(0).FloatValue
        Dim y1 = rectArray.GetAsNumber(1).FloatValue
        Dim x2 = rectArray.GetAsNumber(2).FloatValue
        Dim y2 = rectArray.GetAsNumber(3).FloatValue
        Dim minX = Math.Min(x1, x2)
        Dim minY = Math.Min(y1, y2)
        Dim maxX = Math.Max(x1, x2)
        Dim maxY = Math.Max(y1, y2)

        Dim pageSize = reader.GetPageSize(pageNumber)
        Dim title = "Note"
        Dim titleString = annotation.GetAsString(PdfName.T)
        If titleString IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(titleString.ToUnicodeString()) Then
            title = titleString.ToUnicodeString()
        End If

        Dim note As New NoteObject()
        note.PageIndex = pageNumber - 1
        note.X = minX
        ' PDF user space has its origin at the bottom, so the note's Y is measured down from the
        ' top edge. On a page 842 high, a Rect from y 700 to 720 gives note.Y = 842 - 720 = 122.
        note.Y = pageSize.Height - maxY
        ' The annotation's size is only a lower bound. A 24 by 24 icon rectangle becomes a note of
        ' 180 by 60, and anything larger keeps its own size.
        note.Width = Math.Max(DEFAULT_NOTE_WIDTH, maxX - minX)
        note.Height = Math.Max(DEFAULT_NOTE_HEIGHT, maxY - minY)
        note.Title = title
        note.Text = contentText
        note.ImportedOldNote = True

        Dim arrow As New ArrowObject()
        arrow.PageIndex = note.PageIndex
        ' The arrow points at the midpoint of the Rect: x 100..120 and y 700..720 give EndX 110
        ' and EndY 710.
        arrow.EndX = minX + (maxX - minX) / 2.0F
        arrow.EndY = minY + (maxY - minY) / 2.0F

        editorManager.AddNoteWithArrow(note, arrow)
    End Sub
    ''' <summary>
    ''' Removes every annotation carrying the custom key from all pages of the reader, whatever its
    ''' payload, leaving other annotations untouched. The reader must not be Nothing.
    ''' </summary>
    Public Sub RemoveEditorMetadata(reader As PdfReader)
        For pageNumber = 1 To reader.NumberOfPages
            Dim pageDict = reader.GetPageN(pageNumber)
            Dim annotations = pageDict.GetAsArray(PdfName.Annots)
            If annotations Is Nothing Then Continue For

            ' Walks from the end because removing index i shifts later entries down. Going
            ' backwards, the entries still to visit keep their positions, so deleting entries 1
            ' and 2 of [a, b, c] leaves [a].
            For i = annotations.Size - 1 To 0 Step -1
                Dim pdfObj = PdfReader.GetPdfObject(annotations(i))
                If pdfObj IsNot Nothing AndAlso pdfObj.IsDictionary() Then
                    Dim dict = CType(pdfObj, PdfDictionary)
                    If dict.GetAsString(NOTE_METADATA_KEY) IsNot Nothing Then
                        annotations.Remove(i)
                    End If
                End If
            Next

            ' A page whose annotations were all removed loses its Annots entry entirely. Otherwise
            ' the trimmed array is put back on the page dictionary.
            If annotations.Size = 0 Then
                pageDict.Remove(PdfName.Annots)
            Else
                pageDict.Put(PdfName.Annots, annotations)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decodes UTF-8 text stored as Base64. A null or empty field gives an empty string. Invalid
    ''' Base64 throws a FormatException, which the calling reader's Try turns into False.
    ''' </summary>
    Private Function FromBase64(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(value))
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Float. "1.5" and "-2e3" parse, while
    ''' "1,5" or an empty field fail and return defaultValue, which is 0 unless given.
    ''' </summary>
    Private Function ParseSingle(value As String, ci As CultureInfo, Optional defaultValue As Single = 0F) As Single
        Dim result As Single
        If Single.TryParse(value, NumberStyles.Float, ci, result) Then
            Return result
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Reads a color stored as a packed ARGB integer in invariant format, as ToArgb produces it;
    ''' for example -16777216 gives opaque black. Text that is not an integer gives defaultColor.
    ''' </summary>
    Private Function ParseColor(value As String, defaultColor As Color) As Color
        Dim result As Integer
        If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Try
                Return Color.FromArgb(result)
            Catch
            End Try
        End If
        Return defaultColor
    End Function
End Class
