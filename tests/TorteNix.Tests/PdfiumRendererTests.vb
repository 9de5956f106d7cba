Imports iTextSharp.text.pdf
Imports PageSize = iTextSharp.text.PageSize
Imports PdfDocument = iTextSharp.text.Document
Imports TorteNix

Public Class PdfiumRendererTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a freshly named folder. xUnit builds a new instance per test, so the
    ''' constructor and Dispose wrap every test.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "pdfium_tests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Page 1: A4 portrait, "Hello" at baseline (100, 700) in 24 pt Helvetica, a black square
    ''' 300..400 x 200..300 and a line (50,50)-(250,50). Page 2: A4 turned a quarter (/Rotate 90).
    ''' Optionally encrypted with user password "user" and owner password "owner".
    ''' </summary>
    Private Function MakePdf(Optional encrypt As Boolean = False) As String
        Dim file = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".pdf")
        Using stream As New FileStream(file, FileMode.Create)
            Dim doc As New PdfDocument(PageSize.A4)
            Dim writer = PdfWriter.GetInstance(doc, stream)
            ' Encryption is set before the document is opened. The only permission granted to the
            ' user is printing.
            If encrypt Then writer.SetEncryption(System.Text.Encoding.ASCII.GetBytes("user"), System.Text.Encoding.ASCII.GetBytes("owner"), PdfWriter.AllowPrinting, PdfWriter.ENCRYPTION_AES_128)
            doc.Open()
            ' DirectContent draws on the current page; after NewPage below, the same object draws
            ' on page two.
            Dim cb = writer.DirectContent
            cb.BeginText()
            cb.SetFontAndSize(BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, False), 24)
            cb.SetTextMatrix(100, 700)
            cb.ShowText("Hello")
            cb.EndText()
            cb.Rectangle(300, 200, 100, 100)
            cb.Fill()
            cb.MoveTo(50, 50)
            cb.LineTo(250, 50)
            cb.Stroke()
            ' The new size applies to the page started by the next NewPage, not to page one.
            doc.SetPageSize(PageSize.A4.Rotate())
            doc.NewPage()
            cb.Rectangle(0, 0, 10, 10)
            cb.Fill()
            doc.Close()
        End Using
        Return file
    End Function

    <Fact>
    Public Sub OpensFromMemory_PageSizesWithRotation_AndText()
        Dim file = MakePdf()
        Using renderer As New PdfiumRenderer()
            Assert.True(renderer.Open(file))
            ' The document was read into memory: overwriting the file does not disturb it.
            IO.File.WriteAllText(file, "overwritten")
            Assert.Equal(2, renderer.PageCount)
            ' Page one is A4 in whole points. Page two's quarter turn swaps the width and height
            ' the renderer reports.
            Assert.Equal(New SizeF(595, 842), renderer.GetPageSize(0))
            Assert.Equal(New SizeF(842, 595), renderer.GetPageSize(1))

            ' Characters come back one per glyph in reading order, so joining their text gives
            ' back the word.
            Dim chars = renderer.GetPageCharacters(0)
            Assert.Equal("Hello", String.Concat(chars.Select(Function(c) c.Text)))
            Dim h = chars(0).Box
            ' Editor space: top-left origin, so the baseline at PDF y 700 lies at 842 - 700 = 142.
            Assert.InRange(h.Left, 99.0F, 101.0F)
            ' The glyph's top lies above the baseline at 142 by at most 27 points, and its bottom
            ' lies at or below it by at most 8.
            Assert.InRange(h.Top, 115.0F, 142.0F)
            Assert.InRange(h.Bottom, 142.0F, 150.0F)
            Assert.InRange(chars(0).BaselineY, 141.5F, 142.5F)
            Assert.Equal(24.0F, chars(0).FontSize, 1)
            Assert.Equal("Helvetica", chars(0).FontName)
            ' The fifth character starts to the right of where the first one ends.
            Assert.True(chars(4).Box.Left > chars(0).Box.Right)

            ' On the rotated page the PDF lower-left corner shows top-left; x grows downwards.
            Assert.Equal(New RectangleF(0, 0, 10, 10), renderer.PageRectToVisual(1, 0, 0, 10, 10))
            ' PDF y 100 to 120 becomes visual x 100 with width 20, and PDF x 0 to 10 becomes
            ' visual y 0 to 10.
            Assert.Equal(New RectangleF(100, 0, 20, 10), renderer.PageRectToVisual(1, 0, 100, 10, 120))

            ' Opening the overwritten file (no PDF now) fails with a format error and leaves nothing open.
            Assert.False(renderer.Open(file))
            Assert.Equal(3L, renderer.LastErrorCode)
            Assert.False(renderer.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub RendersWhitePageWithContent_TileMatchesPage_AndLineSegments()
        Using renderer As New PdfiumRenderer()
            Assert.True(renderer.Open(MakePdf()))
            Using page = renderer.RenderPage(0, 2.0F), tile = renderer.RenderPageRegion(0, 2.0F, New Rectangle(512, 1024, 512, 512))
                ' At zoom 2 the 595 by 842 page renders as 1190 by 1684 pixels.
                Assert.Equal(New Size(1190, 1684), page.Size)
                ' The square 300..400 x 200..300 in PDF is 600..800 x 1084..1284 in pixels at zoom 2.
                Assert.Equal(Color.Black.ToArgb(), page.GetPixel(700, 1184).ToArgb())
                ' x 100 lies left of the square on the same row, so that pixel stays white.
                Assert.Equal(Color.White.ToArgb(), page.GetPixel(100, 1184).ToArgb())
                ' "Hello" leaves dark pixels between baseline 284 and cap height.
                Dim dark = Enumerable.Range(200, 150).Count(Function(x) page.GetPixel(x, 270).GetBrightness() < 0.5F)
                Assert.True(dark > 10)
                ' The tile is clipped to the page edge (1190 wide) and shows the same pixels.
                Assert.Equal(New Size(512, 512), tile.Size)
                For Each p In {New Point(100, 100), New Point(300, 200), New Point(10, 10)}
                    Assert.Equal(page.GetPixel(512 + p.X, 1024 + p.Y).ToArgb(), tile.GetPixel(p.X, p.Y).ToArgb())
                Next
            End Using
            Using edge = renderer.RenderPageRegion(0, 2.0F, New Rectangle(1024, 0, 512, 512))
                ' From x 1024 only 1190 - 1024 = 166 pixels remain before the page edge, while the
                ' height of 512 fits.
                Assert.Equal(New Size(166, 512), edge.Size)
            End Using

            Dim segments = renderer.GetPageLineSegments(0, 1000, Nothing)
            ' A segment is four numbers for two end points. The stroked line (50,50)-(250,50)
            ' shows up with y flipped to 842 - 50 = 792.
            Assert.Contains(segments, Function(s) s.Length = 4 AndAlso Math.Abs(s(0) - 50) < 0.01 AndAlso Math.Abs(s(1) - 792) < 0.01 AndAlso Math.Abs(s(2) - 250) < 0.01 AndAlso Math.Abs(s(3) - 792) < 0.01)
        End Using
    End Sub

    <Fact>
    Public Sub ProbeSecurity_AndDecryptedCopy()
        Dim file = MakePdf(encrypt:=True)
        Dim permissions, userPermissions, errorCode As Long
        Dim revision As Integer

        ' Probing with no password and with a wrong one fails the same way, with code 4.
        Assert.False(PdfiumRenderer.ProbeSecurity(file, Nothing, permissions, userPermissions, revision, errorCode))
        Assert.Equal(4L, errorCode)
        Assert.False(PdfiumRenderer.ProbeSecurity(file, "wrong", permissions, userPermissions, revision, errorCode))
        Assert.Equal(4L, errorCode)

        Assert.True(PdfiumRenderer.ProbeSecurity(file, "user", permissions, userPermissions, revision, errorCode))
        ' The user password does not yield every bit of the 32-bit permission value.
        Assert.NotEqual(4294967295L, permissions)
        ' The user permissions keep the printing bit set at creation and lack the modify-contents
        ' bit.
        Assert.True((userPermissions And PdfWriter.AllowPrinting) <> 0)
        Assert.Equal(0L, userPermissions And PdfWriter.AllowModifyContents)
        Assert.True(revision >= 3)

        Assert.True(PdfiumRenderer.ProbeSecurity(file, "owner", permissions, userPermissions, revision, errorCode))
        ' The owner password yields all 32 permission bits set.
        Assert.Equal(4294967295L, permissions)

        Dim copy = Path.Combine(folder, "decrypted.pdf")
        Assert.False(PdfiumRenderer.SaveDecryptedCopy(file, "wrong", copy, errorCode))
        Assert.Equal(4L, errorCode)
        Assert.True(PdfiumRenderer.SaveDecryptedCopy(file, "user", copy, errorCode))
        ' The copy opens without a password, and its revision of -1 goes with it no longer being
        ' encrypted.
        Assert.True(PdfiumRenderer.ProbeSecurity(copy, Nothing, permissions, userPermissions, revision, errorCode))
        Assert.Equal(-1, revision)
        Using renderer As New PdfiumRenderer()
            Assert.True(renderer.Open(copy))
            ' The text is still readable from the decrypted copy.
            Assert.Equal("Hello", String.Concat(renderer.GetPageCharacters(0).Select(Function(c) c.Text)))
        End Using
    End Sub
End Class
