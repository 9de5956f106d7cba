' Reads PDF annotations and certain image-drawing content streams with iTextSharp, turns them into
' editor objects, and can then write a copy of the PDF with exactly those sources removed. Each
' Import method opens its own PdfReader, walks every page, maps PDF coordinates through the page's
' /Rotate, and records the zero-based page index and /Annots position of each annotation it
' converts in a per-kind list. ImportImages also records, for images painted in page content, the
' resource name, Do count and content matrix. CreatePdfWithoutImportedAnnotations reads those
' lists as instance state, so the Import calls must run first on the same file, and each Import
' call clears only its own list. ExtraAnnotationsToRemove lets the caller add further page|index
' keys to drop.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports iTextSharp.text.pdf

Public Class PdfAnnotationImporter
    ''' <summary>
    ''' Holds the six numbers of a PDF transformation matrix in content-stream order a b c d e f,
    ''' where A to D carry scale, turn and skew and E, F the translation. The property defaults make
    ''' a new instance the identity, which is the state ParseImageContent starts from and falls back
    ''' to on an unmatched Q.
    ''' </summary>
    Private Class PdfMatrix
        Public Property A As Single = 1
        Public Property B As Single = 0
        Public Property C As Single = 0
        Public Property D As Single = 1
        Public Property E As Single = 0
        Public Property F As Single = 0

        ''' <summary>
        ''' Returns a separate instance with the same six values, so a matrix saved on the q stack
        ''' cannot be altered through another reference to the current one.
        ''' </summary>
        Public Function CloneMatrix() As PdfMatrix
            Return New PdfMatrix() With {
                .A = Me.A,
                .B = Me.B,
                .C = Me.C,
                .D = Me.D,
                .E = Me.E,
                .F = Me.F
            }
        End Function
    End Class

    ''' <summary>
    ''' One entry per page-content image that ImportImages converted, carrying resource name,
    ''' zero-based page index, Do count and the content matrix before page rotation is removed;
    ''' cleared at the start of every ImportImages call and read by
    ''' CreatePdfWithoutImportedAnnotations to decide which content streams to drop.
    ''' </summary>
    Private ReadOnly importedPdfImages As New List(Of ImportedPdfImage)
    ''' <summary>
    ''' Each of these seven lists holds the zero-based page index and the position in that page's
    ''' /Annots array of every annotation the matching Import method converted; positions refer to
    ''' the array as it was when read, which is why removal walks each array from the end.
    ''' </summary>
    Private ReadOnly importedRectangleAnnotations As New List(Of ImportedPdfAnnotation)
    Private ReadOnly importedLineAnnotations As New List(Of ImportedPdfAnnotation)
    Private ReadOnly importedInkAnnotations As New List(Of ImportedPdfAnnotation)
    Private ReadOnly importedFreeArrowAnnotations As New List(Of ImportedPdfAnnotation)
    Private ReadOnly importedTextAnnotations As New List(Of ImportedPdfAnnotation)
    Private ReadOnly importedNoteAnnotations As New List(Of ImportedPdfAnnotation)
    Private ReadOnly importedImageAnnotations As New List(Of ImportedPdfAnnotation)
    ''' <summary>
    ''' Keys are the zero-based page index, a bar, then the /Annots position, both written with the
    ''' invariant culture, for example "0|3" for the fourth annotation of the first page; compared
    ''' ordinally and consulted only for annotations no per-kind list already marked.
    ''' </summary>
    Private _ExtraAnnotationsToRemove As New HashSet(Of String)(StringComparer.Ordinal)

    ''' <summary>
    ''' Exposes the live set, so callers add or clear keys on it directly; there is no setter, but
    ''' the set itself is mutable.
    ''' </summary>
    Public ReadOnly Property ExtraAnnotationsToRemove As HashSet(Of String)
        Get
            Return _ExtraAnnotationsToRemove
        End Get
    End Property

    ''' <summary>
    ''' Hands out the live list for a kind name, not a copy, so changes the caller makes affect what
    ''' CreatePdfWithoutImportedAnnotations removes; any name outside the seven cases gives Nothing,
    ''' which callers must check.
    ''' </summary>
    Public Function GetImportedAnnotations(kind As String) As List(Of ImportedPdfAnnotation)
        Select Case kind
            Case "Rectangle"
                Return importedRectangleAnnotations
            Case "Line"
                Return importedLineAnnotations
            Case "Ink"
                Return importedInkAnnotations
            Case "FreeArrow"
                Return importedFreeArrowAnnotations
            Case "Text"
                Return importedTextAnnotations
            Case "Note"
                Return importedNoteAnnotations
            Case "Image"
                Return importedImageAnnotations
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns the same list that ImportImages clears and refills, so its contents change with the
    ''' next ImportImages call.
    ''' </summary>
    Public ReadOnly Property ImportedPdfImagesInfo As List(Of ImportedPdfImage)
        Get
            Return importedPdfImages
        End Get
    End Property

    ''' <summary>
    ''' Prepends a cm operand matrix to the current one (result = operand × current), the way the cm
    ''' operator concatenates in PDF. Example: current A=1, D=1, E=100, F=200 and operands 50 0 0 30
    ''' 10 20 give A=50, B=0, C=0, D=30, E=10·1+20·0+100=110, F=10·0+20·1+200=220, placing a 50×30
    ''' image at 110,220.
    ''' </summary>
    Private Function MultiplyMatrix(currentMatrix As PdfMatrix, a As Single, b As Single, c As Single, d As Single, e As Single, f As Single) As PdfMatrix
        Return New PdfMatrix() With {
            .A = a * currentMatrix.A + b * currentMatrix.C,
            .B = a * currentMatrix.B + b * currentMatrix.D,
            .C = c * currentMatrix.A + d * currentMatrix.C,
            .D = c * currentMatrix.B + d * currentMatrix.D,
            .E = e * currentMatrix.A + f * currentMatrix.C + currentMatrix.E,
            .F = e * currentMatrix.B + f * currentMatrix.D + currentMatrix.F
        }
    End Function

    ''' <summary>
    ''' Collects images painted directly in page content streams, then appends image stamps through
    ''' ImportImageStamps, both into one result list. A blank path or missing file returns an empty
    ''' list without calling ImportImageStamps, so importedImageAnnotations keeps its previous
    ''' entries in that case.
    ''' </summary>
    Public Function ImportImages(pdfPath As String) As List(Of ImageObject)
        Dim result As New List(Of ImageObject)
        ' Cleared before the path check, so even a rejected path leaves no page-content images
        ' recorded from an earlier call.
        importedPdfImages.Clear()

        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not File.Exists(pdfPath) Then
            Return result
        End If

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)

            ' Only pages with /Resources, an /XObject dictionary and a /Contents array are
            ' examined; the TryCast means a page whose /Contents is one stream rather than an
            ' array is skipped entirely.
            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then Continue For

                Dim resources As PdfDictionary = pageDict.GetAsDict(PdfName.Resources)
                If resources Is Nothing Then Continue For

                Dim xObjects As PdfDictionary = resources.GetAsDict(PdfName.Xobject)
                If xObjects Is Nothing Then Continue For

                Dim contentsArray As PdfArray = TryCast(PdfReader.GetPdfObject(pageDict.Get(PdfName.Contents)), PdfArray)
                If contentsArray Is Nothing Then Continue For

                Dim pageBox As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageBox.Width
                Dim pageHeight As Single = pageBox.Height
                ' The raw /Rotate value is passed on; TryCreateImportedImage normalises it to
                ' 0–359.
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)

                ' Each content stream is screened on its own, so an image is picked up only when
                ' its drawing sits alone in its own short stream.
                For contentIndex As Integer = 0 To contentsArray.Size - 1
                    Dim contentStream As PrStream = TryCast(PdfReader.GetPdfObject(contentsArray(contentIndex)), PrStream)
                    If contentStream Is Nothing Then Continue For

                    Dim contentLength As PdfNumber = contentStream.GetAsNumber(PdfName.LENGTH)
                    If contentLength IsNot Nothing AndAlso contentLength.IntValue > 4000 Then
                        ' Te grote content stream: QuataVia image annotaties hebben
                        ' altijd een korte stream met cm + Do.
                        Continue For
                    End If

                    Dim streamBytes As Byte() = SafeGetStreamBytes(contentStream)
                    ' The decoded size is capped at 2000 bytes next to the /Length check, which
                    ' measures the stored form; a stream that fails to decode gives Nothing and is
                    ' skipped.
                    If streamBytes Is Nothing OrElse streamBytes.Length = 0 OrElse streamBytes.Length > 2000 Then Continue For

                    ' ASCII decoding is enough for matching operator and name tokens, and bytes
                    ' outside ASCII become replacement characters instead of failing the decode.
                    Dim streamText As String = System.Text.Encoding.ASCII.GetString(streamBytes)
                    ' The first Do operand name picks the resource.
                    ' IsQuataviaImageOnlyContentStream then requires it to be the only Do.
                    Dim doOperatorMatch As Match = Regex.Match(streamText, "(/[^\s/\[\]()<>]+)\s+Do(?:\s|$)")
                    If Not doOperatorMatch.Success Then Continue For

                    Dim imageResourceName As String = doOperatorMatch.Groups(1).Value
                    If Not IsQuataviaImageOnlyContentStream(streamText, imageResourceName) Then
                        Continue For
                    End If

                    ' pageNumber − 1 turns the one-based iText page number into the zero-based
                    ' index used in every recorded entry.
                    ParseImageContent(streamText, xObjects, pageNumber - 1, pageWidth, pageHeight, pageRotation, reader, result)
                Next
            Next
        Finally
            ' Close errors are swallowed so they cannot replace an exception already leaving the
            ' Try, and this reader is closed before ImportImageStamps opens its own.
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        ' Runs after the content-stream pass, so page-content images come first in the result and
        ' stamp images after them.
        ImportImageStamps(pdfPath, result)

        Return result
    End Function

    ''' <summary>
    ''' Converts each Stamp annotation that CreateImageFromStamp can turn into an image, appending
    ''' to the caller's list and recording page index and /Annots position for removal. Any
    ''' exception ends the whole pass quietly; entries already added stay in both result and
    ''' importedImageAnnotations.
    ''' </summary>
    Private Sub ImportImageStamps(pdfPath As String, result As List(Of ImageObject))
        importedImageAnnotations.Clear()

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)

            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then
                    Continue For
                End If

                Dim annots As PdfArray = pageDict.GetAsArray(PdfName.Annots)
                If annots Is Nothing Then
                    Continue For
                End If

                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageSize.Width
                Dim pageHeight As Single = pageSize.Height
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)
                ' Normalising here maps, for example, −90 to 270 and 450 to 90 before
                ' CreateImageFromStamp compares against quarter turns.
                pageRotation = ((pageRotation Mod 360) + 360) Mod 360

                For i As Integer = 0 To annots.Size - 1
                    Dim annotDict As PdfDictionary = TryCast(PdfReader.GetPdfObject(annots(i)), PdfDictionary)
                    If annotDict Is Nothing Then
                        Continue For
                    End If

                    Dim subtype As PdfName = annotDict.GetAsName(PdfName.Subtype)
                    ' Calling Equals on the constant rather than on subtype makes a missing
                    ' /Subtype simply fail the test.
                    If Not PdfName.Stamp.Equals(subtype) Then
                        Continue For
                    End If

                    ' Stamps that yield no image are skipped without being recorded, so removal
                    ' leaves them in the output.
                    Dim imageObject As ImageObject = CreateImageFromStamp(annotDict, pageNumber - 1, pageWidth, pageHeight, pageRotation)
                    If imageObject Is Nothing Then
                        Continue For
                    End If

                    result.Add(imageObject)

                    Dim importedAnnotation As New ImportedPdfAnnotation()
                    importedAnnotation.PageIndex = pageNumber - 1
                    ' i is the position in the /Annots array as read;
                    ' CreatePdfWithoutImportedAnnotations matches on this same position.
                    importedAnnotation.AnnotationIndex = i
                    importedImageAnnotations.Add(importedAnnotation)
                Next
            Next
        Catch ex As Exception
            ' Een veld/stamp-import moet de rest van de PDF niet onderbreken.
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Image sources are tried in this order: the stamp's own QuataViaImageData stream when the
    ''' QuataViaImage key is present, then the single image in its normal appearance. Returns
    ''' Nothing when no image is found, Rect is missing, or the box is under 1 unit in either
    ''' direction.
    ''' </summary>
    Private Function CreateImageFromStamp(annotationDictionary As PdfDictionary, pageIndex As Integer, pageWidth As Single, pageHeight As Single, pageRotation As Integer) As ImageObject
        ' Only presence of the QuataViaImage key matters, not its value; it switches on the
        ' embedded-data source, the QuataViaImageRotation key, and acceptance of appearances that
        ' contain text.
        Dim hasCustomImage As Boolean = (annotationDictionary.Get(New PdfName("QuataViaImage")) IsNot Nothing)
        Dim imageData As Byte() = Nothing

        If hasCustomImage Then
            Dim imageStream As PrStream = TryCast(PdfReader.GetPdfObject(annotationDictionary.Get(New PdfName("QuataViaImageData"))), PrStream)
            If imageStream IsNot Nothing Then
                ' A decoding failure counts as no embedded data, so the appearance stream is tried
                ' next.
                Try
                    imageData = SafeGetStreamBytes(imageStream)
                Catch
                    imageData = Nothing
                End Try
            End If
        End If

        Dim imageRotation As Integer
        Dim rotationNumber As PdfNumber
        Dim pdfLeft As Single
        Dim pdfBottom As Single
        Dim pdfRight As Single
        Dim pdfTop As Single
        Dim firstPoint As PointF
        Dim secondPoint As PointF
        Dim left As Single
        Dim right As Single
        Dim top As Single
        Dim bottom As Single
        Dim width As Single
        Dim height As Single
        Dim editorTop As Single

        ' Fallback source: the normal appearance, searched through nested forms, must contain
        ' exactly one image XObject.
        If imageData Is Nothing OrElse imageData.Length = 0 Then
            Dim appearanceDictionary As PdfDictionary = annotationDictionary.GetAsDict(PdfName.Ap)
            If appearanceDictionary Is Nothing Then
                Return Nothing
            End If

            Dim normalAppearance As PrStream = TryCast(PdfReader.GetPdfObject(appearanceDictionary.Get(PdfName.N)), PrStream)
            If normalAppearance Is Nothing Then
                Return Nothing
            End If

            Dim formStreams As New List(Of PrStream)()
            Dim hasText As Boolean = False
            ' Depth 0 starts the recursion; hasText comes back True if any visited form draws
            ' text.
            CollectAppearanceImages(normalAppearance, formStreams, hasText, 0)

            If formStreams.Count <> 1 Then
                Return Nothing
            End If
            ' Text in the appearance rejects the stamp unless it carries the QuataViaImage key, so
            ' text stamps are not turned into pictures.
            If Not hasCustomImage AndAlso hasText Then
                Return Nothing
            End If

            ' An image CreatePngImageData cannot convert may still be used when its filter is
            ' DCTDecode, in which case the raw bytes are taken as a JPEG file and any soft mask is
            ' not applied.
            imageData = CreatePngImageData(formStreams(0))

            If imageData Is Nothing Then
                ' Compared by name only, so a filter given as an array, even one containing
                ' DCTDecode, does not qualify.
                Dim filterName As PdfName = formStreams(0).GetAsName(PdfName.Filter)
                If PdfName.Dctdecode.Equals(filterName) Then
                    imageData = PdfReader.GetStreamBytesRaw(formStreams(0))
                End If
            End If
        End If

        If imageData Is Nothing OrElse imageData.Length = 0 Then
            Return Nothing
        End If

        ' Without the QuataViaImage key the page rotation is the starting value. Example:
        ' QuataViaImageRotation 90 with /Rotate 270 gives 90 − 270 = −180, normalised to 180.
        If hasCustomImage Then
            rotationNumber = annotationDictionary.GetAsNumber(New PdfName("QuataViaImageRotation"))
            imageRotation = If(rotationNumber IsNot Nothing, rotationNumber.IntValue, 0)
        Else
            imageRotation = pageRotation
        End If
        rotationNumber = annotationDictionary.GetAsNumber(PdfName.Rotate)
        If rotationNumber IsNot Nothing Then
            ' The annotation's own /Rotate is rounded to the nearest quarter turn by CInt, which
            ' rounds halves to even: 100 gives 1.11 → 1 → 90, 135 gives 1.5 → 2 → 180.
            Dim nativeRotation As Integer = CInt(rotationNumber.FloatValue / 90.0R) * 90
            imageRotation -= nativeRotation
        End If
        imageRotation = ((imageRotation Mod 360) + 360) Mod 360
        ' Any result off the four quarter turns can only come from QuataViaImageRotation, and it
        ' falls back to 0.
        If imageRotation <> 0 AndAlso imageRotation <> 90 AndAlso imageRotation <> 180 AndAlso imageRotation <> 270 Then
            imageRotation = 0
        End If

        ' Missing or non-numeric Rect entries read as 0 through GetPdfNumber, which can collapse
        ' the box and fail the size test below.
        Dim rect As PdfArray = annotationDictionary.GetAsArray(PdfName.Rect)
        If rect Is Nothing OrElse rect.Size < 4 Then
            Return Nothing
        End If

        pdfLeft = GetPdfNumber(rect, 0)
        pdfBottom = GetPdfNumber(rect, 1)
        pdfRight = GetPdfNumber(rect, 2)
        pdfTop = GetPdfNumber(rect, 3)

        ' Two opposite corners are mapped through the page rotation; taking min and max of both
        ' afterwards makes the box independent of the corner order in Rect and of which corner the
        ' rotation moves where.
        firstPoint = PdfPointToVisualPoint(pdfLeft, pdfBottom, pageRotation, pageWidth, pageHeight)
        secondPoint = PdfPointToVisualPoint(pdfRight, pdfTop, pageRotation, pageWidth, pageHeight)

        left = Math.Min(firstPoint.X, secondPoint.X)
        right = Math.Max(firstPoint.X, secondPoint.X)
        top = Math.Min(firstPoint.Y, secondPoint.Y)
        bottom = Math.Max(firstPoint.Y, secondPoint.Y)
        width = right - left
        height = bottom - top

        ' Boxes under one unit in either direction, including zero-area Rect values, are dropped.
        If width < 1 OrElse height < 1 Then
            Return Nothing
        End If

        ' On quarter-turned pages the visible height is the unrotated width, so Y is measured down
        ' from that edge. Example: a 600×800 page at /Rotate 90 uses 600, and a mapped box with
        ' bottom 500 gets Y = 100.
        If pageRotation = 90 OrElse pageRotation = 270 Then
            editorTop = pageWidth
        Else
            editorTop = pageHeight
        End If

        Return New ImageObject() With {
            .PageIndex = pageIndex,
            .X = left,
            .Y = editorTop - bottom,
            .Width = width,
            .Height = height,
            .Rotation = imageRotation,
            .ImageData = imageData
        }
    End Function

    ''' <summary>
    ''' Walks a form XObject and its nested forms, adding every image XObject found in their
    ''' /Resources and setting hasText when any visited stream holds BT, Tj or TJ as a whole token.
    ''' Depth stops past 4, so five levels including the top form are searched; a form without
    ''' resources ends its branch, but its own text was already checked.
    ''' </summary>
    Private Sub CollectAppearanceImages(formStream As PrStream, images As List(Of PrStream), ByRef hasText As Boolean, depth As Integer)
        If formStream Is Nothing OrElse depth > 4 Then
            Return
        End If

        Try
            ' Text detection runs before the resource checks so a form that only draws text still
            ' sets the flag; decoding errors are ignored and leave hasText unchanged.
            Dim formBytes As Byte() = SafeGetStreamBytes(formStream)
            If formBytes IsNot Nothing AndAlso Regex.IsMatch(System.Text.Encoding.ASCII.GetString(formBytes), "(^|\s)(BT|Tj|TJ)(\s|$)") Then
                hasText = True
            End If
        Catch
        End Try

        Dim resources As PdfDictionary = formStream.GetAsDict(PdfName.Resources)
        If resources Is Nothing Then
            Return
        End If

        Dim xObjects As PdfDictionary = resources.GetAsDict(PdfName.Xobject)
        If xObjects Is Nothing Then
            Return
        End If

        For Each name As PdfName In xObjects.Keys
            Dim xObjectStream As PrStream = TryCast(PdfReader.GetPdfObject(xObjects.Get(name)), PrStream)
            If xObjectStream Is Nothing Then
                Continue For
            End If

            Dim subtype As PdfName = xObjectStream.GetAsName(PdfName.Subtype)
            If PdfName.Image.Equals(subtype) Then
                ' The Contains check keeps the same stream object from being listed twice when
                ' several keys or nested forms lead to it, which matters for the single-image test
                ' in CreateImageFromStamp.
                If Not images.Contains(xObjectStream) Then
                    images.Add(xObjectStream)
                End If
            ElseIf PdfName.Form.Equals(subtype) Then
                CollectAppearanceImages(xObjectStream, images, hasText, depth + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Thin wrapper over PageGeometry.PdfToVisual, used only for stamp boxes.
    ''' </summary>
    Private Function PdfPointToVisualPoint(pdfX As Single, pdfY As Single, pageRotation As Integer, pageWidth As Single, pageHeight As Single) As PointF
        Return PageGeometry.PdfToVisual(pdfX, pdfY, pageRotation, pageWidth, pageHeight)
    End Function

    ''' <summary>
    ''' Tests that a content stream does nothing but place one image: exactly one Do, that Do naming
    ''' resourceName, a cm token, and no text or inline-image operators. Example: "q 50 0 0 30 100
    ''' 200 cm /Im1 Do Q" passes for "/Im1"; adding "BT ET" or a second "/Im2 Do" fails it.
    ''' </summary>
    Private Function IsQuataviaImageOnlyContentStream(streamText As String, resourceName As String) As Boolean
        If String.IsNullOrWhiteSpace(streamText) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(resourceName) Then
            Return False
        End If

        ' Collapsing whitespace runs to single spaces lets the plain-text searches for "name Do"
        ' and " cm " work whatever line breaks the stream uses.
        Dim normalizedText As String = Regex.Replace(streamText, "\s+", " ").Trim()
        Dim doOperatorMatches As MatchCollection = Regex.Matches(normalizedText, "(?:^|\s)/[^\s]+\s+Do(?:\s|$)")
        If doOperatorMatches.Count <> 1 Then
            Return False
        End If

        Dim expectedDoOperation As String = resourceName & " Do"
        If normalizedText.IndexOf(expectedDoOperation, StringComparison.Ordinal) < 0 Then
            Return False
        End If

        ' The spaces on both sides make cm match only as a separate token, so it cannot be the
        ' first or last token of the trimmed text.
        If normalizedText.IndexOf(" cm ", StringComparison.Ordinal) < 0 Then
            Return False
        End If

        If Regex.IsMatch(normalizedText, "(^|\s)(BT|ET|Tj|TJ|BI|ID|EI)(\s|$)") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns decoded bytes, or Nothing for a null stream or any decoding exception, letting
    ''' callers treat both cases as a skip.
    ''' </summary>
    Private Shared Function SafeGetStreamBytes(stream As PrStream) As Byte()
        If stream Is Nothing Then
            Return Nothing
        End If

        Try
            Return PdfReader.GetStreamBytes(stream)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds an image XObject as PNG bytes only when it is 8-bit DeviceRGB with exactly
    ''' width×height×3 sample bytes; an optional soft mask must be 8-bit DeviceGray of the same size
    ''' and supplies per-pixel alpha, otherwise alpha is 255. Example: a 2×1 image needs 6 RGB bytes
    ''' and, with a mask, 2 alpha bytes. Any other shape returns Nothing, which callers read as not
    ''' convertible.
    ''' </summary>
    Private Function CreatePngImageData(imageStream As PrStream) As Byte()
        If imageStream Is Nothing Then
            Return Nothing
        End If

        Dim widthNumber As PdfNumber = imageStream.GetAsNumber(PdfName.Width)
        Dim heightNumber As PdfNumber = imageStream.GetAsNumber(PdfName.Height)
        Dim bitsNumber As PdfNumber = imageStream.GetAsNumber(PdfName.Bitspercomponent)
        ' GetAsName gives no name for a colour space written as an array, such as an ICCBased one,
        ' so those images fail the DeviceRGB test.
        Dim colorSpaceName As PdfName = imageStream.GetAsName(PdfName.Colorspace)

        If widthNumber Is Nothing OrElse heightNumber Is Nothing OrElse bitsNumber Is Nothing Then
            Return Nothing
        End If

        Dim width As Integer = widthNumber.IntValue
        Dim height As Integer = heightNumber.IntValue

        If width <= 0 OrElse height <= 0 Then
            Return Nothing
        End If
        If bitsNumber.IntValue <> 8 Then
            Return Nothing
        End If
        If colorSpaceName Is Nothing OrElse Not PdfName.Devicergb.Equals(colorSpaceName) Then
            Return Nothing
        End If

        ' Any byte count other than exactly width×height×3 after decoding, for example a different
        ' sample layout, rejects the image.
        Dim rgbBytes As Byte() = SafeGetStreamBytes(imageStream)
        Dim expectedRgbLength As Integer = width * height * 3

        If rgbBytes Is Nothing OrElse rgbBytes.Length <> expectedRgbLength Then
            Return Nothing
        End If

        Dim alphaBytes As Byte() = Nothing
        Dim smaskStream As PrStream = TryCast(PdfReader.GetPdfObject(imageStream.Get(PdfName.Smask)), PrStream)

        If smaskStream IsNot Nothing Then
            Dim maskWidthNumber As PdfNumber = smaskStream.GetAsNumber(PdfName.Width)
            Dim maskHeightNumber As PdfNumber = smaskStream.GetAsNumber(PdfName.Height)
            Dim maskBitsNumber As PdfNumber = smaskStream.GetAsNumber(PdfName.Bitspercomponent)
            Dim maskColorSpace As PdfName = smaskStream.GetAsName(PdfName.Colorspace)

            If maskWidthNumber Is Nothing OrElse maskHeightNumber Is Nothing OrElse maskBitsNumber Is Nothing Then
                Return Nothing
            End If
            ' The mask must match the image pixel for pixel, since alpha is read at the same pixel
            ' index as the colour.
            If maskWidthNumber.IntValue <> width OrElse maskHeightNumber.IntValue <> height Then
                Return Nothing
            End If
            If maskBitsNumber.IntValue <> 8 Then
                Return Nothing
            End If
            If maskColorSpace Is Nothing OrElse Not PdfName.Devicegray.Equals(maskColorSpace) Then
                Return Nothing
            End If

            alphaBytes = SafeGetStreamBytes(smaskStream)

            Dim expectedAlphaLength As Integer = width * height
            If alphaBytes Is Nothing OrElse alphaBytes.Length <> expectedAlphaLength Then
                Return Nothing
            End If
        End If

        Using bitmap As New Bitmap(width, height, PixelFormat.Format32bppArgb)
            Dim bitmapRectangle As New Rectangle(0, 0, width, height)
            ' WriteOnly locking is enough because every pixel is written from pixelBytes in one
            ' copy below.
            Dim bitmapData As BitmapData = bitmap.LockBits(bitmapRectangle, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)

            Try
                Dim stride As Integer = bitmapData.Stride
                ' The managed buffer is sized from the bitmap's stride rather than width×4, so
                ' each row starts at y×stride as the locked memory expects.
                Dim pixelBytes((Math.Abs(stride) * height) - 1) As Byte

                For y As Integer = 0 To height - 1
                    ' sourcePixelRow counts pixels, not bytes: it indexes the mask directly and is
                    ' multiplied by 3 for the RGB samples.
                    Dim sourcePixelRow As Integer = y * width
                    Dim targetRow As Integer = y * stride

                    For x As Integer = 0 To width - 1
                        Dim rgbIndex As Integer = (sourcePixelRow + x) * 3
                        Dim pixelIndex As Integer = targetRow + x * 4

                        Dim red As Byte = rgbBytes(rgbIndex)
                        Dim green As Byte = rgbBytes(rgbIndex + 1)
                        Dim blue As Byte = rgbBytes(rgbIndex + 2)
                        Dim alpha As Byte = 255

                        If alphaBytes IsNot Nothing Then
                            alpha = alphaBytes(sourcePixelRow + x)
                        End If

                        ' System.Drawing.Bitmap PixelFormat.Format32bppArgb is BGRA in byte order.
                        pixelBytes(pixelIndex) = blue
                        pixelBytes(pixelIndex + 1) = green
                        pixelBytes(pixelIndex + 2) = red
                        pixelBytes(pixelIndex + 3) = alpha
                    Next
                Next

                ' One block copy moves the whole buffer into the locked bitmap; UnlockBits in
                ' Finally runs even if the copy throws.
                Marshal.Copy(pixelBytes, 0, bitmapData.Scan0, pixelBytes.Length)
            Finally
                bitmap.UnlockBits(bitmapData)
            End Try

            Using ms As New MemoryStream()
                ' PNG encoding keeps the alpha channel written above.
                bitmap.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Replays a content stream's graphics state just far enough to know the transformation in
    ''' force at each Do: q saves a copy of the current matrix, Q restores it, cm concatenates the
    ''' last six operands, and Do passes the last operand's name and the current matrix to
    ''' TryCreateImportedImage. Every Do increments doIndex, even for names that are not images, so
    ''' it is the 1-based position of that Do. Example: "q 50 0 0 30 100 200 cm /Im1 Do Q" gives
    ''' doIndex 1 with A=50, D=30, E=100, F=200.
    ''' </summary>
    Private Sub ParseImageContent(content As String, xObjects As PdfDictionary, pageIndex As Integer, pageWidth As Single, pageHeight As Single, pageRotation As Integer, reader As PdfReader, result As List(Of ImageObject))
        If String.IsNullOrWhiteSpace(content) Then
            Return
        End If
        Dim currentMatrix As New PdfMatrix()
        Dim matrixStack As New Stack(Of PdfMatrix)()
        Dim operands As New List(Of String)()
        Dim doIndex As Integer = 0

        ' Tokens are whitespace-separated runs with names keeping their slash; any token other
        ' than the four handled operators, including other operators and brackets, accumulates in
        ' operands until a handled operator consumes or clears it.
        Dim tokens As MatchCollection = Regex.Matches(content, "/[^\s]+|[^\s]+")
        For Each tokenMatch As Match In tokens
            Dim token As String = tokenMatch.Value

            Select Case token
                Case "q"
                    matrixStack.Push(currentMatrix.CloneMatrix())
                    operands.Clear()

                Case "Q"
                    If matrixStack.Count > 0 Then
                        currentMatrix = matrixStack.Pop()
                    Else
                        ' An unmatched Q falls back to the identity instead of failing.
                        currentMatrix = New PdfMatrix()
                    End If
                    operands.Clear()

                Case "cm"
                    ' Only the six tokens just before cm count, so earlier leftovers are ignored;
                    ' if any of the six does not parse, the matrix stays as it was.
                    If operands.Count >= 6 Then
                        Dim startIndex As Integer = operands.Count - 6
                        Dim values As Single()
                        ReDim values(5)

                        If TryParsePdfSingle(operands(startIndex), values(0)) AndAlso
                           TryParsePdfSingle(operands(startIndex + 1), values(1)) AndAlso
                           TryParsePdfSingle(operands(startIndex + 2), values(2)) AndAlso
                           TryParsePdfSingle(operands(startIndex + 3), values(3)) AndAlso
                           TryParsePdfSingle(operands(startIndex + 4), values(4)) AndAlso
                           TryParsePdfSingle(operands(startIndex + 5), values(5)) Then

                            currentMatrix = MultiplyMatrix(currentMatrix, values(0), values(1), values(2), values(3), values(4), values(5))
                        End If
                    End If
                    ' Cleared in every handled case so operands from one operator never leak into
                    ' the next.
                    operands.Clear()
                Case "Do"
                    doIndex += 1

                    If operands.Count > 0 Then
                        Dim resourceNameText As String = operands(operands.Count - 1)
                        ' A Do whose last operand is not a name is counted but produces no image.
                        If resourceNameText.StartsWith("/", StringComparison.Ordinal) Then
                            Dim resourceName As New PdfName(resourceNameText.Substring(1))
                            TryCreateImportedImage(resourceName, xObjects, pageIndex, pageWidth, pageHeight, pageRotation, doIndex, currentMatrix, reader, result)
                        End If
                    End If
                    operands.Clear()

                Case Else
                    operands.Add(token)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The invariant culture keeps the decimal point as PDF numbers write it, whatever the
    ''' machine's locale.
    ''' </summary>
    Private Function TryParsePdfSingle(value As String, ByRef result As Single) As Boolean
        Return Single.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result)
    End Function

    ''' <summary>
    ''' Turns one Do into an ImageObject when the named XObject is an image whose matrix, after
    ''' undoing the page rotation, is an axis-aligned scale in one of four quarter-turn
    ''' orientations; skew, mirroring or other angles are skipped. The recorded ImportedPdfImage
    ''' keeps the matrix before rotation removal, and the image is added to importedPdfImages and
    ''' result only when PNG conversion succeeds.
    ''' </summary>
    Private Sub TryCreateImportedImage(resourceName As PdfName, xObjects As PdfDictionary, pageIndex As Integer, pageWidth As Single, pageHeight As Single, pageRotation As Integer, doIndex As Integer, matrix As PdfMatrix, reader As PdfReader, result As List(Of ImageObject))
        Dim xObject As PdfObject = xObjects.Get(resourceName)
        If xObject Is Nothing Then
            Return
        End If

        Dim imageStream As PrStream = TryCast(PdfReader.GetPdfObject(xObject), PrStream)
        If imageStream Is Nothing Then
            Return
        End If

        Dim subtype As PdfName = imageStream.GetAsName(PdfName.Subtype)
        If Not PdfName.Image.Equals(subtype) Then
            Return
        End If
        Dim normalizedPageRotation As Integer = ((pageRotation Mod 360) + 360) Mod 360

        ' Expressing the matrix in the displayed page's frame lets the sign tests below classify
        ' the image's own turn independently of /Rotate.
        Dim unrotatedMatrix As PdfMatrix = RemovePageRotationFromImageMatrix(matrix, normalizedPageRotation, pageWidth, pageHeight)
        Dim imageRotation As Integer
        Dim imageLeft As Single
        Dim imageBottom As Single
        Dim imageWidth As Single
        Dim imageHeight As Single
        ' Entries smaller than 0.01 in size count as zero, absorbing rounding in stored matrices.
        Dim tolerance As Single = 0.01F

        ' B and C near zero means upright or upside down. Example for 180: A=−50, D=−30, E=300,
        ' F=400 gives width 50, height 30, left 250, bottom 370, because the origin then sits at
        ' the image's far corner.
        If Math.Abs(unrotatedMatrix.B) < tolerance AndAlso Math.Abs(unrotatedMatrix.C) < tolerance Then
            If unrotatedMatrix.A >= 0 AndAlso unrotatedMatrix.D >= 0 Then
                imageRotation = 0
                imageWidth = Math.Abs(unrotatedMatrix.A)
                imageHeight = Math.Abs(unrotatedMatrix.D)
                imageLeft = unrotatedMatrix.E
                imageBottom = unrotatedMatrix.F
            ElseIf unrotatedMatrix.A <= 0 AndAlso unrotatedMatrix.D <= 0 Then
                imageRotation = 180
                imageWidth = Math.Abs(unrotatedMatrix.A)
                imageHeight = Math.Abs(unrotatedMatrix.D)
                imageLeft = unrotatedMatrix.E - imageWidth
                imageBottom = unrotatedMatrix.F - imageHeight
            Else
                Return
            End If
        ElseIf Math.Abs(unrotatedMatrix.A) < tolerance AndAlso Math.Abs(unrotatedMatrix.D) < tolerance Then
            If unrotatedMatrix.B < 0 AndAlso unrotatedMatrix.C > 0 Then
                imageRotation = 90
                imageWidth = Math.Abs(unrotatedMatrix.C)
                imageHeight = Math.Abs(unrotatedMatrix.B)
                imageLeft = unrotatedMatrix.E
                imageBottom = unrotatedMatrix.F - imageHeight
            ElseIf unrotatedMatrix.B > 0 AndAlso unrotatedMatrix.C < 0 Then
                imageRotation = 270
                imageWidth = Math.Abs(unrotatedMatrix.C)
                imageHeight = Math.Abs(unrotatedMatrix.B)
                imageLeft = unrotatedMatrix.E - imageWidth
                imageBottom = unrotatedMatrix.F
            Else
                Return
            End If
        Else
            Return
        End If

        Dim editorPageHeight As Single
        Dim editorY As Single
        If normalizedPageRotation = 90 OrElse normalizedPageRotation = 270 Then
            editorPageHeight = pageWidth
        Else
            editorPageHeight = pageHeight
        End If
        ' Y measures from the displayed page's top edge to the image's top. Example: on a 600×842
        ' page at rotation 0, bottom 370 and height 30 give Y = 842 − 370 − 30 = 442.
        editorY = editorPageHeight - imageBottom - imageHeight

        Dim importedImage As New ImageObject() With {
            .PageIndex = pageIndex,
            .X = imageLeft,
            .Y = editorY,
            .Width = imageWidth,
            .Height = imageHeight,
            .Rotation = imageRotation,
            .ImageData = CreatePngImageData(imageStream)
        }

        ' A failed PNG conversion drops the image entirely, so neither list gains an entry for it.
        If importedImage.ImageData Is Nothing OrElse importedImage.ImageData.Length = 0 Then
            Return
        End If

        ' ResourceName is the PdfName's text form, to which CreatePdfWithoutImportedAnnotations
        ' appends " Do" when searching content streams.
        Dim importedPdfImage As New ImportedPdfImage() With {
            .Image = importedImage,
            .ResourceName = resourceName.ToString(),
            .PageIndex = pageIndex,
            .DoIndex = doIndex,
            .MatrixA = matrix.A,
            .MatrixB = matrix.B,
            .MatrixC = matrix.C,
            .MatrixD = matrix.D,
            .MatrixE = matrix.E,
            .MatrixF = matrix.F
        }

        importedPdfImages.Add(importedPdfImage)
        result.Add(importedImage)
    End Sub

    ''' <summary>
    ''' Rewrites a content matrix as it appears on the page after /Rotate, using the same point
    ''' mapping as PdfPointToEditorPoint. Example at 90 on a 600-wide page: A=0, B=50, C=−30, D=0,
    ''' E=100, F=200 becomes A=50, B=0, C=0, D=30, E=200, F=500, an upright 50×30 image. Any
    ''' rotation other than 90, 180 or 270 returns an unchanged copy.
    ''' </summary>
    Private Function RemovePageRotationFromImageMatrix(matrix As PdfMatrix, pageRotation As Integer, pageWidth As Single, pageHeight As Single) As PdfMatrix
        Dim unrotatedMatrix As New PdfMatrix()

        Select Case pageRotation
            Case 0
                Return matrix.CloneMatrix()

            Case 90
                unrotatedMatrix.A = matrix.B
                unrotatedMatrix.B = -matrix.A
                unrotatedMatrix.C = matrix.D
                unrotatedMatrix.D = -matrix.C
                unrotatedMatrix.E = matrix.F
                unrotatedMatrix.F = pageWidth - matrix.E

            Case 180
                unrotatedMatrix.A = -matrix.A
                unrotatedMatrix.B = -matrix.B
                unrotatedMatrix.C = -matrix.C
                unrotatedMatrix.D = -matrix.D
                unrotatedMatrix.E = pageWidth - matrix.E
                unrotatedMatrix.F = pageHeight - matrix.F

            Case 270
                unrotatedMatrix.A = -matrix.B
                unrotatedMatrix.B = matrix.A
                unrotatedMatrix.C = -matrix.D
                unrotatedMatrix.D = matrix.C
                unrotatedMatrix.E = pageHeight - matrix.F
                unrotatedMatrix.F = matrix.E

            Case Else
                Return matrix.CloneMatrix()
        End Select

        Return unrotatedMatrix
    End Function

    ''' <summary>
    ''' Converts Square and Circle annotations to RectangleObject, marking circles as ellipses, and
    ''' records each converted one for removal. A blank path throws ArgumentException, and no
    ''' existence check precedes creating the reader.
    ''' </summary>
    Public Function ImportRectangles(pdfPath As String) As List(Of RectangleObject)
        If String.IsNullOrWhiteSpace(pdfPath) Then
            Throw New ArgumentException("No PDF file specified.", NameOf(pdfPath))
        End If

        Dim result As New List(Of RectangleObject)
        ' The list is cleared only after the argument check, so a thrown ArgumentException leaves
        ' the previous import's entries in place.
        importedRectangleAnnotations.Clear()

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            Dim pageIndex As Integer

            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then Continue For

                Dim annotsArray As PdfArray = pageDict.GetAsArray(PdfName.Annots)
                If annotsArray Is Nothing Then Continue For

                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageSize.Width
                Dim pageHeight As Single = pageSize.Height
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)

                ' Normalised so a negative or over-360 /Rotate still selects one of the
                ' quarter-turn cases in PdfPointToEditorPoint.
                pageRotation = ((pageRotation Mod 360) + 360) Mod 360

                For i As Integer = 0 To annotsArray.Size - 1
                    Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotsArray(i)), PdfDictionary)
                    If annot Is Nothing Then Continue For

                    Dim subtype As PdfName = annot.GetAsName(PdfName.Subtype)
                    If subtype Is Nothing Then Continue For

                    If PdfName.Square.Equals(subtype) OrElse PdfName.Circle.Equals(subtype) Then
                        pageIndex = pageNumber - 1

                        ' A Rect that collapses to zero width or height gives Nothing, and such
                        ' annotations are neither returned nor recorded, so they stay in the
                        ' output PDF.
                        Dim rec As RectangleObject = CreateRectangleObject(annot, pageIndex, pageWidth, pageHeight, pageRotation)
                        If rec IsNot Nothing Then
                            rec.IsEllipse = PdfName.Circle.Equals(subtype)
                        End If
                        If rec IsNot Nothing Then
                            result.Add(rec)

                            Dim importedAnnotation As New ImportedPdfAnnotation()
                            importedAnnotation.PageIndex = pageIndex
                            importedAnnotation.AnnotationIndex = i
                            importedRectangleAnnotations.Add(importedAnnotation)
                        End If
                    End If
                Next
            Next

        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Converts Ink annotations: each /InkList entry becomes a stroke of mapped points, and width,
    ''' colour and /CA opacity are copied. The list is cleared before the blank-path check, and the
    ''' file's existence is not checked beforehand.
    ''' </summary>
    Public Function ImportInks(pdfPath As String) As List(Of InkObject)
        Dim result As New List(Of InkObject)
        importedInkAnnotations.Clear()
        If String.IsNullOrWhiteSpace(pdfPath) Then
            Return result
        End If

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)

            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then Continue For

                Dim annotsArray As PdfArray = pageDict.GetAsArray(PdfName.Annots)
                If annotsArray Is Nothing Then Continue For

                Dim pageBox As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)
                pageRotation = ((pageRotation Mod 360) + 360) Mod 360

                For i As Integer = 0 To annotsArray.Size - 1
                    Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotsArray(i)), PdfDictionary)
                    If annot Is Nothing Then Continue For

                    Dim subtype As PdfName = annot.GetAsName(PdfName.Subtype)
                    If subtype Is Nothing OrElse Not New PdfName("Ink").Equals(subtype) Then Continue For

                    Dim inkList As PdfArray = annot.GetAsArray(New PdfName("InkList"))
                    ' An empty or missing InkList skips the annotation without recording it.
                    If inkList Is Nothing OrElse inkList.Size = 0 Then Continue For

                    Dim inkObject As New InkObject() With {
                        .PageIndex = pageNumber - 1
                    }
                    For strokeIndex As Integer = 0 To inkList.Size - 1
                        Dim strokeArray As PdfArray = TryCast(PdfReader.GetPdfObject(inkList(strokeIndex)), PdfArray)
                        ' Stroke arrays shorter than two numbers cannot give a point and are
                        ' dropped; the annotation is kept if any stroke survives.
                        If strokeArray Is Nothing OrElse strokeArray.Size < 2 Then Continue For

                        Dim strokePoints As New List(Of PointF)()
                        ' Numbers are read in x,y pairs and an odd trailing number is ignored.
                        ' Example: [10 20 30 40 50] gives the points (10,20) and (30,40).
                        For pointIndex As Integer = 0 To strokeArray.Size - 2 Step 2
                            strokePoints.Add(PdfPointToEditorPoint(
                                GetPdfNumber(strokeArray, pointIndex),
                                GetPdfNumber(strokeArray, pointIndex + 1),
                                pageRotation,
                                pageBox.Width,
                                pageBox.Height))
                        Next

                        If strokePoints.Count > 0 Then
                            inkObject.Strokes.Add(strokePoints)
                        End If
                    Next

                    If inkObject.Strokes.Count = 0 Then Continue For

                    ' The default of 1 applies only when neither /BS /W nor /Border gives a width.
                    inkObject.LineWidth = GetBorderWidth(annot, 1.0F)

                    Dim inkColor As Color
                    If TryGetPdfColor(annot.GetAsArray(PdfName.C), inkColor) Then
                        inkObject.LineColor = inkColor
                    End If

                    Dim constantOpacity As PdfNumber = annot.GetAsNumber(New PdfName("CA"))
                    If constantOpacity IsNot Nothing Then
                        ' /CA is clamped to 0–1 and scaled to a percentage rounded by CInt: 0.5
                        ' gives 50, 0.333 gives 33.
                        inkObject.Opacity = CInt(Math.Max(0.0F, Math.Min(1.0F, constantOpacity.FloatValue)) * 100.0F)
                    End If

                    ' A stroke counts as a highlighter when it is both translucent and at least 6
                    ' units wide; when /CA is absent, whatever Opacity already holds is used.
                    inkObject.IsHighlighter = inkObject.Opacity < 100 AndAlso inkObject.LineWidth >= 6.0F

                    ' The object's box is copied from GetBounds once every stroke is in place.
                    Dim inkBounds As RectangleF = inkObject.GetBounds()
                    inkObject.X = inkBounds.X
                    inkObject.Y = inkBounds.Y
                    inkObject.Width = inkBounds.Width
                    inkObject.Height = inkBounds.Height

                    result.Add(inkObject)
                    importedInkAnnotations.Add(New ImportedPdfAnnotation() With {
                        .PageIndex = pageNumber - 1,
                        .AnnotationIndex = i
                    })
                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Converts Line annotations with no arrowhead at either end into LineObject; lines with any
    ''' non-None ending go to ImportFreeArrows instead, so each Line annotation lands in at most one
    ''' list. A blank path throws ArgumentException.
    ''' </summary>
    Public Function ImportLines(pdfPath As String) As List(Of LineObject)
        If String.IsNullOrWhiteSpace(pdfPath) Then
            Throw New ArgumentException("No PDF file specified.", NameOf(pdfPath))
        End If

        Dim result As New List(Of LineObject)
        importedLineAnnotations.Clear()

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then Continue For

                Dim annotsArray As PdfArray = pageDict.GetAsArray(PdfName.Annots)
                If annotsArray Is Nothing Then Continue For

                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageSize.Width
                Dim pageHeight As Single = pageSize.Height
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)

                pageRotation = ((pageRotation Mod 360) + 360) Mod 360

                For i As Integer = 0 To annotsArray.Size - 1
                    Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotsArray(i)), PdfDictionary)
                    If annot Is Nothing Then Continue For

                    Dim subtype As PdfName = annot.GetAsName(PdfName.Subtype)
                    If subtype Is Nothing OrElse Not New PdfName("Line").Equals(subtype) Then Continue For
                    ' Annotations with QuataViaDim are skipped here and in ImportFreeArrows, so
                    ' neither list records them and removal leaves them in place.
                    If annot.Get(New PdfName("QuataViaDim")) IsNot Nothing Then Continue For
                    ' HasArrowLineEnding is the same test removal uses to pick between the line
                    ' and free-arrow lists, keeping import and removal in step.
                    If HasArrowLineEnding(annot) Then Continue For

                    Dim lineObject As LineObject = CreateLineObject(annot, pageNumber - 1, pageWidth, pageHeight, pageRotation)
                    If lineObject IsNot Nothing Then
                        result.Add(lineObject)
                        Dim importedAnnotation As New ImportedPdfAnnotation()
                        importedAnnotation.PageIndex = pageNumber - 1
                        importedAnnotation.AnnotationIndex = i
                        importedLineAnnotations.Add(importedAnnotation)
                    End If
                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Converts Line annotations with a head at one or both ends into FreeArrowObject and records
    ''' them for removal; a blank or missing path returns an empty list after clearing the record
    ''' list.
    ''' </summary>
    Public Function ImportFreeArrows(pdfPath As String) As List(Of FreeArrowObject)
        Dim result As New List(Of FreeArrowObject)
        importedFreeArrowAnnotations.Clear()

        If String.IsNullOrWhiteSpace(pdfPath) Then
            Return result
        End If

        If Not File.Exists(pdfPath) Then
            Return result
        End If

        Dim reader As PdfReader = Nothing

        Try
            reader = New PdfReader(pdfPath)

            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then
                    Continue For
                End If

                Dim annotsArray As PdfArray = pageDict.GetAsArray(PdfName.Annots)
                If annotsArray Is Nothing Then
                    Continue For
                End If

                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageSize.Width
                Dim pageHeight As Single = pageSize.Height
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)

                pageRotation = ((pageRotation Mod 360) + 360) Mod 360

                For i As Integer = 0 To annotsArray.Size - 1
                    Dim annotDict As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotsArray(i)), PdfDictionary)
                    If annotDict Is Nothing Then
                        Continue For
                    End If

                    Dim subtype As PdfName = annotDict.GetAsName(PdfName.Subtype)
                    If subtype Is Nothing OrElse Not New PdfName("Line").Equals(subtype) Then
                        Continue For
                    End If
                    If annotDict.Get(New PdfName("QuataViaDim")) IsNot Nothing Then
                        Continue For
                    End If
                    If Not IsFreeArrowAnnotation(annotDict) Then
                        Continue For
                    End If

                    Dim freeArrowObject As FreeArrowObject = CreateFreeArrowObject(annotDict, pageNumber - 1, pageWidth, pageHeight, pageRotation)
                    If freeArrowObject IsNot Nothing Then
                        result.Add(freeArrowObject)

                        Dim importedAnnotation As New ImportedPdfAnnotation()
                        importedAnnotation.PageIndex = pageNumber - 1
                        importedAnnotation.AnnotationIndex = i
                        importedFreeArrowAnnotations.Add(importedAnnotation)
                    End If
                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' True when at least one of the first two /LE entries is present and not None.
    ''' </summary>
    Private Function IsFreeArrowAnnotation(annotationDictionary As PdfDictionary) As Boolean
        Return GetFreeArrowHeadIndex(annotationDictionary) >= 0
    End Function

    ''' <summary>
    ''' Encodes which ends carry a head: 1 for end only, 0 for start only, 2 for both, and −1 for
    ''' neither or when /LE has fewer than two entries. Example: /LE [/None /OpenArrow] gives 1;
    ''' [/Circle /None] gives 0.
    ''' </summary>
    Private Function GetFreeArrowHeadIndex(annotationDictionary As PdfDictionary) As Integer
        If annotationDictionary Is Nothing Then
            Return -1
        End If

        Dim lineEndings As PdfArray = annotationDictionary.GetAsArray(New PdfName("LE"))
        If lineEndings Is Nothing OrElse lineEndings.Size < 2 Then
            Return -1
        End If

        Dim startHasHead As Boolean = IsHeadLineEnding(lineEndings.GetAsName(0))
        Dim endHasHead As Boolean = IsHeadLineEnding(lineEndings.GetAsName(1))

        If endHasHead AndAlso Not startHasHead Then
            Return 1
        End If
        If startHasHead AndAlso Not endHasHead Then
            Return 0
        End If
        If startHasHead AndAlso endHasHead Then
            Return 2
        End If

        Return -1
    End Function

    Private Function IsHeadLineEnding(ending As PdfName) As Boolean
        If ending Is Nothing Then
            Return False
        End If

        Return Not New PdfName("None").Equals(ending)
    End Function

    ''' <summary>
    ''' Maps a PDF line ending to the editor's two head styles: OpenArrow, ROpenArrow, Butt and
    ''' Slash become OpenArrow, and every other name, including a missing one, becomes ClosedArrow.
    ''' </summary>
    Private Function ToArrowHeadStyle(ending As PdfName) As ArrowHeadStyle
        If ending Is Nothing Then
            Return ArrowHeadStyle.ClosedArrow
        End If

        ' TrimStart drops the leading slash of the name's text form before comparing.
        Dim endingName As String = ending.ToString().TrimStart("/"c)
        If endingName = "OpenArrow" OrElse
           endingName = "ROpenArrow" OrElse
           endingName = "Butt" OrElse
           endingName = "Slash" Then
            Return ArrowHeadStyle.OpenArrow
        End If

        Return ArrowHeadStyle.ClosedArrow
    End Function

    ''' <summary>
    ''' Builds the arrow from /L so a single head always sits at the End point: when only the start
    ''' has a head, the mapped points are swapped. With heads at both ends, End keeps /L's second
    ''' point and LE[1]'s style, and the start head is flagged separately with LE[0]'s style.
    ''' </summary>
    Private Function CreateFreeArrowObject(annotationDictionary As PdfDictionary, pageIndex As Integer, pageWidth As Single, pageHeight As Single, rotation As Integer) As FreeArrowObject
        Dim lineArray As PdfArray = annotationDictionary.GetAsArray(PdfName.L)
        If lineArray Is Nothing OrElse lineArray.Size < 4 Then
            Return Nothing
        End If

        Dim startX As Single = GetPdfNumber(lineArray, 0)
        Dim startY As Single = GetPdfNumber(lineArray, 1)
        Dim endX As Single = GetPdfNumber(lineArray, 2)
        Dim endY As Single = GetPdfNumber(lineArray, 3)

        Dim startPoint As PointF = PdfPointToEditorPoint(startX, startY, rotation, pageWidth, pageHeight)
        Dim endPoint As PointF = PdfPointToEditorPoint(endX, endY, rotation, pageWidth, pageHeight)
        Dim headEndingIndex As Integer = GetFreeArrowHeadIndex(annotationDictionary)
        ' Swapping after mapping moves whole mapped points, so the End point is where the PDF drew
        ' its head.
        If headEndingIndex = 0 Then
            Dim swapX As PointF = startPoint
            startPoint = endPoint
            endPoint = swapX
        End If

        Dim freeArrowObject As New FreeArrowObject() With {
            .PageIndex = pageIndex,
            .StartX = startPoint.X,
            .StartY = startPoint.Y,
            .EndX = endPoint.X,
            .EndY = endPoint.Y,
            .LineWidth = GetBorderWidth(annotationDictionary, 2.0F)
        }

        Dim lineColor As Color
        If TryGetPdfColor(annotationDictionary.GetAsArray(PdfName.C), lineColor) Then
            freeArrowObject.LineColor = lineColor
        End If

        Dim lineEndingArray As PdfArray = annotationDictionary.GetAsArray(New PdfName("LE"))
        ' An index of −1 matches no case, leaving the object's default head style.
        If lineEndingArray IsNot Nothing AndAlso lineEndingArray.Size >= 2 Then
            Select Case headEndingIndex
                Case 0, 1
                    freeArrowObject.HeadStyle = ToArrowHeadStyle(lineEndingArray.GetAsName(headEndingIndex))
                Case 2
                    freeArrowObject.HeadStyle = ToArrowHeadStyle(lineEndingArray.GetAsName(1))
                    freeArrowObject.HasStartHead = True
                    freeArrowObject.StartHeadStyle = ToArrowHeadStyle(lineEndingArray.GetAsName(0))
            End Select
        End If

        Return freeArrowObject
    End Function

    ''' <summary>
    ''' Maps both /L endpoints through the page rotation; missing or non-numeric coordinates read as
    ''' 0, width defaults to 2, and colour is set only when /C parses.
    ''' </summary>
    Private Function CreateLineObject(annotationDictionary As PdfDictionary, pageIndex As Integer, pageWidth As Single, pageHeight As Single, rotation As Integer) As LineObject
        If annotationDictionary Is Nothing Then
            Return Nothing
        End If

        Dim lineArray As PdfArray = annotationDictionary.GetAsArray(PdfName.L)
        If lineArray Is Nothing OrElse lineArray.Size < 4 Then
            Return Nothing
        End If

        Dim startX As Single = GetPdfNumber(lineArray, 0)
        Dim startY As Single = GetPdfNumber(lineArray, 1)
        Dim endX As Single = GetPdfNumber(lineArray, 2)
        Dim endY As Single = GetPdfNumber(lineArray, 3)

        Dim startPoint As PointF = PdfPointToEditorPoint(startX, startY, rotation, pageWidth, pageHeight)
        Dim endPoint As PointF = PdfPointToEditorPoint(endX, endY, rotation, pageWidth, pageHeight)

        Dim lineObject As New LineObject() With {
            .PageIndex = pageIndex,
            .StartX = startPoint.X,
            .StartY = startPoint.Y,
            .EndX = endPoint.X,
            .EndY = endPoint.Y,
            .LineWidth = GetBorderWidth(annotationDictionary, 2.0F)
        }

        Dim lineColor As Color
        If TryGetPdfColor(annotationDictionary.GetAsArray(PdfName.C), lineColor) Then
            lineObject.LineColor = lineColor
        End If

        Return lineObject
    End Function

    ''' <summary>
    ''' True when either of the first two /LE names exists and is not None; a missing /LE or one
    ''' with fewer than two entries means a plain line.
    ''' </summary>
    Private Function HasArrowLineEnding(annotationDictionary As PdfDictionary) As Boolean
        If annotationDictionary Is Nothing Then
            Return False
        End If

        Dim lineEndings As PdfArray = annotationDictionary.GetAsArray(New PdfName("LE"))
        If lineEndings Is Nothing OrElse lineEndings.Size < 2 Then
            Return False
        End If

        For i As Integer = 0 To 1
            Dim lineEnding As PdfName = lineEndings.GetAsName(i)
            If lineEnding IsNot Nothing AndAlso Not New PdfName("None").Equals(lineEnding) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Builds a rectangle from /Rect ordered into left, bottom, right and top so reversed corners
    ''' still work, then maps it through the page rotation. /C gives the stroke colour, /IC switches
    ''' the fill on with its colour, and /CA sets FillOpacity as a percentage; the line-width
    ''' fallback is whatever RectangleObject starts with.
    ''' </summary>
    Private Function CreateRectangleObject(annotation As PdfDictionary, pageIndex As Integer,
                                       pageWidth As Single, pageHeight As Single, pageRotation As Integer) As RectangleObject
        Dim rectArray As PdfArray = annotation.GetAsArray(PdfName.Rect)
        If rectArray Is Nothing OrElse rectArray.Size < 4 Then Return Nothing

        Dim x1 As Single = GetPdfNumber(rectArray, 0)
        Dim y1 As Single = GetPdfNumber(rectArray, 1)
        Dim x2 As Single = GetPdfNumber(rectArray, 2)
        Dim y2 As Single = GetPdfNumber(rectArray, 3)

        Dim pdfLeft As Single = Math.Min(x1, x2)
        Dim pdfRight As Single = Math.Max(x1, x2)
        Dim pdfBottom As Single = Math.Min(y1, y2)
        Dim pdfTop As Single = Math.Max(y1, y2)

        Dim editorRect As RectangleF = PdfRectToEditorRect(pdfLeft, pdfBottom, pdfRight, pdfTop,
                                                       pageRotation, pageWidth, pageHeight)

        ' A zero-area box is rejected here; PdfRectToEditorRect never yields a negative size.
        If editorRect.Width <= 0 OrElse editorRect.Height <= 0 Then Return Nothing

        Dim rec As New RectangleObject
        rec.PageIndex = pageIndex
        rec.X = editorRect.X
        rec.Y = editorRect.Y
        rec.Width = editorRect.Width
        rec.Height = editorRect.Height
        rec.LineWidth = GetBorderWidth(annotation, rec.LineWidth)

        Dim strokeColor As Color
        If TryGetPdfColor(annotation.GetAsArray(PdfName.C), strokeColor) Then
            rec.LineColor = strokeColor
        End If

        Dim fillColor As Color
        ' Fill is enabled only when /IC parses; otherwise FillEnabled is set False explicitly,
        ' overriding any RectangleObject default.
        If TryGetPdfColor(annotation.GetAsArray(New PdfName("IC")), fillColor) Then
            rec.FillColor = fillColor
            rec.FillEnabled = True
        Else
            rec.FillEnabled = False
        End If

        Dim ca As PdfNumber = annotation.GetAsNumber(New PdfName("CA"))
        If ca IsNot Nothing Then
            Dim opacityValue As Single = ca.FloatValue
            opacityValue = Math.Max(0.0F, Math.Min(1.0F, opacityValue))
            ' Example: /CA 0.25 gives FillOpacity 25; values outside 0–1 are clamped first.
            rec.FillOpacity = CInt(opacityValue * 100.0F)
        End If

        Return rec
    End Function

    ''' <summary>
    ''' Maps all four corners and takes their bounding box, so the result has non-negative size for
    ''' any quarter turn. Example at 90 on a 600-wide page: Rect 100,200–300,250 maps to (200,500),
    ''' (200,300), (250,300), (250,500), giving X 200, Y 300, width 50, height 200.
    ''' </summary>
    Private Function PdfRectToEditorRect(left As Single, bottom As Single, right As Single, top As Single,
                                     rotation As Integer, pageWidth As Single, pageHeight As Single) As RectangleF
        rotation = ((rotation Mod 360) + 360) Mod 360

        Dim p1 As PointF = PdfPointToEditorPoint(left, bottom, rotation, pageWidth, pageHeight)
        Dim p2 As PointF = PdfPointToEditorPoint(right, bottom, rotation, pageWidth, pageHeight)
        Dim p3 As PointF = PdfPointToEditorPoint(right, top, rotation, pageWidth, pageHeight)
        Dim p4 As PointF = PdfPointToEditorPoint(left, top, rotation, pageWidth, pageHeight)

        Dim minX As Single = Math.Min(Math.Min(p1.X, p2.X), Math.Min(p3.X, p4.X))
        Dim maxX As Single = Math.Max(Math.Max(p1.X, p2.X), Math.Max(p3.X, p4.X))
        Dim minY As Single = Math.Min(Math.Min(p1.Y, p2.Y), Math.Min(p3.Y, p4.Y))
        Dim maxY As Single = Math.Max(Math.Max(p1.Y, p2.Y), Math.Max(p3.Y, p4.Y))

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Maps a PDF point onto the page as displayed after /Rotate. Example on a 600×800 page, point
    ''' (100,200): 90 gives (200,500), 180 gives (500,600), 270 gives (600,100). At 0 or any value
    ''' off the quarter turns the point is returned unchanged.
    ''' </summary>
    Private Function PdfPointToEditorPoint(x As Single, y As Single, rotation As Integer,
                                       pageWidth As Single, pageHeight As Single) As PointF
        rotation = ((rotation Mod 360) + 360) Mod 360

        Select Case rotation
            Case 0
                Return New PointF(x, y)
            Case 90
                Return New PointF(y, pageWidth - x)
            Case 180
                Return New PointF(pageWidth - x, pageHeight - y)
            Case 270
                Return New PointF(pageHeight - y, x)
            Case Else
                Return New PointF(x, y)
        End Select
    End Function

    ''' <summary>
    ''' Prefers /BS /W, then the third entry of /Border, then defaultValue; negatives are clamped to
    ''' 0 and a stated 0 is kept, unlike GetAnnotationLineWidth, which passes over zero widths.
    ''' </summary>
    Private Function GetBorderWidth(annotation As PdfDictionary, defaultValue As Single) As Single
        Dim bs As PdfDictionary = annotation.GetAsDict(New PdfName("BS"))
        If bs IsNot Nothing Then
            Dim w As PdfNumber = bs.GetAsNumber(PdfName.W)
            If w IsNot Nothing Then Return Math.Max(0.0F, w.FloatValue)
        End If

        Dim borderArray As PdfArray = annotation.GetAsArray(PdfName.Border)
        If borderArray IsNot Nothing AndAlso borderArray.Size >= 3 Then
            Return Math.Max(0.0F, GetPdfNumber(borderArray, 2))
        End If

        Return defaultValue
    End Function

    ''' <summary>
    ''' Accepts one component as gray or three or more as RGB from the first three; each is clamped
    ''' to 0–1 and scaled by 255 with CInt, so 0.5 gives 128 because 127.5 rounds to even. Two
    ''' components, an empty array or a missing one return False and leave result untouched.
    ''' </summary>
    Private Function TryGetPdfColor(colorArray As PdfArray, ByRef result As Color) As Boolean
        If colorArray Is Nothing Then Return False

        If colorArray.Size = 1 Then
            Dim gray As Integer = CInt(Clamp01(GetPdfNumber(colorArray, 0)) * 255.0F)
            result = Color.FromArgb(gray, gray, gray)
            Return True
        End If

        If colorArray.Size >= 3 Then
            Dim r As Integer = CInt(Clamp01(GetPdfNumber(colorArray, 0)) * 255.0F)
            Dim g As Integer = CInt(Clamp01(GetPdfNumber(colorArray, 1)) * 255.0F)
            Dim b As Integer = CInt(Clamp01(GetPdfNumber(colorArray, 2)) * 255.0F)
            result = Color.FromArgb(r, g, b)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Any out-of-range index, missing entry or non-number reads as 0, which callers rely on
    ''' instead of checking each element.
    ''' </summary>
    Private Function GetPdfNumber(array As PdfArray, index As Integer) As Single
        If array Is Nothing OrElse index < 0 OrElse index >= array.Size Then Return 0.0F
        Dim num As PdfNumber = array.GetAsNumber(index)
        If num Is Nothing Then Return 0.0F
        Return num.FloatValue
    End Function

    Private Function Clamp01(value As Single) As Single
        Return Math.Max(0.0F, Math.Min(1.0F, value))
    End Function

    ''' <summary>
    ''' Writes a copy of the source PDF without every annotation recorded by the Import methods or
    ''' named in ExtraAnnotationsToRemove, and without each short page content stream that draws
    ''' only a recorded page image. Returns how many annotations and content streams were dropped,
    ''' counted together. Matching is purely by page index, /Annots position and resource name, so
    ''' the records must come from importing this same file.
    ''' </summary>
    Public Function CreatePdfWithoutImportedAnnotations(sourcePdfPath As String, outputPdfPath As String) As Integer
        If String.IsNullOrWhiteSpace(sourcePdfPath) Then
            Throw New ArgumentException("No source PDF specified.", NameOf(sourcePdfPath))
        End If
        If String.IsNullOrWhiteSpace(outputPdfPath) Then
            Throw New ArgumentException("No output PDF specified.", NameOf(outputPdfPath))
        End If

        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing
        Dim removedAnnotationCount As Integer = 0

        Try
            reader = New PdfReader(sourcePdfPath)

            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim pageDict As PdfDictionary = reader.GetPageN(pageNumber)
                If pageDict Is Nothing Then Continue For

                Dim annotsArray As PdfArray = pageDict.GetAsArray(PdfName.Annots)
                If annotsArray IsNot Nothing Then
                    ' Walking from the last index down means removing an entry never shifts the
                    ' positions still to be checked, so they keep matching the positions recorded
                    ' at import.
                    For annotIndex As Integer = annotsArray.Size - 1 To 0 Step -1
                        Dim annotDict As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotsArray(annotIndex)), PdfDictionary)
                        If annotDict Is Nothing Then Continue For

                        Dim subtype As PdfName = annotDict.GetAsName(PdfName.Subtype)
                        If subtype Is Nothing Then Continue For

                        Dim isImportedAnnotation As Boolean = False

                        ' Each subtype is checked only against the list its own importer fills, so
                        ' a recorded position cannot remove an annotation of another kind that
                        ' sits at that position.
                        If PdfName.Square.Equals(subtype) OrElse PdfName.Circle.Equals(subtype) Then
                            For Each importedAnnotation As ImportedPdfAnnotation In importedRectangleAnnotations
                                If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                    isImportedAnnotation = True
                                    Exit For
                                End If
                            Next

                        ElseIf New PdfName("Ink").Equals(subtype) Then

                            For Each importedAnnotation As ImportedPdfAnnotation In importedInkAnnotations
                                If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                    isImportedAnnotation = True
                                    Exit For
                                End If
                            Next

                        ElseIf New PdfName("Line").Equals(subtype) Then

                            ' Lines are split the same way ImportLines and ImportFreeArrows split
                            ' them, by whether either end has a non-None ending.
                            If Not HasArrowLineEnding(annotDict) Then
                                For Each importedAnnotation As ImportedPdfAnnotation In importedLineAnnotations
                                    If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                        isImportedAnnotation = True
                                        Exit For
                                    End If
                                Next
                            ElseIf IsFreeArrowAnnotation(annotDict) Then
                                For Each importedAnnotation As ImportedPdfAnnotation In importedFreeArrowAnnotations
                                    If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                        isImportedAnnotation = True
                                        Exit For
                                    End If
                                Next
                            End If

                        ElseIf PdfName.Stamp.Equals(subtype) Then

                            For Each importedAnnotation As ImportedPdfAnnotation In importedImageAnnotations
                                If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                    isImportedAnnotation = True
                                    Exit For
                                End If
                            Next

                        ElseIf New PdfName("FreeText").Equals(subtype) Then

                            ' FreeText annotations use the same callout test as ImportTexts and
                            ' ImportNotes to choose between the text and note lists.
                            If Not IsFreeTextCallout(annotDict) Then
                                For Each importedAnnotation As ImportedPdfAnnotation In importedTextAnnotations
                                    If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                        isImportedAnnotation = True
                                        Exit For
                                    End If
                                Next
                            Else
                                For Each importedAnnotation As ImportedPdfAnnotation In importedNoteAnnotations
                                    If importedAnnotation.PageIndex = pageNumber - 1 AndAlso importedAnnotation.AnnotationIndex = annotIndex Then
                                        isImportedAnnotation = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' Extra keys are consulted for any annotation with a /Subtype, including
                        ' kinds no importer handles, and only when no recorded list matched.
                        If Not isImportedAnnotation AndAlso ExtraAnnotationsToRemove.Count > 0 Then
                            If ExtraAnnotationsToRemove.Contains((pageNumber - 1).ToString(CultureInfo.InvariantCulture) & "|" & annotIndex.ToString(CultureInfo.InvariantCulture)) Then
                                isImportedAnnotation = True
                            End If
                        End If

                        If isImportedAnnotation Then
                            annotsArray.Remove(annotIndex)
                            removedAnnotationCount += 1
                        End If
                    Next

                    ' An emptied /Annots array is removed from the page rather than left in place
                    ' empty.
                    If annotsArray.Size = 0 Then
                        pageDict.Remove(PdfName.Annots)
                    End If
                End If

                Dim pageIndex As Integer = pageNumber - 1
                Dim importedImagesForPage As New List(Of ImportedPdfImage)()

                For Each importedImage As ImportedPdfImage In importedPdfImages
                    If importedImage.PageIndex = pageIndex Then
                        importedImagesForPage.Add(importedImage)
                    End If
                Next

                ' Content streams are inspected only on pages where ImportImages recorded at least
                ' one image, and only when /Contents is an array, as in ImportImages.
                If importedImagesForPage.Count > 0 Then
                    Dim contentObject As PdfObject = pageDict.Get(PdfName.Contents)
                    If contentObject IsNot Nothing Then
                        Dim contentsArray As PdfArray = TryCast(PdfReader.GetPdfObject(contentObject), PdfArray)

                        If contentsArray IsNot Nothing Then

                            For j As Integer = contentsArray.Size - 1 To 0 Step -1
                                Dim contentStream As PrStream = TryCast(PdfReader.GetPdfObject(contentsArray(j)), PrStream)
                                If contentStream Is Nothing Then Continue For

                                Dim bytes As Byte() = SafeGetStreamBytes(contentStream)
                                ' Same 2000-byte decoded limit as ImportImages, so a stream too
                                ' large to have been imported is never dropped.
                                If bytes Is Nothing OrElse bytes.Length = 0 OrElse bytes.Length > 2000 Then Continue For

                                Dim contentText As String = System.Text.Encoding.ASCII.GetString(bytes)
                                Dim isCompleteImportedImage As Boolean = False

                                For Each importedImage As ImportedPdfImage In importedImagesForPage
                                    Dim doOperation As String = importedImage.ResourceName & " Do"

                                    ' The match is by resource name only, not by DoIndex or
                                    ' matrix. The whole content stream is dropped, and
                                    ' IsQuataviaImageOnlyContentStream limits this to streams with
                                    ' a single Do, a cm, and no text or inline-image operators.
                                    If Regex.Replace(contentText, "\s+", " ").IndexOf(doOperation, StringComparison.Ordinal) >= 0 AndAlso
                                       IsQuataviaImageOnlyContentStream(contentText, importedImage.ResourceName) Then

                                        isCompleteImportedImage = True
                                        Exit For
                                    End If
                                Next

                                If isCompleteImportedImage Then
                                    ' Removing array entries from the end keeps lower indexes
                                    ' valid; each dropped stream is counted in
                                    ' removedAnnotationCount like an annotation.
                                    contentsArray.Remove(j)
                                    removedAnnotationCount += 1
                                End If
                            Next

                            ' With every stream removed, /Contents is dropped from the page.
                            If contentsArray.Size = 0 Then
                                pageDict.Remove(PdfName.Contents)
                            End If
                        End If
                    End If
                End If
            Next

            ' The changes made above to the reader's page dictionaries are what the stamper writes
            ' out; FileMode.Create replaces any existing output file.
            Using outputStream As New FileStream(outputPdfPath, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, outputStream)
                stamper.Close()
                ' Set to Nothing after Close so the Finally block does not close it again; the
                ' reader is handled the same way below.
                stamper = Nothing
            End Using

            reader.Close()
            reader = Nothing

        Finally
            If stamper IsNot Nothing Then
                Try
                    stamper.Close()
                Catch
                End Try
            End If

            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return removedAnnotationCount
    End Function

    ''' <summary>
    ''' Converts FreeText annotations that are not callouts into TextObject, leaving callouts to
    ''' ImportNotes; a blank or missing path returns the cleared, empty list.
    ''' </summary>
    Public Function ImportTexts(pdfPath As String) As List(Of TextObject)
        Dim result As New List(Of TextObject)
        importedTextAnnotations.Clear()
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not File.Exists(pdfPath) Then Return result

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim annotsArray As PdfArray = reader.GetPageN(pageNumber).GetAsArray(PdfName.Annots)
                If annotsArray Is Nothing Then
                    Continue For
                End If

                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageSize.Width
                Dim pageHeight As Single = pageSize.Height
                Dim pageRotation As Integer = reader.GetPageRotation(pageNumber)

                For i As Integer = 0 To annotsArray.Size - 1
                    Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(annotsArray(i)), PdfDictionary)
                    If annot Is Nothing Then
                        Continue For
                    End If

                    Dim subtype As PdfName = annot.GetAsName(PdfName.Subtype)
                    ' A missing /Subtype fails the Equals on the constant and is skipped.
                    If Not New PdfName("FreeText").Equals(subtype) OrElse IsFreeTextCallout(annot) Then
                        Continue For
                    End If

                    Dim textObject As TextObject = CreateTextObject(annot, pageNumber - 1, pageWidth, pageHeight, pageRotation)
                    If textObject IsNot Nothing Then
                        result.Add(textObject)
                        importedTextAnnotations.Add(New ImportedPdfAnnotation() With {.PageIndex = pageNumber - 1, .AnnotationIndex = i})
                    End If
                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' A FreeText counts as a callout when /IT is FreeTextCallout, or otherwise when /CL holds at
    ''' least four entries, enough for two points.
    ''' </summary>
    Private Function IsFreeTextCallout(annotationDictionary As PdfDictionary) As Boolean
        If annotationDictionary Is Nothing Then
            Return False
        End If

        Dim intent As PdfName = annotationDictionary.GetAsName(New PdfName("IT"))
        If intent IsNot Nothing AndAlso New PdfName("FreeTextCallout").Equals(intent) Then
            Return True
        End If

        Return annotationDictionary.GetAsArray(New PdfName("CL")) IsNot Nothing AndAlso annotationDictionary.GetAsArray(New PdfName("CL")).Size >= 4
    End Function

    ''' <summary>
    ''' Builds a text box from /Rect through PageGeometry, forcing width and height to at least 1,
    ''' fills fixed defaults (Arial 12, black, no styling, no border), then lets /DA and /RC
    ''' override them in that order. Rotation is the page rotation minus the annotation's /Rotate
    ''' after PageGeometry.SnapRotation, passed through PageGeometry.NormalizeRotation.
    ''' </summary>
    Private Function CreateTextObject(annotationDictionary As PdfDictionary, pageIndex As Integer,
                                  pageWidth As Single, pageHeight As Single, rotation As Integer) As TextObject
        If annotationDictionary Is Nothing Then
            Return Nothing
        End If

        Dim rectArray As PdfArray = annotationDictionary.GetAsArray(PdfName.Rect)
        If rectArray Is Nothing OrElse rectArray.Size < 4 Then
            Return Nothing
        End If

        Dim left As Single = GetPdfNumber(rectArray, 0)
        Dim bottom As Single = GetPdfNumber(rectArray, 1)
        Dim right As Single = GetPdfNumber(rectArray, 2)
        Dim top As Single = GetPdfNumber(rectArray, 3)

        Dim textObject As New TextObject() With {
            .PageIndex = pageIndex
        }

        Dim pageRot As Integer = ((rotation Mod 360) + 360) Mod 360
        Dim editorRect As RectangleF = PageGeometry.PdfRectToEditorRect(left, bottom, right, top, pageRot, pageWidth, pageHeight)
        textObject.X = editorRect.X
        textObject.Y = editorRect.Y
        textObject.Width = Math.Max(1.0F, editorRect.Width)
        textObject.Height = Math.Max(1.0F, editorRect.Height)

        Dim contents As PdfString = annotationDictionary.GetAsString(PdfName.Contents)
        If contents IsNot Nothing Then
            textObject.Text = contents.ToUnicodeString()
        Else
            textObject.Text = String.Empty
        End If

        ' These defaults must be set before ReadFreeTextDefaultAppearance, because
        ' ApplyFreeTextFontName only ever sets Bold and Italic to True and relies on them starting
        ' False.
        textObject.FontFamily = "Arial"
        textObject.FontSize = 12.0F
        textObject.TextColor = Color.Black
        textObject.Bold = False
        textObject.Italic = False
        textObject.Underline = False
        textObject.BorderEnabled = False
        textObject.BorderWidth = 1.0F
        textObject.BorderColor = Color.Black

        Dim nativeRot As Integer = 0
        Dim rotNum As PdfNumber = annotationDictionary.GetAsNumber(PdfName.Rotate)
        If rotNum IsNot Nothing Then nativeRot = PageGeometry.SnapRotation(rotNum.FloatValue)

        textObject.Rotation = PageGeometry.NormalizeRotation(pageRot - nativeRot)

        ReadFreeTextDefaultAppearance(annotationDictionary, textObject)
        ReadFreeTextRichTextStyle(annotationDictionary, textObject)

        Return textObject
    End Function

    ''' <summary>
    ''' Only underline is taken from /RC, by plain text search: "text-decoration:underline" anywhere
    ''' wins, otherwise "text-decoration:none" clears it. The search tolerates no whitespace, so
    ''' "text-decoration: underline" with a space is not seen, and when neither string is found the
    ''' earlier value stays.
    ''' </summary>
    Private Sub ReadFreeTextRichTextStyle(annotationDictionary As PdfDictionary, textObject As TextObject)
        If annotationDictionary Is Nothing OrElse textObject Is Nothing Then
            Return
        End If

        Dim richContents As PdfString = annotationDictionary.GetAsString(New PdfName("RC"))
        If richContents Is Nothing Then
            Return
        End If

        Dim richText As String = richContents.ToUnicodeString()
        If String.IsNullOrWhiteSpace(richText) Then
            Return
        End If

        If richText.IndexOf("text-decoration:underline", StringComparison.OrdinalIgnoreCase) >= 0 Then
            textObject.Underline = True
        ElseIf richText.IndexOf("text-decoration:none", StringComparison.OrdinalIgnoreCase) >= 0 Then
            textObject.Underline = False
        End If
    End Sub

    ''' <summary>
    ''' Scans the space-separated tokens of /DA for Tf and rg: Tf takes the two tokens before it as
    ''' font name and size, rg the three before it as RGB in 0–1, and later operators overwrite
    ''' earlier ones. Example: "/HeBo 14 Tf 1 0 0 rg" gives Arial bold, size 14, colour 255,0,0.
    ''' Only spaces separate tokens, and a size that does not parse keeps the previous size while
    ''' the font name is still applied.
    ''' </summary>
    Private Sub ReadFreeTextDefaultAppearance(annotationDictionary As PdfDictionary, textObject As TextObject)
        Dim defaultAppearance As PdfString = annotationDictionary.GetAsString(New PdfName("DA"))
        If defaultAppearance Is Nothing Then Return

        Dim daText As String = defaultAppearance.ToUnicodeString()
        If String.IsNullOrWhiteSpace(daText) Then Return

        Dim tokens() As String = daText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To tokens.Length - 1
            If String.Equals(tokens(i), "Tf", StringComparison.Ordinal) AndAlso i >= 2 Then
                Dim fontName As String = tokens(i - 2)
                Dim fontSize As Single
                If Single.TryParse(tokens(i - 1), NumberStyles.Float, CultureInfo.InvariantCulture, fontSize) Then
                    textObject.FontSize = Math.Max(1.0F, fontSize)
                End If
                ApplyFreeTextFontName(fontName, textObject)
            ElseIf String.Equals(tokens(i), "rg", StringComparison.Ordinal) AndAlso i >= 3 Then
                Dim r As Single
                Dim g As Single
                Dim b As Single
                If Single.TryParse(tokens(i - 3), NumberStyles.Float, CultureInfo.InvariantCulture, r) AndAlso
                   Single.TryParse(tokens(i - 2), NumberStyles.Float, CultureInfo.InvariantCulture, g) AndAlso
                   Single.TryParse(tokens(i - 1), NumberStyles.Float, CultureInfo.InvariantCulture, b) Then
                    r = Math.Max(0.0F, Math.Min(1.0F, r))
                    g = Math.Max(0.0F, Math.Min(1.0F, g))
                    b = Math.Max(0.0F, Math.Min(1.0F, b))
                    textObject.TextColor = Color.FromArgb(CInt(r * 255.0F), CInt(g * 255.0F), CInt(b * 255.0F))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the standard short font resource names to font family names and sets Bold or Italic to
    ''' True where the name implies it; flags are never reset to False here. Any other name, such as
    ''' "Helv", falls back to Arial with the flags unchanged.
    ''' </summary>
    Private Sub ApplyFreeTextFontName(fontName As String, textObject As TextObject)
        If textObject Is Nothing Then
            Return
        End If

        Select Case (If(fontName, String.Empty)).Trim().TrimStart("/"c)
            Case "TiRo"
                textObject.FontFamily = "Times New Roman"
            Case "TiBo"
                textObject.FontFamily = "Times New Roman"
                textObject.Bold = True
            Case "TiIt"
                textObject.FontFamily = "Times New Roman"
                textObject.Italic = True
            Case "TiBI"
                textObject.FontFamily = "Times New Roman"
                textObject.Bold = True
                textObject.Italic = True
            Case "Cour"
                textObject.FontFamily = "Courier New"
            Case "CoBo"
                textObject.FontFamily = "Courier New"
                textObject.Bold = True
            Case "CoOb"
                textObject.FontFamily = "Courier New"
                textObject.Italic = True
            Case "CoBO"
                textObject.FontFamily = "Courier New"
                textObject.Bold = True
                textObject.Italic = True
            Case "HeBo"
                textObject.FontFamily = "Arial"
                textObject.Bold = True
            Case "HeOb"
                textObject.FontFamily = "Arial"
                textObject.Italic = True
            Case "HeBO"
                textObject.FontFamily = "Arial"
                textObject.Bold = True
                textObject.Italic = True
            Case Else
                textObject.FontFamily = "Arial"
        End Select
    End Sub

    ''' <summary>
    ''' Converts FreeText callouts into note-and-arrow pairs through CreateImportedNote and records
    ''' them for removal; the raw /Rotate is passed on and normalised inside.
    ''' </summary>
    Public Function ImportNotes(pdfPath As String) As List(Of ImportedNote)
        Dim result As New List(Of ImportedNote)
        importedNoteAnnotations.Clear()
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not File.Exists(pdfPath) Then
            Return result
        End If

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim annots As PdfArray = reader.GetPageN(pageNumber).GetAsArray(PdfName.Annots)
                If annots Is Nothing Then
                    Continue For
                End If

                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNumber)
                Dim pageWidth As Single = pageSize.Width
                Dim pageHeight As Single = pageSize.Height
                Dim rotation As Integer = reader.GetPageRotation(pageNumber)

                For i As Integer = 0 To annots.Size - 1
                    Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(annots(i)), PdfDictionary)
                    If annot Is Nothing Then
                        Continue For
                    End If

                    Dim subtype As PdfName = annot.GetAsName(PdfName.Subtype)
                    If Not New PdfName("FreeText").Equals(subtype) OrElse Not IsFreeTextCallout(annot) Then
                        Continue For
                    End If

                    Dim importedNote As ImportedNote = CreateImportedNote(annot, pageNumber - 1, pageWidth, pageHeight, rotation)
                    If importedNote IsNot Nothing Then
                        result.Add(importedNote)
                        importedNoteAnnotations.Add(New ImportedPdfAnnotation() With {.PageIndex = pageNumber - 1, .AnnotationIndex = i})
                    End If
                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Walks the same callout filter as ImportNotes and decodes each callout's normal appearance
    ''' stream, but stores and returns nothing.
    ''' </summary>
    Public Sub DebugDumpFreeTextCallouts(pdfPath As String)
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not File.Exists(pdfPath) Then Return

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim annots As PdfArray = reader.GetPageN(pageNumber).GetAsArray(PdfName.Annots)
                If annots Is Nothing Then Continue For

                For i As Integer = 0 To annots.Size - 1
                    Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(annots(i)), PdfDictionary)
                    If annot Is Nothing Then Continue For

                    Dim subtype As PdfName = annot.GetAsName(PdfName.Subtype)
                    If Not New PdfName("FreeText").Equals(subtype) OrElse Not IsFreeTextCallout(annot) Then Continue For

                    Dim apDict As PdfDictionary = annot.GetAsDict(PdfName.Ap)
                    Dim normalAppearance As PrStream = Nothing

                    If apDict IsNot Nothing Then
                        normalAppearance = TryCast(PdfReader.GetPdfObject(apDict.Get(PdfName.N)), PrStream)
                    End If

                    If normalAppearance IsNot Nothing Then
                        SafeGetStreamBytes(normalAppearance)
                    End If

                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Formats an array as its resolved entries in brackets separated by spaces, with
    ''' "&lt;missing&gt;" for a null array and "&lt;null&gt;" for entries that resolve to nothing.
    ''' </summary>
    Private Shared Function PdfArrayToDebugString(array As PdfArray) As String
        If array Is Nothing Then Return "<missing>"

        Dim parts As New List(Of String)()
        For i As Integer = 0 To array.Size - 1
            Dim value As PdfObject = PdfReader.GetPdfObject(array(i))
            If value Is Nothing Then
                parts.Add("<null>")
            Else
                parts.Add(value.ToString())
            End If
        Next
        Return "[" & String.Join(" ", parts) & "]"
    End Function

    ''' <summary>
    ''' Resolves an indirect reference before formatting; "&lt;missing&gt;" means no object was
    ''' passed, "&lt;null&gt;" that the reference resolved to nothing.
    ''' </summary>
    Private Function PdfObjectToDebugString(value As PdfObject) As String
        If value Is Nothing Then Return "<missing>"

        Dim obj As PdfObject = PdfReader.GetPdfObject(value)
        If obj Is Nothing Then Return "<null>"
        Return obj.ToString()
    End Function

    ''' <summary>
    ''' Returns the size before the first Tf in /DA that parses as a positive number, splitting on
    ''' spaces, tabs and line breaks; zero or negative sizes are passed over. Example: "/Helv 0 Tf
    ''' /Helv 10 Tf" gives 10.
    ''' </summary>
    Private Function GetFreeTextFontSize(annotationDictionary As PdfDictionary, defaultFontSize As Single) As Single
        If annotationDictionary Is Nothing Then Return defaultFontSize

        Dim daString As PdfString = annotationDictionary.GetAsString(PdfName.Da)
        If daString Is Nothing Then Return defaultFontSize

        Dim daText As String = daString.ToUnicodeString()
        If String.IsNullOrWhiteSpace(daText) Then Return defaultFontSize

        Dim tokens As String() = daText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 1 To tokens.Length - 1
            Dim fontSize As Single
            If String.Equals(tokens(i), "Tf", StringComparison.Ordinal) AndAlso Single.TryParse(tokens(i - 1), NumberStyles.Float, CultureInfo.InvariantCulture, fontSize) AndAlso fontSize > 0.0F Then
                Return fontSize
            End If
        Next
        Return defaultFontSize
    End Function

    ''' <summary>
    ''' Returns the first rg in /DA whose three preceding tokens parse, clamped and scaled to 0–255;
    ''' the loop starts at 3 so those tokens always exist. Example: "0 0.5 1 rg" gives 0,128,255.
    ''' </summary>
    Private Function GetFreeTextDaColor(annotationDictionary As PdfDictionary, defaultColor As System.Drawing.Color) As System.Drawing.Color
        If annotationDictionary Is Nothing Then Return defaultColor

        Dim daString As PdfString = annotationDictionary.GetAsString(PdfName.Da)
        If daString Is Nothing Then Return defaultColor

        Dim daText As String = daString.ToUnicodeString()
        If String.IsNullOrWhiteSpace(daText) Then Return defaultColor

        Dim tokens As String() = daText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 3 To tokens.Length - 1
            Dim r As Single
            Dim g As Single
            Dim b As Single
            If String.Equals(tokens(i), "rg", StringComparison.Ordinal) AndAlso
               Single.TryParse(tokens(i - 3), NumberStyles.Float, CultureInfo.InvariantCulture, r) AndAlso
               Single.TryParse(tokens(i - 2), NumberStyles.Float, CultureInfo.InvariantCulture, g) AndAlso
               Single.TryParse(tokens(i - 1), NumberStyles.Float, CultureInfo.InvariantCulture, b) Then

                r = Math.Max(0.0F, Math.Min(1.0F, r))
                g = Math.Max(0.0F, Math.Min(1.0F, g))
                b = Math.Max(0.0F, Math.Min(1.0F, b))
                Return System.Drawing.Color.FromArgb(CInt(r * 255.0F), CInt(g * 255.0F), CInt(b * 255.0F))
            End If
        Next

        Return defaultColor
    End Function

    ''' <summary>
    ''' Needs at least three entries; a gray or missing array keeps defaultColor, unlike
    ''' TryGetPdfColor, which accepts gray.
    ''' </summary>
    Private Function GetPdfRgbColor(colorArray As PdfArray, defaultColor As System.Drawing.Color) As System.Drawing.Color
        If colorArray Is Nothing OrElse colorArray.Size < 3 Then Return defaultColor

        Dim r As Single = GetPdfNumber(colorArray, 0)
        Dim g As Single = GetPdfNumber(colorArray, 1)
        Dim b As Single = GetPdfNumber(colorArray, 2)
        r = Math.Max(0.0F, Math.Min(1.0F, r))
        g = Math.Max(0.0F, Math.Min(1.0F, g))
        b = Math.Max(0.0F, Math.Min(1.0F, b))
        Return System.Drawing.Color.FromArgb(CInt(r * 255.0F), CInt(g * 255.0F), CInt(b * 255.0F))
    End Function

    ''' <summary>
    ''' Builds a NoteObject from the FreeText box shrunk by /RD insets and an ArrowObject ending at
    ''' the first /CL point, linked to each other by Id. The box corners are mapped through the page
    ''' rotation and then measured down from the displayed top edge; rotation, padding, font size
    ''' and colours come from /Rotate, QuataViaPadding, /DA and /C. Nothing is returned when Rect or
    ''' CL is missing or the inset box is empty.
    ''' </summary>
    Private Function CreateImportedNote(annotationDictionary As PdfDictionary, pageIndex As Integer, pageWidth As Single, pageHeight As Single, rotation As Integer) As ImportedNote
        If annotationDictionary Is Nothing Then
            Return Nothing
        End If

        Dim rectArray As PdfArray = annotationDictionary.GetAsArray(PdfName.Rect)
        If rectArray Is Nothing OrElse rectArray.Size < 4 Then
            Return Nothing
        End If

        Dim pdfLeft As Single = GetPdfNumber(rectArray, 0)
        Dim pdfBottom As Single = GetPdfNumber(rectArray, 1)
        Dim pdfRight As Single = GetPdfNumber(rectArray, 2)
        Dim pdfTop As Single = GetPdfNumber(rectArray, 3)

        Dim textLeft As Single = pdfLeft
        Dim textBottom As Single = pdfBottom
        Dim textRight As Single = pdfRight
        Dim textTop As Single = pdfTop

        Dim rdArray As PdfArray = annotationDictionary.GetAsArray(New PdfName("RD"))
        ' /RD gives insets from Rect's left, bottom, right and top edges. Example: Rect 100 100
        ' 300 200 with RD 10 5 10 5 leaves the text box 110,105–290,195.
        If rdArray IsNot Nothing AndAlso rdArray.Size >= 4 Then
            Dim insetLeft As Single = GetPdfNumber(rdArray, 0)
            Dim insetBottom As Single = GetPdfNumber(rdArray, 1)
            Dim insetRight As Single = GetPdfNumber(rdArray, 2)
            Dim insetTop As Single = GetPdfNumber(rdArray, 3)

            textLeft = pdfLeft + insetLeft
            textBottom = pdfBottom + insetBottom
            textRight = pdfRight - insetRight
            textTop = pdfTop - insetTop
        End If

        ' An inset box with no width or height shows a message box listing Rect and the inset box,
        ' then the annotation is skipped.
        If textRight <= textLeft OrElse textTop <= textBottom Then
            MessageBox.Show("NOTE IMPORT AFGEWEZEN" & Environment.NewLine & Environment.NewLine &
                            "Rect:" & Environment.NewLine &
                            "Left   = " & pdfLeft.ToString() & Environment.NewLine &
                            "Bottom = " & pdfBottom.ToString() & Environment.NewLine &
                            "Right  = " & pdfRight.ToString() & Environment.NewLine &
                            "Top    = " & pdfTop.ToString() & Environment.NewLine & Environment.NewLine &
                            "Box na RD:" & Environment.NewLine &
                            "Left   = " & textLeft.ToString() & Environment.NewLine &
                            "Bottom = " & textBottom.ToString() & Environment.NewLine &
                            "Right  = " & textRight.ToString() & Environment.NewLine &
                            "Top    = " & textTop.ToString(),
                            "QuataVia Note Import")

            Return Nothing
        End If
        Dim normalizedRotation As Integer = ((rotation Mod 360) + 360) Mod 360
        Dim editorPageHeight As Single
        ' On quarter-turned pages the displayed height is the unrotated width; each mapped Y is
        ' subtracted from it so Y grows downward. Example: on a 600×842 page at rotation 0, a
        ' corner at Y 195 becomes 842 − 195 = 647.
        If normalizedRotation = 90 OrElse normalizedRotation = 270 Then
            editorPageHeight = pageWidth
        Else
            editorPageHeight = pageHeight
        End If

        Dim pdfP1 As PointF = PdfPointToEditorPoint(textLeft, textBottom, rotation, pageWidth, pageHeight)
        Dim pdfP2 As PointF = PdfPointToEditorPoint(textLeft, textTop, rotation, pageWidth, pageHeight)
        Dim pdfP3 As PointF = PdfPointToEditorPoint(textRight, textBottom, rotation, pageWidth, pageHeight)
        Dim pdfP4 As PointF = PdfPointToEditorPoint(textRight, textTop, rotation, pageWidth, pageHeight)
        pdfP1.Y = editorPageHeight - pdfP1.Y
        pdfP2.Y = editorPageHeight - pdfP2.Y
        pdfP3.Y = editorPageHeight - pdfP3.Y
        pdfP4.Y = editorPageHeight - pdfP4.Y

        ' After the Y flip, min and max over the four corners give the note box, so corner order
        ' does not matter.
        Dim minX As Single = Math.Min(Math.Min(pdfP1.X, pdfP2.X), Math.Min(pdfP3.X, pdfP4.X))
        Dim minY As Single = Math.Min(Math.Min(pdfP1.Y, pdfP2.Y), Math.Min(pdfP3.Y, pdfP4.Y))
        Dim maxX As Single = Math.Max(Math.Max(pdfP1.X, pdfP2.X), Math.Max(pdfP3.X, pdfP4.X))
        Dim maxY As Single = Math.Max(Math.Max(pdfP1.Y, pdfP2.Y), Math.Max(pdfP3.Y, pdfP4.Y))

        Dim textWidth As Single = maxX - minX
        Dim textHeight As Single = maxY - minY
        Dim note As New NoteObject()
        note.PageIndex = pageIndex
        Dim nativeRotation As Integer = 0
        Dim rotationNumber As PdfNumber = annotationDictionary.GetAsNumber(PdfName.Rotate)
        If rotationNumber IsNot Nothing Then
            nativeRotation = rotationNumber.IntValue
        End If
        Dim targetRotation As Integer = ((rotation Mod 360) + 360) Mod 360
        Dim noteRotation As Integer = (targetRotation - nativeRotation) Mod 360
        ' The difference is brought into 0–359 and rounded to a quarter turn with CInt, and the
        ' final Mod turns a rounded 360 back to 0. Example: page 0 with /Rotate 270 gives −270 →
        ' 90 → 90; page 0 with /Rotate 30 gives −30 → 330 → 3.67 → 4 → 360 → 0.
        noteRotation = (CInt(((noteRotation + 360) Mod 360) / 90.0R) * 90) Mod 360
        note.Rotation = noteRotation
        note.X = minX
        note.Y = minY
        note.Width = textWidth
        note.Height = textHeight
        note.AutoSizeToText = False

        note.Padding = 0.5F
        Dim padding As PdfNumber = annotationDictionary.GetAsNumber(New PdfName("QuataViaPadding"))
        If padding IsNot Nothing Then
            ' QuataViaPadding is honoured only down to 0.5; smaller or negative values give 0.5.
            note.Padding = Math.Max(0.5F, padding.FloatValue)
        End If

        ' The note's own FontSize is the fallback when /DA has no usable Tf.
        note.FontSize = GetFreeTextFontSize(annotationDictionary, note.FontSize)

        Dim fillColor As PdfArray = annotationDictionary.GetAsArray(PdfName.C)
        If fillColor IsNot Nothing Then
            ' /C sets the background here, not the border; the border colour comes from the /DA
            ' text colour below.
            note.BackgroundColor = GetPdfRgbColor(fillColor, note.BackgroundColor)
        End If

        note.BorderColor = GetFreeTextDaColor(annotationDictionary, note.BorderColor)
        note.ImportedOldNote = False

        Dim noteContents As PdfString = annotationDictionary.GetAsString(PdfName.Contents)
        If noteContents IsNot Nothing Then
            note.Text = noteContents.ToUnicodeString()
        Else
            note.Text = String.Empty
        End If

        Dim calloutArray As PdfArray = annotationDictionary.GetAsArray(New PdfName("CL"))
        ' CL is checked only after the note is filled, so a callout recognised by /IT alone but
        ' without CL is still rejected.
        If calloutArray Is Nothing OrElse calloutArray.Size < 4 Then
            Return Nothing
        End If

        Dim calloutX As Single = GetPdfNumber(calloutArray, 0)
        Dim calloutY As Single = GetPdfNumber(calloutArray, 1)
        Dim calloutPoint As PointF = PdfPointToEditorPoint(calloutX, calloutY, rotation, pageWidth, pageHeight)

        Dim arrow As New ArrowObject()
        arrow.PageIndex = pageIndex
        arrow.EndX = calloutPoint.X
        arrow.EndY = calloutPoint.Y
        ' The arrow's own LineWidth is the fallback when /BS, /Border and the appearance stream
        ' give no positive width.
        arrow.LineWidth = GetAnnotationLineWidth(annotationDictionary, arrow.LineWidth)

        ' /LE is read as a single name here, not as an array as for Line annotations; only
        ' OpenArrow changes the head, scaling its size from the line width. Example: width 2 gives
        ' head length 15.6 and head width 9.
        Dim lineEnding As PdfName = annotationDictionary.GetAsName(New PdfName("LE"))
        If lineEnding IsNot Nothing AndAlso lineEnding.Equals(New PdfName("OpenArrow")) Then
            arrow.HeadStyle = ArrowHeadStyle.OpenArrow
            arrow.HeadLength = arrow.LineWidth * 7.8F
            arrow.HeadWidth = arrow.LineWidth * 4.5F
        End If

        ' The two Ids tie note and arrow together in both directions, and ImportedNote returns
        ' them as one pair.
        note.ArrowId = arrow.Id
        arrow.OwnerObjectId = note.Id

        Dim importedNote As New ImportedNote()
        importedNote.Note = note
        importedNote.Arrow = arrow
        Return importedNote
    End Function

    ''' <summary>
    ''' Tries /BS /W, then the third entry of /Border, then the first positive operand before a w
    ''' operator in the normal appearance stream; each source counts only when positive, so a stated
    ''' 0 falls through to the next. Example: appearance text "1.5 w 0 0 m 10 10 l S" gives 1.5.
    ''' </summary>
    Private Function GetAnnotationLineWidth(annotationDictionary As PdfDictionary, defaultWidth As Single) As Single
        If annotationDictionary Is Nothing Then
            Return defaultWidth
        End If

        Dim borderStyle As PdfDictionary = annotationDictionary.GetAsDict(PdfName.Bs)
        If borderStyle IsNot Nothing Then
            Dim widthNumber As PdfNumber = borderStyle.GetAsNumber(PdfName.W)
            If widthNumber IsNot Nothing Then

                Dim width As Single = widthNumber.FloatValue
                If width > 0.0F Then
                    Return width
                End If

            End If
        End If

        Dim borderArray As PdfArray = annotationDictionary.GetAsArray(PdfName.Border)
        If borderArray IsNot Nothing AndAlso borderArray.Size >= 3 Then

            Dim width As Single = GetPdfNumber(borderArray, 2)
            If width > 0.0F Then
                Return width
            End If

        End If

        Dim appearanceDictionary As PdfDictionary = annotationDictionary.GetAsDict(PdfName.Ap)
        If appearanceDictionary IsNot Nothing Then
            Dim normalAppearance As PrStream = TryCast(PdfReader.GetPdfObject(appearanceDictionary.Get(PdfName.N)), PrStream)
            If normalAppearance IsNot Nothing Then
                Dim appearanceBytes As Byte() = SafeGetStreamBytes(normalAppearance)
                If appearanceBytes IsNot Nothing AndAlso appearanceBytes.Length > 0 Then
                    Dim tokens As String() = System.Text.Encoding.ASCII.GetString(appearanceBytes).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    For i As Integer = 1 To tokens.Length - 1
                        Dim width As Single
                        If String.Equals(tokens(i), "w", StringComparison.Ordinal) AndAlso Single.TryParse(tokens(i - 1), NumberStyles.Float, CultureInfo.InvariantCulture, width) AndAlso width > 0.0F Then
                            Return width
                        End If
                    Next
                End If
            End If
        End If

        Return defaultWidth
    End Function

End Class
