' Writes a new PDF file with iTextSharp, containing either blank pages or one page per image
' frame. Build gathers ImagePage records from LoadImagePages, which decodes each file with
' System.Drawing, undoes EXIF rotation, re-encodes when needed and measures the physical size from
' the image resolution. Build then moves pages without a recognised paper size onto A4 with a
' margin, or every page when A4 fitting is requested. The document opens at the first page's size,
' and each later page sets its own size before the page break.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports iTextSharp.text.pdf

''' <summary>Creation of new PDFs: the PDF builder used by the new PDF dialog.</summary>
Public Module PdfBuilder

    ''' <summary>The standard paper sizes that can be chosen in the dialog.</summary>
    Public ReadOnly PageSizeNames As String() =
        {"A4", "A3", "A5", "Letter", "Legal"}

    ''' <summary>
    ''' Returns the size in PDF points (1/72 inch), and any unknown name falls back to A4. Landscape
    ''' swaps the sides, so A5 becomes 595.28 x 419.53.
    ''' </summary>
    Public Function PageSizePoints(name As String, landscape As Boolean) As SizeF
        Dim s As SizeF
        Select Case name
            Case "A3"
                s = New SizeF(841.89F, 1190.55F)
            Case "A5"
                s = New SizeF(419.53F, 595.28F)
            Case "Letter"
                s = New SizeF(612, 792)
            Case "Legal"
                s = New SizeF(612, 1008)
            Case Else ' A4
                s = New SizeF(595.28F, 841.89F)
        End Select
        Return If(landscape, New SizeF(s.Height, s.Width), s)
    End Function

    ''' <summary>One image/page of a to be created PDF.</summary>
    Private Class ImagePage
        ''' <summary>
        ''' Holds either the original file bytes or a re-encoded JPEG or PNG, handed as is to
        ''' iTextSharp.
        ''' </summary>
        Public Bytes As Byte()
        Public PixelWidth, PixelHeight As Integer
        ''' <summary>
        ''' Empty means no paper size was recognised, and Build then assigns A4.
        ''' </summary>
        Public PageSize As SizeF = SizeF.Empty
        ''' <summary>
        ''' Blank space in points on every side: Build sets 18 for pages fitted on A4, and scans
        ''' kept at their own size stay at 0.
        ''' </summary>
        Public Margin As Single = 0
    End Class

    ''' <summary>
    ''' Creates a new PDF at the given path: either blank pages or pages made
    ''' from images (JPG, PNG, TIFF ...).
    ''' </summary>
    Public Sub Build(settings As NewPdfSettings, targetPath As String)
        Dim pages As New List(Of ImagePage)()

        If settings.FromImages Then
            For Each file In settings.ImageFiles
                For Each page In LoadImagePages(file)
                    ' A page keeps its measured size only when A4 fitting is off and a paper size
                    ' was found. Otherwise it gets A4, in landscape when wider than tall, so a
                    ' 4000x3000 photo gets 841.89 x 595.28 points.
                    If settings.ImagesOnA4 OrElse page.PageSize.IsEmpty Then
                        page.PageSize = PageSizePoints("A4", page.PixelWidth > page.PixelHeight)
                        page.Margin = 18
                    End If
                    pages.Add(page)
                Next
            Next
        End If

        ' The document needs a size before Open. Without image pages, the size chosen for blank
        ' pages is used.
        Dim firstSize As SizeF = If(
            pages.Count > 0, pages(0).PageSize, PageSizePoints(settings.PageSizeName, settings.Landscape))

        Using target As New IO.FileStream(targetPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            Dim document As New iTextSharp.text.Document(New iTextSharp.text.Rectangle(firstSize.Width, firstSize.Height), 0, 0, 0, 0)
            Dim writer = PdfWriter.GetInstance(document, target)
            document.Open()

            ' In image mode with no pages, this writes a single blank page.
            If pages.Count = 0 Then
                Dim n = If(settings.FromImages, 1, Math.Max(1, settings.PageCount))
                For i = 1 To n
                    If i > 1 Then document.NewPage()
                    ' Marking the page as not empty makes iTextSharp keep it even though nothing
                    ' is drawn. Without this, NewPage and Close drop empty pages.
                    writer.PageEmpty = False
                Next
            Else
                For index = 0 To pages.Count - 1
                    Dim page = pages(index)
                    Dim size = page.PageSize
                    ' SetPageSize applies to the next page, so it must come before NewPage. The
                    ' first page already got its size from the Document constructor.
                    If index > 0 Then
                        document.SetPageSize(New iTextSharp.text.Rectangle(size.Width, size.Height))
                        document.NewPage()
                    End If
                    Dim image = iTextSharp.text.Image.GetInstance(page.Bytes)
                    Dim margin = page.Margin
                    ' The scale fits the image inside the margins while keeping its aspect ratio.
                    ' For a 3000x2000 photo on landscape A4 with margin 18, the ratios are
                    ' 805.89/3000 = 0.2686 and 559.28/2000 = 0.2796. The smaller one gives 805.89
                    ' x 537.26 points, drawn at offsets 18 and 29.01.
                    Dim scale = Math.Min(
                        (size.Width - 2 * margin) / CSng(page.PixelWidth),
                        (size.Height - 2 * margin) / CSng(page.PixelHeight))
                    Dim width = page.PixelWidth * scale
                    Dim height = page.PixelHeight * scale
                    ' The matrix (width, 0, 0, height, x, y) scales the image to width x height
                    ' points, with its lower-left corner at x, y, which centres it on the page.
                    writer.DirectContent.AddImage(
                        image, width, 0, 0, height,
                        (size.Width - width) / 2, (size.Height - height) / 2)
                Next
            End If

            ' Close finishes the PDF and writes its end to the stream, so it must run before Using
            ' disposes the stream.
            document.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns one ImagePage per frame, so a multi-page TIFF yields several pages and other files
    ''' yield one.
    ''' </summary>
    Private Function LoadImagePages(filePath As String) As List(Of ImagePage)
        Dim result As New List(Of ImagePage)()
        ' The bytes are kept because they may become the page data unchanged. The MemoryStream
        ' stays open for as long as the decoded image is used, as Image.FromStream requires.
        Dim bytes = IO.File.ReadAllBytes(filePath)
        Dim ext = IO.Path.GetExtension(filePath).ToLowerInvariant()

        Using ms As New IO.MemoryStream(bytes)
            Using img = System.Drawing.Image.FromStream(ms)
                Dim frames = 1
                ' Formats without page frames may throw here, and they are treated as a single
                ' frame.
                Try
                    frames = img.GetFrameCount(FrameDimension.Page)
                Catch
                    frames = 1
                End Try

                For frame = 0 To frames - 1
                    If frames > 1 Then img.SelectActiveFrame(FrameDimension.Page, frame)
                    Dim orientation = ExifOrientation(img)

                    ' A resolution of 1 or less counts as missing: the horizontal one falls back
                    ' to 72 dpi, and the vertical one to the horizontal.
                    Dim dpiX = If(img.HorizontalResolution > 1, img.HorizontalResolution, 72F)
                    Dim dpiY = If(img.VerticalResolution > 1, img.VerticalResolution, dpiX)
                    Dim page As New ImagePage()

                    ' Only single-frame JPEG or PNG files that need no rotation are embedded
                    ' unchanged. TIFF, BMP, GIF, extra frames and rotated photos are redrawn and
                    ' re-encoded.
                    If frames = 1 AndAlso orientation <= 1 AndAlso
                       (ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png") Then
                        ' Keep the original file.
                        page.Bytes = bytes
                        page.PixelWidth = img.Width
                        page.PixelHeight = img.Height
                    Else
                        Using bmp As New Bitmap(img)
                            ApplyExifOrientation(bmp, orientation)
                            page.PixelWidth = bmp.Width
                            page.PixelHeight = bmp.Height
                            ' Orientations 5 to 8 turn the image by 90 or 270 degrees, so width
                            ' and height swap, and the resolutions must swap with them.
                            If orientation >= 5 Then
                                Dim swapDpi = dpiX
                                dpiX = dpiY
                                dpiY = swapDpi
                            End If
                            Using output As New IO.MemoryStream()
                                ' Black-and-white scans stay lossless as PNG.
                                If img.PixelFormat = PixelFormat.Format1bppIndexed Then
                                    bmp.Save(output, Imaging.ImageFormat.Png)
                                Else
                                    SaveJpeg(bmp, output, 92L)
                                End If
                                page.Bytes = output.ToArray()
                            End Using
                        End Using
                    End If

                    ' Pixels divided by dpi gives inches, and times 72 gives points. An A4 scan of
                    ' 2480x3508 at 300 dpi measures 595.2 x 841.9, within tolerance of A4, so it
                    ' keeps that size.
                    Dim widthPt = page.PixelWidth / dpiX * 72F
                    Dim heightPt = page.PixelHeight / dpiY * 72F
                    ' Scans of at least 100 dpi that match a common paper size
                    ' keep that size; other images are laid out on A4 instead.
                    If Math.Min(dpiX, dpiY) >= 100 AndAlso IsPaperSize(widthPt, heightPt) Then
                        page.PageSize = New SizeF(widthPt, heightPt)
                    End If
                    result.Add(page)
                Next
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Is the size close to a common sheet, in either orientation?</summary>
    Private Function IsPaperSize(widthPt As Single, heightPt As Single) As Boolean
        Dim smallSide = Math.Min(widthPt, heightPt)
        Dim longSide = Math.Max(widthPt, heightPt)
        For Each name In PageSizeNames
            Dim size = PageSizePoints(name, False)
            If Math.Abs(smallSide - size.Width) <= size.Width * 0.03F AndAlso
               Math.Abs(longSide - size.Height) <= size.Height * 0.03F Then Return True
        Next
        Return False
    End Function

    ''' <summary>The EXIF orientation (1 to 8) of a saved photo.</summary>
    Private Function ExifOrientation(source As System.Drawing.Image) As Integer
        Try
            ' Any read failure or a missing tag returns 1, which Build treats as needing no
            ' rotation. The value is read as a 16-bit number from its first two bytes.
            If source.PropertyIdList.Contains(274) Then 'EXIF orientation tag
                Dim item = source.GetPropertyItem(274)
                If item IsNot Nothing AndAlso item.Value IsNot Nothing AndAlso item.Value.Length >= 2 Then
                    Return BitConverter.ToUInt16(item.Value, 0)
                End If
            End If
        Catch
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Values 2 to 8 each undo the mirroring or turn that the EXIF value describes, so the pixels
    ''' end up upright. Every other value leaves the bitmap unchanged.
    ''' </summary>
    Private Sub ApplyExifOrientation(bmp As Bitmap, orientation As Integer)
        Select Case orientation
            Case 2 : bmp.RotateFlip(RotateFlipType.RotateNoneFlipX)
            Case 3 : bmp.RotateFlip(RotateFlipType.RotateNoneFlipXY)
            Case 4 : bmp.RotateFlip(RotateFlipType.RotateNoneFlipY)
            Case 5 : bmp.RotateFlip(RotateFlipType.Rotate90FlipX)
            Case 6 : bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Case 7 : bmp.RotateFlip(RotateFlipType.Rotate90FlipY)
            Case 8 : bmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
        End Select
    End Sub

    ''' <summary>
    ''' Saves with the installed JPEG encoder and an explicit quality setting. If no JPEG encoder is
    ''' found, it saves as JPEG without a quality setting.
    ''' </summary>
    Public Sub SaveJpeg(bmp As Bitmap, output As IO.Stream, quality As Long)
        Dim codec = Imaging.ImageCodecInfo.GetImageEncoders().
            FirstOrDefault(Function(c) c.FormatID = Imaging.ImageFormat.Jpeg.Guid)
        If codec Is Nothing Then
            bmp.Save(output, Imaging.ImageFormat.Jpeg)
            Return
        End If
        Using params As New Imaging.EncoderParameters(1)
            params.Param(0) = New Imaging.EncoderParameter(
                Imaging.Encoder.Quality, quality)
            bmp.Save(output, codec, params)
        End Using
    End Sub

End Module
