Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits Form

    ' The print job being printed or previewed: its renderer, the zero-based pages in print order
    ' and the position of the next page to print.
    Private printJobRenderer As PdfiumRenderer
    Private printJobPages As New List(Of Integer)()
    Private printJobPosition As Integer

#Region "Export objects"

    Private Function CreateExportTexts() As List(Of PdfExportText)
        Dim texts As New List(Of PdfExportText)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return texts

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim textItem = TryCast(obj, TextObject)
                If textItem Is Nothing Then Continue For

                texts.Add(New PdfExportText() With {
                    .ObjectId = textItem.Id,
                    .PageIndex = textItem.PageIndex,
                    .X = textItem.X,
                    .Y = textItem.Y,
                    .Width = textItem.Width,
                    .Height = textItem.Height,
                    .Text = textItem.Text,
                    .FontFamily = textItem.FontFamily,
                    .FontSize = textItem.FontSize,
                    .TextColor = textItem.TextColor,
                    .Bold = textItem.Bold,
                    .Italic = textItem.Italic,
                    .Underline = textItem.Underline,
                    .BorderEnabled = textItem.BorderEnabled,
                    .BorderColor = textItem.BorderColor,
                    .BorderWidth = textItem.BorderWidth,
                    .Rotation = textItem.Rotation
                })
            Next
        Next

        Return texts
    End Function

    Private Function CreateExportImages() As List(Of PdfExportImage)
        Dim images As New List(Of PdfExportImage)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return images

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim imageItem = TryCast(obj, ImageObject)
                If imageItem Is Nothing Then Continue For

                images.Add(New PdfExportImage() With {
                    .ObjectId = imageItem.Id,
                    .PageIndex = imageItem.PageIndex,
                    .X = imageItem.X,
                    .Y = imageItem.Y,
                    .Width = imageItem.Width,
                    .Height = imageItem.Height,
                    .Rotation = imageItem.Rotation,
                    .ImageData = imageItem.ImageData
                })
            Next
        Next

        Return images
    End Function

    ''' <summary>
    ''' Writes the open document with every editor object, sticky note and comment drawn in to
    ''' outputPath. It reads a metadata-free copy of the active PDF, which is removed afterwards.
    ''' </summary>
    Private Sub WriteExportPdf(outputPath As String)
        Dim cleanCopy = CreateMetadataFreePdfCopy(GetActivePdfPath())
        Try
            Dim exporter As New ITextPdfExporter() With {
                .Inks = CreateExportInks(),
                .TextMarkups = CreateExportTextMarkups(),
                .Stamps = CreateExportStamps(),
                .Dimensions = CreateExportDimensions(),
                .Measures = CreateExportMeasures(),
                .StickyNotes = CreateExportStickies(),
                .CommentProvider = AddressOf GetCommentForExport
            }
            exporter.Export(cleanCopy, outputPath, CreateExportNotes(), CreateExportLines(), CreateExportFreeArrows(),
                            CreateExportRectangles(), CreateExportTexts(), CreateExportImages())
        Finally
            Try
                File.Delete(cleanCopy)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The export of the open document (see WriteExportPdf) as a new file in the session folder
    ''' whose name starts with prefix. The caller owns and deletes the file.
    ''' </summary>
    Private Function CreateTemporaryExportPdf(prefix As String) As String
        Dim tempPath = Path.Combine(QuataviaTemp.SessionFolder, prefix & Guid.NewGuid().ToString("N") & ".pdf")
        Try
            WriteExportPdf(tempPath)
        Catch
            Try
                File.Delete(tempPath)
            Catch
            End Try
            Throw
        End Try
        Return tempPath
    End Function

#End Region

#Region "Export PDF, pages and page images"

    ''' <summary>Asks where an exported PDF goes; Nothing when cancelled or when the open file
    ''' was chosen.</summary>
    Private Function AskExportPdfPath(title As String, nameSuffix As String) As String
        Dim outputPath = AskOfficeOutputPath(title, Localization.Tr("PDF Files (*.pdf)|*.pdf"), "pdf", nameSuffix)
        If outputPath Is Nothing Then Return Nothing
        If String.Equals(Path.GetFullPath(outputPath), Path.GetFullPath(currentFilePath), StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(Me, Localization.Tr("The export may not overwrite the editable source file.") & Environment.NewLine & Environment.NewLine &
                            Localization.Tr("Please choose a different file name."), title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        Return outputPath
    End Function

    ''' <summary>File > Export: a PDF with the annotations drawn in, for sharing.</summary>
    Private Sub ExportPdf()
        If Not IsDocumentOpen() OrElse Not EnsureCanEdit("Exporting") Then Return
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing OrElse String.IsNullOrWhiteSpace(currentFilePath) Then Return
        Dim title = Localization.Tr("Export")
        Dim outputPath = AskExportPdfPath(title, "_export")
        If outputPath Is Nothing Then Return
        RunPdfExport(title, Sub() WriteExportPdf(outputPath),
                     Localization.Tr("PDF exported successfully.") & Environment.NewLine & Environment.NewLine & outputPath & Environment.NewLine & Environment.NewLine &
                     Localization.Tr("The editable source file was not changed."), title, Localization.Tr("Export failed:"))
    End Sub

    ''' <summary>File > Export Pages: the chosen pages of the export in a new PDF.</summary>
    Private Sub ExportPages()
        Dim title = Localization.Tr("Export Pages")
        Dim pages = AskOfficeExportPages(title)
        If pages Is Nothing Then Return
        Dim outputPath = AskExportPdfPath(title, "_pages")
        If outputPath Is Nothing Then Return
        RunPdfExport(title, Sub() WriteExportPages(pages, outputPath),
                     pages.Count.ToString() & Localization.Tr(" page(s) exported successfully.") & Environment.NewLine & Environment.NewLine & outputPath,
                     Localization.Tr("Pages exported"), Localization.Tr("The pages could not be exported."))
    End Sub

    ''' <summary>Copies the zero-based pages of the export, in the given order, to outputPath.</summary>
    Private Sub WriteExportPages(pages As List(Of Integer), outputPath As String)
        Dim tempPdf = CreateTemporaryExportPdf("quatavia_pages_")
        Try
            WritePdfFromParts(
                New List(Of KeyValuePair(Of String, List(Of Integer))) From {
                    New KeyValuePair(Of String, List(Of Integer))(tempPdf, pages.Select(Function(p) p + 1).ToList())
                },
                outputPath)
        Finally
            Try
                File.Delete(tempPdf)
            Catch
            End Try
        End Try
    End Sub

    Private Sub RunPdfExport(title As String, work As Action, doneMessage As String, doneTitle As String, failMessage As String)
        Dim oldCursor = Cursor
        Cursor = Cursors.WaitCursor
        Try
            work()
        Catch ex As Exception
            Cursor = oldCursor
            ErrorLog.Write(ex, title)
            MessageBox.Show(Me, failMessage & Environment.NewLine & Environment.NewLine & ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            Cursor = oldCursor
        End Try
        MessageBox.Show(Me, doneMessage, doneTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>File > Export Pages as Images: one PNG or JPG file per chosen page.</summary>
    Private Sub ExportPagesAsImages()
        If Not IsDocumentOpen() OrElse Not EnsureCanEdit("Exporting") Then Return
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing OrElse String.IsNullOrWhiteSpace(currentFilePath) Then Return
        Dim pageCount = editorManager.Document.Pages.Count
        Dim currentPage = If(continuousViewer Is Nothing, currentPageIndex, continuousViewer.ActivePageIndex)
        Dim imageFormat = "png"
        Dim dpi = 150
        Dim pageText = PageSelectionForm.AskImageExport(Me, pageCount, currentPage + 1, imageFormat, dpi)
        If String.IsNullOrWhiteSpace(pageText) Then Return
        Dim pages = ParseOfficePages(pageText, pageCount)
        If pages Is Nothing Then Return

        Dim title = Localization.Tr("Export Pages as Images")
        Dim imagePath = AskOfficeOutputPath(title, If(imageFormat = "jpg", Localization.Tr("JPG image (*.jpg)|*.jpg"), Localization.Tr("PNG image (*.png)|*.png")), imageFormat)
        If imagePath Is Nothing Then Return
        Dim basePath = Path.Combine(Path.GetDirectoryName(imagePath), Path.GetFileNameWithoutExtension(imagePath))

        RunOfficeExport(title, Path.GetDirectoryName(basePath), Sub(renderer) WritePageImages(renderer, pages, dpi, imageFormat, basePath))
    End Sub

    ''' <summary>Writes each zero-based page as basePath_page_N.png/.jpg (N counted from 1) at
    ''' dpi, and returns the files written.</summary>
    Private Shared Function WritePageImages(renderer As PdfiumRenderer, pages As List(Of Integer), dpi As Integer, imageFormat As String, basePath As String) As List(Of String)
        Dim files As New List(Of String)()
        For Each pageIndex In pages
            Dim target = basePath & "_page_" & (pageIndex + 1).ToString() & "." & imageFormat
            Dim png = RenderPagePng(renderer, pageIndex, dpi, 10000)
            If imageFormat = "jpg" Then
                Using ms As New MemoryStream(png), img = Image.FromStream(ms)
                    img.Save(target, Imaging.ImageFormat.Jpeg)
                End Using
            Else
                File.WriteAllBytes(target, png)
            End If
            files.Add(target)
        Next
        Return files
    End Function

#End Region

#Region "Export to Word"

    ''' <summary>"Flowing text": the text of each page as paragraphs (headings larger, bold kept),
    ''' each page starting a new Word page.</summary>
    Private Sub WriteFlowingDocx(outputPath As String, renderer As PdfiumRenderer, pages As List(Of Integer))
        Dim docx As New OfficeExport.DocxWriter()
        For Each pageIndex In pages
            For Each p In BuildWordParagraphs(renderer.GetPageCharacters(pageIndex))
                ' Runs are the stretches of text with one bold flag.
                Dim text = p.Text.ToString()
                Dim start = 0
                For i = 1 To text.Length
                    If i = text.Length OrElse p.Bold(i) <> p.Bold(start) Then
                        p.Runs.Add(New KeyValuePair(Of String, Boolean)(text.Substring(start, i - start), p.Bold(start)))
                        start = i
                    End If
                Next
                p.FontSize = If(p.IsHeading, 16.0F, 11.0F)
                docx.AddParagraph(p.Runs, p.FontSize)
            Next
            docx.EndPage(renderer.GetPageSize(pageIndex), 72.0F)
        Next
        docx.Save(outputPath)
    End Sub

    ''' <summary>One Word page per PDF page, of the same size. keepLayout: the page graphics
    ''' without text behind editable text frames at their places; otherwise a picture of the
    ''' whole page.</summary>
    Private Sub WriteLayoutDocx(outputPath As String, renderer As PdfiumRenderer, pages As List(Of Integer), keepLayout As Boolean)
        Dim docx As New OfficeExport.DocxWriter()
        For Each pageIndex In pages
            Dim size = renderer.GetPageSize(pageIndex)
            docx.AddPicture(RenderPagePng(renderer, pageIndex, 150, 2200, keepLayout), size)
            If keepLayout Then
                For Each frame In BuildLayoutFrames(renderer.GetPageCharacters(pageIndex), size.Width)
                    docx.AddFrame(frame)
                Next
            End If
            docx.EndPage(size, 0.0F)
        Next
        docx.Save(outputPath)
    End Sub

    ''' <summary>Turns a finished segment into a frame: the text with its box, typical size,
    ''' colour and font, bold or italic when most characters are. The frame is made wider
    ''' (up to the page edge) because Word's font may run wider than the PDF's.</summary>
    Private Sub AddLayoutFrame(frames As List(Of OfficeExport.LayoutTextFrame), segment As LayoutSegment, pageWidth As Single)
        If segment Is Nothing OrElse segment.Box.IsEmpty Then Return
        Dim text = segment.Text.ToString().Trim()
        If text.Length = 0 Then Return
        Dim size = If(segment.Sizes.Count = 0, Math.Max(1.0F, segment.Box.Height), MedianSize(segment.Sizes))
        Dim box = segment.Box
        Dim width = Math.Max(box.Width, Math.Min(box.Width * 1.2F + size, pageWidth - box.Left))
        frames.Add(New OfficeExport.LayoutTextFrame() With {
            .Text = text,
            .Bounds = New RectangleF(box.Left, box.Top, width, box.Height),
            .FontSize = size,
            .FontName = segment.Fonts.GroupBy(Function(f) f).OrderByDescending(Function(g) g.Count()).Select(Function(g) g.Key).DefaultIfEmpty("Arial").First(),
            .Color = segment.Colors.GroupBy(Function(c) c.ToArgb()).OrderByDescending(Function(g) g.Count()).Select(Function(g) g.First()).DefaultIfEmpty(Color.Black).First(),
            .Bold = segment.BoldCount * 2 > segment.CharCount,
            .Italic = segment.ItalicCount * 2 > segment.CharCount
        })
    End Sub

#End Region

#Region "Export quantities"

    ''' <summary>Tools > Measure > Export Quantities: every measure and count per page with its
    ''' value and unit, then the totals of the lengths, areas and counts, as a CSV for Excel.</summary>
    Private Sub ExportQuantities()
        If Not IsDocumentOpen() OrElse Not EnsureCanEdit("Exporting") Then Return
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        Dim title = Localization.Pick("Export Quantities", "Hoeveelheden exporteren")
        Dim rows = CreateQuantityRows()
        If rows.Count = 0 Then
            MessageBox.Show(Me, Localization.Pick("This document has no measurements or counts.", "Dit document heeft geen metingen of tellingen."),
                            title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg As New SaveFileDialog()
            dlg.Title = title
            dlg.Filter = Localization.Pick("CSV for Excel (*.csv)|*.csv", "CSV voor Excel (*.csv)|*.csv")
            dlg.DefaultExt = "csv"
            dlg.FileName = Path.GetFileNameWithoutExtension(currentFilePath) & "_" & Localization.Pick("quantities", "hoeveelheden") & ".csv"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                WriteQuantitiesCsv(rows, dlg.FileName)
            Catch ex As Exception
                ErrorLog.Write(ex, title)
                MessageBox.Show(Me, Localization.Tr("The export failed:") & Environment.NewLine & Environment.NewLine & ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Function CreateQuantityRows() As List(Of QuantityRow)
        Dim rows As New List(Of QuantityRow)()
        For Each page In editorManager.Document.Pages
            For Each m In page.Objects.OfType(Of MeasureObject)()
                ' As in the export: a count needs one point, any other measure two.
                If m.Points.Count < If(m.IsCount, 1, 2) Then Continue For
                Dim kindName As String
                Dim unitName = If(m.Unit, "")
                Select Case m.Kind
                    Case MeasureObject.KindArea
                        kindName = Localization.Pick("Area", "Oppervlakte")
                        If unitName <> "" Then unitName &= "²"
                    Case MeasureObject.KindRadius : kindName = Localization.Pick("Radius", "Straal")
                    Case MeasureObject.KindDiameter : kindName = Localization.Pick("Diameter", "Diameter")
                    Case MeasureObject.KindAngle
                        kindName = Localization.Pick("Angle", "Hoek")
                        unitName = "°"
                    Case MeasureObject.KindCount
                        kindName = Localization.Pick("Count", "Telling")
                        unitName = Localization.Pick("pcs", "st.")
                    Case Else : kindName = Localization.Pick("Length", "Lengte")
                End Select
                rows.Add(New QuantityRow() With {
                    .PageNumber = m.PageIndex + 1,
                    .KindName = kindName,
                    .Description = If(m.Description, "").Trim(),
                    .Value = m.MeasuredValue(),
                    .UnitName = unitName,
                    .Decimals = If(m.IsCount, 0, Math.Max(0, Math.Min(4, m.Decimals))),
                    .LabelText = m.DisplayText(),
                    .Summable = Not (m.IsAngle OrElse m.IsCircle)
                })
            Next
        Next
        Return rows
    End Function

    ''' <summary>Written as TextCompareForm.ExportList writes its CSV: the culture's list
    ''' separator, every field quoted, UTF-8 with a byte-order mark. Values are numbers in the
    ''' current culture so Excel can add them up.</summary>
    Private Shared Sub WriteQuantitiesCsv(rows As List(Of QuantityRow), path As String)
        Dim separator As String = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
        If String.IsNullOrEmpty(separator) Then separator = ";"
        Dim quote As Func(Of String, String) = Function(v As String) """" & (If(v, "")).Replace("""", """""") & """"
        Dim number As Func(Of Double, Integer, String) = Function(v, d) v.ToString("F" & d.ToString(Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.CurrentCulture)
        Dim csv As New StringBuilder()
        csv.AppendLine(String.Join(separator, {quote(Localization.Pick("Page", "Pagina")), quote(Localization.Pick("Kind", "Soort")), quote(Localization.Pick("Description", "Omschrijving")),
                                               quote(Localization.Pick("Value", "Waarde")), quote(Localization.Pick("Unit", "Eenheid")), quote(Localization.Pick("Label", "Label"))}))
        For Each row In rows
            csv.AppendLine(String.Join(separator, {quote(row.PageNumber.ToString()), quote(row.KindName), quote(row.Description), quote(number(row.Value, row.Decimals)), quote(row.UnitName), quote(row.LabelText)}))
        Next
        ' Totals per kind, description and unit over all pages.
        Dim totals = rows.Where(Function(r) r.Summable).GroupBy(Function(r) r.KindName & vbNullChar & r.Description & vbNullChar & r.UnitName).ToList()
        If totals.Count > 0 Then csv.AppendLine()
        For Each total In totals
            Dim first = total.First()
            csv.AppendLine(String.Join(separator, {quote(Localization.Pick("Total", "Totaal")), quote(first.KindName), quote(first.Description), quote(number(total.Sum(Function(r) r.Value), total.Max(Function(r) r.Decimals))), quote(first.UnitName), quote("")}))
        Next
        File.WriteAllText(path, csv.ToString(), New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True))
    End Sub

#End Region

#Region "Print"

    ''' <summary>The zero-based pages the print options choose: all pages, the current page
    ''' (currentPageNumber counts from 1) or the typed pages. A wrong page text throws with a
    ''' message for the user.</summary>
    Private Function GetSelectedPrintPages(options As PrintOptionsForm, pageCount As Integer, currentPageNumber As Integer) As List(Of Integer)
        If options.PrintAllPages Then Return Enumerable.Range(0, pageCount).ToList()
        If options.PrintCustomPages Then Return ParsePageSelection(options.PageSelectionText, pageCount).Select(Function(n) n - 1).ToList()
        Return New List(Of Integer) From {currentPageNumber - 1}
    End Function

    ''' <summary>Print Preview in the print options: the chosen pages as they will print.</summary>
    Private Sub PrintPdfPreviewForOptions(options As PrintOptionsForm, renderer As PdfiumRenderer, pagePrinter As PrintPageEventHandler)
        Try
            printJobPages = GetSelectedPrintPages(options, options.PageCount, options.CurrentPage)
        Catch ex As Exception
            MessageBox.Show(options, ex.Message, Localization.Tr("Invalid page selection"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If printJobPages.Count = 0 Then Return
        printJobRenderer = renderer
        Using document As New PrintDocument(), preview As New PrintPreviewDialog()
            document.DocumentName = Path.GetFileName(currentFilePath)
            AddHandler document.BeginPrint, AddressOf PrintRenderedPdfBeginPrint
            AddHandler document.QueryPageSettings, AddressOf PrintRenderedPdfQueryPageSettings
            AddHandler document.PrintPage, pagePrinter
            preview.Document = document
            preview.Text = Localization.Tr("Print Preview")
            preview.ShowDialog(options)
        End Using
    End Sub

    Private Sub PrintRenderedPdfBeginPrint(sender As Object, e As PrintEventArgs)
        printJobPosition = 0
    End Sub

    ''' <summary>Each sheet takes the orientation of its page, with small margins.</summary>
    Private Sub PrintRenderedPdfQueryPageSettings(sender As Object, e As QueryPageSettingsEventArgs)
        If printJobPosition >= printJobPages.Count Then Return
        Dim size = printJobRenderer.GetPageSize(printJobPages(printJobPosition))
        e.PageSettings.Landscape = size.Width > size.Height
        e.PageSettings.Margins = New Margins(25, 25, 25, 25)
    End Sub

    Private Sub PrintRenderedPdfPage(sender As Object, e As PrintPageEventArgs)
        PrintRenderedPdfPageAt(e, 300)
    End Sub

    Private Sub PrintRenderedPdfPreviewPage(sender As Object, e As PrintPageEventArgs)
        PrintRenderedPdfPageAt(e, 150)
    End Sub

    ''' <summary>Draws the next page of the job fitted into the margins (its shape kept, centred),
    ''' rendered at dpi for the size it gets on paper.</summary>
    Private Sub PrintRenderedPdfPageAt(e As PrintPageEventArgs, dpi As Single)
        Dim pageIndex = printJobPages(printJobPosition)
        Dim size = printJobRenderer.GetPageSize(pageIndex)
        Dim area As RectangleF = e.MarginBounds
        ' Graphics units are hundredths of an inch, the page size is in points.
        Dim scale = Math.Min(area.Width / size.Width, area.Height / size.Height)
        Dim w = size.Width * scale
        Dim h = size.Height * scale
        Using bmp = printJobRenderer.RenderPage(pageIndex, w / 100.0F * dpi / size.Width)
            If bmp Is Nothing Then Throw New InvalidOperationException(Localization.Tr("Page ") & (pageIndex + 1).ToString() & Localization.Tr(" could not be rendered."))
            e.Graphics.DrawImage(bmp, New RectangleF(area.Left + (area.Width - w) / 2, area.Top + (area.Height - h) / 2, w, h))
        End Using
        printJobPosition += 1
        e.HasMorePages = printJobPosition < printJobPages.Count
    End Sub

#End Region

#Region "Reduce File Size"

    ''' <summary>
    ''' Stores one image stream again as a JPEG of the given quality, at most maxPixels on its
    ''' long side. Images with a mask, a decode array, a palette, CMYK or other than 8 bits per
    ''' sample are left alone, as are JPEGs already within maxPixels and images that would not get
    ''' smaller. Returns True when the image was replaced.
    ''' </summary>
    Private Shared Function ShrinkImage(ByVal stream As PrStream, ByVal maxPixels As Integer, ByVal quality As Long) As Boolean
        If stream.Get(PdfName.IMAGEMASK) IsNot Nothing OrElse stream.Get(PdfName.MASK) IsNot Nothing OrElse stream.Get(PdfName.DECODE) IsNot Nothing Then Return False
        Dim components = ImageComponents(stream)
        If components <> 1 AndAlso components <> 3 Then Return False
        Dim width = stream.GetAsNumber(PdfName.WIDTH).IntValue
        Dim height = stream.GetAsNumber(PdfName.HEIGHT).IntValue
        If width <= 0 OrElse height <= 0 Then Return False
        Dim filter = PdfReader.GetPdfObject(stream.Get(PdfName.FILTER))
        Dim filterArray = TryCast(filter, PdfArray)
        If filterArray IsNot Nothing AndAlso filterArray.Size = 1 Then filter = filterArray(0)
        Dim isJpeg = filter IsNot Nothing AndAlso filter.Equals(PdfName.DCTDECODE)
        Dim scale = Math.Min(1.0, maxPixels / CDbl(Math.Max(width, height)))
        If isJpeg AndAlso scale >= 1.0 Then Return False
        Dim raw = PdfReader.GetStreamBytesRaw(stream)

        Dim source As Bitmap
        If isJpeg Then
            source = New Bitmap(New MemoryStream(raw))
        Else
            Dim bits = stream.GetAsNumber(PdfName.BITSPERCOMPONENT)
            If bits Is Nothing OrElse bits.IntValue <> 8 Then Return False
            Dim samples = PdfReader.GetStreamBytes(stream)
            If samples Is Nothing OrElse samples.Length < width * height * components Then Return False
            source = New Bitmap(width, height, PixelFormat.Format24bppRgb)
            Dim data = source.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Dim line(data.Stride - 1) As Byte
            For y = 0 To height - 1
                For x = 0 To width - 1
                    Dim i = (y * width + x) * components
                    ' Bitmap rows are blue, green, red.
                    line(x * 3) = samples(i + components - 1)
                    line(x * 3 + 1) = samples(i + If(components = 3, 1, 0))
                    line(x * 3 + 2) = samples(i)
                Next
                Runtime.InteropServices.Marshal.Copy(line, 0, data.Scan0 + y * data.Stride, data.Stride)
            Next
            source.UnlockBits(data)
        End If

        Dim jpeg As Byte()
        Dim newWidth = Math.Max(1, CInt(width * scale))
        Dim newHeight = Math.Max(1, CInt(height * scale))
        Using source
            Using smaller As New Bitmap(newWidth, newHeight, PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(smaller)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.DrawImage(source, 0, 0, newWidth, newHeight)
                End Using
                Using ms As New MemoryStream()
                    PdfBuilder.SaveJpeg(smaller, ms, quality)
                    jpeg = ms.ToArray()
                End Using
            End Using
        End Using
        If jpeg.Length >= raw.Length Then Return False

        stream.SetData(jpeg, False)
        stream.Put(PdfName.FILTER, PdfName.DCTDECODE)
        stream.Remove(PdfName.DECODEPARMS)
        stream.Put(PdfName.WIDTH, New PdfNumber(newWidth))
        stream.Put(PdfName.HEIGHT, New PdfNumber(newHeight))
        stream.Put(PdfName.BITSPERCOMPONENT, New PdfNumber(8))
        stream.Put(PdfName.COLORSPACE, PdfName.DEVICERGB)
        Return True
    End Function

#End Region

End Class
