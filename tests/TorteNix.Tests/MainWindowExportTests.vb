Imports System.IO.Compression
Imports System.Reflection
Imports System.Drawing.Printing
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>File and page jobs of the main window, through Form1's own members on a
''' PDF the test makes: three pages (A4 portrait with text, A4 landscape, 300 x 500 pt).</summary>
Public Class MainWindowExportTests
    Implements IDisposable

    ''' <summary>
    ''' The folder name holds a GUID in "N" form (32 hex digits, no hyphens), so each test instance
    ''' writes to its own folder. Dispose removes it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "tortenix_export_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sourcePath As String
    Private ReadOnly form As Form1

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh source PDF and window.
    ''' SetPageSize applies to the page that NewPage starts. This gives page 1 as A4 portrait, page
    ''' 2 as A4 landscape and page 3 as 300 x 500 pt.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        sourcePath = Path.Combine(folder, "source.pdf")
        Using fs As New FileStream(sourcePath, FileMode.Create)
            Dim doc As New Document(PageSize.A4)
            PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New Paragraph("Hello export"))
            doc.SetPageSize(PageSize.A4.Rotate())
            doc.NewPage()
            doc.Add(New Paragraph("Second page"))
            doc.SetPageSize(New iTextSharp.text.Rectangle(300, 500))
            doc.NewPage()
            doc.Add(New Paragraph("Third page"))
            doc.Close()
        End Using
        ' Form1_Load runs first, with the form as sender, and then the PDF is opened. The tests
        ' read editorManager and the other fields only after both steps.
        form = New Form1()
        Run(form, "Form1_Load", form, EventArgs.Empty)
        Run(form, "OpenPdfFileCore", sourcePath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' A failed delete, such as a file that is still open, is ignored, so cleanup never fails a
        ' test.
        Try
            Directory.Delete(folder, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' GetValue returns Object, so .Document is bound late at run time. The returned list is the
    ''' page's own, so Add puts the object straight onto that zero-based page.
    ''' </summary>
    Private Function PageObjects(pageIndex As Integer) As List(Of EditorObject)
        Return GetValue(form, "editorManager").Document.Pages(pageIndex).Objects
    End Function

    ''' <summary>
    ''' Asserting the open here makes a load failure show at its cause rather than at a later
    ''' render.
    ''' </summary>
    Private Shared Function OpenRenderer(path As String) As PdfiumRenderer
        Dim renderer As New PdfiumRenderer()
        Assert.True(renderer.Open(path))
        Return renderer
    End Function

    <Fact>
    Public Sub ExportDrawsTheEditorObjectsIntoThePdf()
        Dim rect As New RectangleObject() With {.Id = Guid.NewGuid(), .PageIndex = 0, .X = 100, .Y = 100, .Width = 200, .Height = 150,
                                                .LineColor = Color.Red, .LineWidth = 3, .FillEnabled = True, .FillColor = Color.Blue, .FillOpacity = 100}
        PageObjects(0).Add(rect)
        Dim output = Path.Combine(folder, "export.pdf")
        Run(form, "WriteExportPdf", output)

        Dim reader As New PdfReader(output)
        ' PdfReader numbers pages from 1, so page 1 is editor page 0. The export must carry an
        ' annotation whose /NM is the object's Id in "D" form.
        Dim annots = reader.GetPageN(1).GetAsArray(PdfName.Annots)
        Assert.Contains(Enumerable.Range(0, annots.Size).Select(Function(i) annots.GetAsDict(i).GetAsString(PdfName.Nm)?.ToUnicodeString()), Function(nm) nm = rect.Id.ToString("D"))
        reader.Close()
        ' Page 0 is rendered at half scale from both files. Every 4th pixel in each direction is
        ' compared over the first bitmap's size, and any difference shows that the rectangle was
        ' drawn into the page.
        Using before = OpenRenderer(sourcePath), after = OpenRenderer(output),
              a = before.RenderPage(0, 0.5F), b = after.RenderPage(0, 0.5F)
            Assert.True(Enumerable.Range(0, a.Width \ 4).Any(Function(x) Enumerable.Range(0, a.Height \ 4).Any(Function(y) a.GetPixel(x * 4, y * 4) <> b.GetPixel(x * 4, y * 4))))
        End Using
    End Sub

    <Fact>
    Public Sub ExportPagesWritesOnlyTheChosenPages()
        Dim output = Path.Combine(folder, "pages.pdf")
        ' Index 2 is the third page, the only one 300 pt wide, so the width identifies which page
        ' was written.
        Run(form, "WriteExportPages", New List(Of Integer) From {2}, output)
        Dim reader As New PdfReader(output)
        Assert.Equal(1, reader.NumberOfPages)
        Assert.Equal(300.0F, reader.GetPageSize(1).Width)
        reader.Close()
    End Sub

    <Fact>
    Public Sub PageImagesHaveThePageAspectRatio()
        Using renderer = OpenRenderer(sourcePath)
            ' Indices 1 and 2 give the one-based names page_2 and page_3 after the prefix "img".
            ' files(1) is the 300 x 500 pt page, so width over height should be 0.6 to two decimal
            ' places.
            Dim files As List(Of String) = Run(form, "WritePageImages", renderer, New List(Of Integer) From {1, 2}, 72, "jpg", Path.Combine(folder, "img"))
            Assert.Equal({"img_page_2.jpg", "img_page_3.jpg"}, files.Select(Function(f) Path.GetFileName(f)).ToArray())
            Using img = System.Drawing.Image.FromFile(files(1))
                Assert.Equal(300.0 / 500.0, img.Width / CDbl(img.Height), 2)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WordExportsCarryThePageText()
        Dim flowing = Path.Combine(folder, "flowing.docx")
        Dim layout = Path.Combine(folder, "layout.docx")
        Using renderer = OpenRenderer(sourcePath)
            ' The flowing export gets pages 0 and 1 and the layout export only page 0. Both must
            ' hold page 0's text in word/document.xml, the main part of a .docx package.
            Run(form, "WriteFlowingDocx", flowing, renderer, New List(Of Integer) From {0, 1})
            Run(form, "WriteLayoutDocx", layout, renderer, New List(Of Integer) From {0}, True)
        End Using
        For Each docx In {flowing, layout}
            Using zip = ZipFile.OpenRead(docx), reader As New StreamReader(zip.GetEntry("word/document.xml").Open())
                Assert.Contains("Hello export", reader.ReadToEnd())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub QuantitiesCsvListsAMeasureWithItsValue()
        ' A measure on page index 1 from (0,0) to (72,0) is 72 pt, which is one inch, or 25.4 mm.
        Dim measure As New MeasureObject() With {.Id = Guid.NewGuid(), .PageIndex = 1, .Description = "Wall"}
        measure.Points.AddRange({New PointF(0, 0), New PointF(72, 0)})
        PageObjects(1).Add(measure)
        Dim csvPath = Path.Combine(folder, "q.csv")
        Run(form, "WriteQuantitiesCsv", Run(form, "CreateQuantityRows"), csvPath)
        Dim lines = File.ReadAllLines(csvPath)
        ' The row must start with the one-based page "2" and hold the description, 25.4 formatted
        ' F2 in the current culture (e.g. 25.40 or 25,40), and the unit. Every field is in double
        ' quotes.
        Assert.Contains(lines, Function(l) l.StartsWith("""2""") AndAlso l.Contains("""Wall""") AndAlso l.Contains("""" & 25.4.ToString("F2") & """") AndAlso l.Contains("""mm"""))
    End Sub

    <Fact>
    Public Sub HeaderFooterReplacesPageNumberCountAndFileName()
        Dim output = Path.Combine(folder, "hf.pdf")
        Dim reader As New PdfReader(sourcePath)
        Using fs As New FileStream(output, FileMode.Create)
            Dim stamper As New PdfStamper(reader, fs)
            ' <<p>>, <<n>> and <<f>> must become the page number, the page count and the name
            ' passed in, here "plan.pdf" rather than the source file name. Page 2 of 3 must then
            ' hold the literal string "(Page 2 of 3 plan.pdf)" in its raw content.
            Run(form, "WriteHeaderFooter", reader, stamper, New HeaderFooterSettings() With {.FooterCenter = "Page <<p>> of <<n>> <<f>>"}, "plan.pdf")
            stamper.Close()
        End Using
        Dim result As New PdfReader(output)
        Assert.Contains("(Page 2 of 3 plan.pdf)", System.Text.Encoding.ASCII.GetString(result.GetPageContent(2)))
        result.Close()
    End Sub

    <Fact>
    Public Sub RedactedPageKeepsNoFormFieldValue()
        ' Builds a one-page PDF whose text field "name" holds SECRETVALUE. MakePdf returns a file
        ' path, which is deleted once the stamper has written.
        Dim filled = ViewPageHelpTests.MakePdf(Sub(writer) writer.AddAnnotation(New TextField(writer, New iTextSharp.text.Rectangle(100, 700, 300, 730), "name") With {.Text = "SECRETVALUE"}.GetTextField()))
        Dim output = Path.Combine(folder, "redacted.pdf")
        ' A blank 10 x 10 PNG becomes the image for page 0, at 595 x 842 pt.
        Dim png As New MemoryStream()
        Using bmp As New Bitmap(10, 10)
            bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim reader As New PdfReader(filled)
        Using fs As New FileStream(output, FileMode.Create)
            Dim stamper As New PdfStamper(reader, fs)
            ' The target is Nothing, so ReplacePagesWithImages is invoked as a Shared method.
            Run(Nothing, "ReplacePagesWithImages", reader, stamper, New Dictionary(Of Integer, Byte()) From {{0, png.ToArray()}}, New Dictionary(Of Integer, SizeF) From {{0, New SizeF(595, 842)}}, Nothing)
            stamper.Close()
        End Using
        File.Delete(filled)
        ' Neither a field's /V nor an appearance stream may keep the value.
        Dim result As New PdfReader(output)
        ' Object 0 heads the free list in a PDF cross-reference table, so numbering starts at 1.
        ' Decoded streams are searched as well as the raw file, because compressed streams would
        ' hide the value from a raw search.
        Dim streams = Enumerable.Range(1, result.XrefSize - 1).Select(Function(n) TryCast(result.GetPdfObject(n), PrStream)).Where(Function(s) s IsNot Nothing)
        Dim text = System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(output)) & String.Concat(streams.Select(Function(s) System.Text.Encoding.ASCII.GetString(PdfReader.GetStreamBytes(s))))
        result.Close()
        Assert.DoesNotContain("SECRETVALUE", text)
    End Sub

    <Fact>
    Public Sub PrintPreviewRendersEveryChosenPage()
        ' rbAllPages is read as a property and checked, so GetSelectedPrintPages picks all three
        ' pages.
        Using options As New PrintOptionsForm(3, 1), renderer = OpenRenderer(sourcePath)
            GetType(PrintOptionsForm).GetProperty("rbAllPages", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(options).Checked = True
            GetType(Form1).GetField("printJobPages", Flags).SetValue(form, Run(form, "GetSelectedPrintPages", options, 3, 1))
            GetType(Form1).GetField("printJobRenderer", Flags).SetValue(form, renderer)
            ' BeginPrint runs once, after the job's pages and renderer are set and before the
            ' first page.
            Run(form, "PrintRenderedPdfBeginPrint", Nothing, New PrintEventArgs())
            Dim printed = 0
            Dim more = True
            ' Each pass draws on a fresh gray 850 x 1100 sheet with 25-pixel margins. A white
            ' centre pixel therefore shows that paper was drawn, and the loop runs until
            ' HasMorePages is False.
            While more
                Using sheet As New Bitmap(850, 1100), g = Graphics.FromImage(sheet)
                    g.Clear(Color.Gray)
                    Dim e As New PrintPageEventArgs(g, New System.Drawing.Rectangle(25, 25, 800, 1050), New System.Drawing.Rectangle(0, 0, 850, 1100), New PageSettings())
                    Run(form, "PrintRenderedPdfPreviewPage", Nothing, e)
                    ' The page is white paper drawn in the middle of the sheet.
                    Assert.Equal(Color.White.ToArgb(), sheet.GetPixel(425, 550).ToArgb())
                    printed += 1
                    more = e.HasMorePages
                End Using
            End While
            ' Three chosen pages must give exactly three sheets.
            Assert.Equal(3, printed)
        End Using
    End Sub

    <Fact>
    Public Sub ShrunkImageIsSmallerThanTheOriginal()
        Dim imagePdf = Path.Combine(folder, "image.pdf")
        ' A fixed seed gives the same random samples on every run: 1600 x 1200 x 3 = 5,760,000
        ' bytes that compress poorly, so the raw image stream starts large.
        Dim rnd As New Random(1)
        Dim samples(1600 * 1200 * 3 - 1) As Byte
        rnd.NextBytes(samples)
        Using fs As New FileStream(imagePdf, FileMode.Create)
            Dim doc As New Document(PageSize.A4)
            PdfWriter.GetInstance(doc, fs)
            doc.Open()
            Dim pdfImage = iTextSharp.text.Image.GetInstance(1600, 1200, 3, 8, samples)
            ' ScaleToFit changes only the size shown on the page; the stored image keeps its 1600
            ' x 1200 samples.
            pdfImage.ScaleToFit(400, 300)
            doc.Add(pdfImage)
            doc.Close()
        End Using
        Dim reader As New PdfReader(imagePdf)
        ' Takes the first stream whose /Subtype is /Image, the only image in this PDF.
        Dim stream = Enumerable.Range(1, reader.XrefSize - 1).Select(Function(n) TryCast(reader.GetPdfObject(n), PrStream)).
            First(Function(s) s IsNot Nothing AndAlso PdfName.Image.Equals(s.GetAsName(PdfName.Subtype)))
        Dim before = PdfReader.GetStreamBytesRaw(stream).Length
        ' After ShrinkImage with 800 and 60L, it must report True, the raw stream must be smaller
        ' and /Width must be 800, half of the original 1600.
        Assert.True(Run(form, "ShrinkImage", stream, 800, 60L))
        Assert.True(PdfReader.GetStreamBytesRaw(stream).Length < before)
        Assert.Equal(800, stream.GetAsNumber(PdfName.Width).IntValue)
        reader.Close()
    End Sub

End Class
