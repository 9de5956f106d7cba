Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports System.Xml.Linq
Imports TorteNix.OfficeExport

Public Class OfficeExportTests

    ''' <summary>
    ''' Only the size of the blank PNG matters here, not its content.
    ''' </summary>
    Private Shared Function Png(width As Integer, height As Integer) As Byte()
        Using bmp As New Bitmap(width, height), ms As New MemoryStream()
            bmp.Save(ms, ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub PptxHasOneSlidePerPageInAValidPackage()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pptx")
        Try
            Using pptx As New PptxWriter()
                ' The page size is in points, 842 x 595 (A4 landscape). One landscape and one
                ' portrait image both go in as slides.
                pptx.PageSize = New SizeF(842, 595)
                pptx.AddSlide(Png(84, 59))
                pptx.AddSlide(Png(59, 84))
                pptx.Save(path)
            End Using

            Using zip = ZipFile.OpenRead(path)
                ' Every XML part parses, and every relationship points at a part in the package.
                For Each entry In zip.Entries.Where(Function(en) en.Name.EndsWith(".xml") OrElse en.Name.EndsWith(".rels"))
                    Using s = entry.Open()
                        Dim doc = XDocument.Load(s)
                        If entry.Name.EndsWith(".rels") Then
                            ' Gives the folder of the part that the .rels file describes, against
                            ' which relative targets resolve. "ppt/_rels/presentation.xml.rels"
                            ' gives "ppt/", and "_rels/.rels" gives "".
                            Dim folder = entry.FullName.Replace("_rels/", "").Replace(entry.Name, "")
                            For Each rel In doc.Root.Elements()
                                ' Resolving against an http base lets Uri collapse "../" segments.
                                ' From "ppt/slides/", the target
                                ' "../slideLayouts/slideLayout1.xml" becomes
                                ' "ppt/slideLayouts/slideLayout1.xml".
                                Dim target = New Uri(New Uri("http://x/" & folder), rel.Attribute("Target").Value).AbsolutePath.TrimStart("/"c)
                                Assert.NotNull(zip.GetEntry(target))
                            Next
                        End If
                    End Using
                Next
                ' Slide relationship files start with "ppt/slides/_rels", so this prefix counts
                ' only the slide parts.
                Assert.Equal(2, zip.Entries.Where(Function(en) en.FullName.StartsWith("ppt/slides/slide")).Count())
                Dim presentation = XDocument.Load(zip.GetEntry("ppt/presentation.xml").Open())
                Dim p As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
                Assert.Equal(2, presentation.Descendants(p + "sldId").Count())
                ' sldSz is in EMU at 12700 per point, so a width of 842 pt gives 842 x 12700 =
                ' 10693400.
                Assert.Equal("10693400", presentation.Descendants(p + "sldSz").Single().Attribute("cx").Value)
            End Using
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
