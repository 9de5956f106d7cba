Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Office Open XML files for File > Export to Word / PowerPoint, written by hand as zip packages
''' (no Office needed). Sizes come in PDF points and are written in the units each part asks for:
''' EMU (12700 per point) for drawings, twips (20 per point) and half-points for Word.
''' </summary>
Namespace OfficeExport

    ''' <summary>One stretch of text on a line, placed where it stood on the PDF page (points, top
    ''' left of the page as origin).</summary>
    Public Class LayoutTextFrame
        ''' <summary>
        ''' Set as a whole frame into a single Word run. It is escaped on output, and characters XML
        ''' does not allow are dropped.
        ''' </summary>
        Public Property Text As String = ""
        ''' <summary>
        ''' In points, with the page's top left as origin. Left and Top become the frame position
        ''' and Width and Height its size, all in twips.
        ''' </summary>
        Public Property Bounds As RectangleF
        ''' <summary>
        ''' In points. It is written in half-points, rounded, with a minimum of 2.
        ''' </summary>
        Public Property FontSize As Single = 11.0F
        ''' <summary>
        ''' An empty or Nothing name writes no font element, so Word falls back to its default font.
        ''' </summary>
        Public Property FontName As String = "Arial"
        ''' <summary>
        ''' Only R, G and B are written as a hex colour. Alpha is ignored.
        ''' </summary>
        Public Property Color As Color = Color.Black
        Public Property Bold As Boolean
        Public Property Italic As Boolean
    End Class

    ''' <summary>A .pptx with one picture slide per page. All slides take PageSize; a picture of
    ''' another shape is fitted into the slide and centred.</summary>
    Public Class PptxWriter
        Implements IDisposable

        ''' <summary>
        ''' PNG bytes in the order they were added. Position i-1 becomes slide i, image i.png and
        ''' relationship rId(i+2).
        ''' </summary>
        Private ReadOnly _slides As New List(Of Byte())()

        ''' <summary>
        ''' In points, and shared by every slide. It must be set before Save, which converts it to
        ''' EMU for the slide size and the picture fit.
        ''' </summary>
        Public Property PageSize As SizeF

        ''' <summary>
        ''' The bytes are not checked here. Save reads the width and height from bytes 16 to 23, so
        ''' each entry must be a complete PNG with its IHDR chunk in the usual place.
        ''' </summary>
        Public Sub AddSlide(png As Byte())
            _slides.Add(png)
        End Sub

        ''' <summary>
        ''' Writes the whole package in one pass. rId1 and rId2 of the presentation are held for the
        ''' master and the theme, so slide i gets rId(i+2). Content types and presentation
        ''' relationships are collected inside the slide loop and only written out after it.
        ''' </summary>
        Public Sub Save(path As String)
            Dim cx = Emu(PageSize.Width)
            Dim cy = Emu(PageSize.Height)
            Using zip As New OfficePackage(path)
                Dim partTypes As New StringBuilder()
                Dim presentationRels As New StringBuilder()
                Dim slideIds As New StringBuilder()
                partTypes.Append(PartType("/ppt/presentation.xml", "presentationml.presentation.main+xml"))
                partTypes.Append(PartType("/ppt/slideMasters/slideMaster1.xml", "presentationml.slideMaster+xml"))
                partTypes.Append(PartType("/ppt/slideLayouts/slideLayout1.xml", "presentationml.slideLayout+xml"))
                partTypes.Append(PartType("/ppt/theme/theme1.xml", "theme+xml"))
                presentationRels.Append(Relationship("rId1", "slideMaster", "slideMasters/slideMaster1.xml"))
                presentationRels.Append(Relationship("rId2", "theme", "theme/theme1.xml"))

                For i = 1 To _slides.Count
                    Dim png = _slides(i - 1)
                    ' Width and height of the picture from the PNG header (IHDR, big-endian).
                    Dim pw = (CLng(png(16)) << 24) Or (CLng(png(17)) << 16) Or (CLng(png(18)) << 8) Or png(19)
                    ' PNG starts with an 8-byte signature, then the IHDR length and type (4 bytes
                    ' each), so the width sits at bytes 16–19 and the height at 20–23.
                    Dim ph = (CLng(png(20)) << 24) Or (CLng(png(21)) << 16) Or (CLng(png(22)) << 8) Or png(23)
                    ' The smaller scale keeps the whole picture inside the slide. Example: a
                    ' 612×792 pt page gives cx 7772400 and cy 10058400; a 1000×1000 px picture
                    ' gives fit 7772.4, so w = h = 7772400. Max(1, …) keeps a zero dimension from
                    ' dividing by zero.
                    Dim fit = Math.Min(cx / Math.Max(1L, pw), cy / Math.Max(1L, ph))
                    Dim w = CLng(pw * fit)
                    Dim h = CLng(ph * fit)
                    zip.Add("ppt/media/image" & i & ".png", png)
                    ' The picture's r:embed="rId2" must match the image relationship written into
                    ' this slide's rels just below. Its id 2 follows the group's id 1 from
                    ' EmptyGroup.
                    zip.Add("ppt/slides/slide" & i & ".xml",
                        "<p:sld " & DrawingNamespaces & "><p:cSld><p:spTree>" & EmptyGroup &
                        "<p:pic><p:nvPicPr><p:cNvPr id=""2"" name=""Page " & i & """/><p:cNvPicPr><a:picLocks noChangeAspect=""1""/></p:cNvPicPr><p:nvPr/></p:nvPicPr>" &
                        "<p:blipFill><a:blip r:embed=""rId2""/><a:stretch><a:fillRect/></a:stretch></p:blipFill>" &
                        "<p:spPr><a:xfrm><a:off x=""" & (cx - w) \ 2 & """ y=""" & (cy - h) \ 2 & """/><a:ext cx=""" & w & """ cy=""" & h & """/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></p:spPr></p:pic>" &
                        "</p:spTree></p:cSld><p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr></p:sld>")
                    zip.Add("ppt/slides/_rels/slide" & i & ".xml.rels", Relationships(
                        Relationship("rId1", "slideLayout", "../slideLayouts/slideLayout1.xml") &
                        Relationship("rId2", "image", "../media/image" & i & ".png")))
                    partTypes.Append(PartType("/ppt/slides/slide" & i & ".xml", "presentationml.slide+xml"))
                    presentationRels.Append(Relationship("rId" & (i + 2), "slide", "slides/slide" & i & ".xml"))
                    ' Slide ids begin at 256 for the first slide, the lowest slide id
                    ' PresentationML allows, and then rise by one per slide.
                    slideIds.Append("<p:sldId id=""" & (255 + i) & """ r:id=""rId" & (i + 2) & """/>")
                Next

                zip.Add("[Content_Types].xml", ContentTypes(partTypes.ToString()))
                zip.Add("_rels/.rels", Relationships(Relationship("rId1", "officeDocument", "ppt/presentation.xml")))
                ' The master and its only layout take 2147483648 and 2147483649, apart from each
                ' other and from the slide ids. The notes size is fixed and does not follow
                ' PageSize.
                zip.Add("ppt/presentation.xml",
                    "<p:presentation " & DrawingNamespaces & "><p:sldMasterIdLst><p:sldMasterId id=""2147483648"" r:id=""rId1""/></p:sldMasterIdLst>" &
                    "<p:sldIdLst>" & slideIds.ToString() & "</p:sldIdLst><p:sldSz cx=""" & cx & """ cy=""" & cy & """/><p:notesSz cx=""6858000"" cy=""9144000""/></p:presentation>")
                zip.Add("ppt/_rels/presentation.xml.rels", Relationships(presentationRels.ToString()))
                ' The master's colour map ties the background and text roles to the
                ' dk1/lt1/dk2/lt2 entries that Theme writes.
                zip.Add("ppt/slideMasters/slideMaster1.xml",
                    "<p:sldMaster " & DrawingNamespaces & "><p:cSld><p:spTree>" & EmptyGroup & "</p:spTree></p:cSld>" &
                    "<p:clrMap bg1=""lt1"" tx1=""dk1"" bg2=""lt2"" tx2=""dk2"" accent1=""accent1"" accent2=""accent2"" accent3=""accent3"" accent4=""accent4"" accent5=""accent5"" accent6=""accent6"" hlink=""hlink"" folHlink=""folHlink""/>" &
                    "<p:sldLayoutIdLst><p:sldLayoutId id=""2147483649"" r:id=""rId1""/></p:sldLayoutIdLst></p:sldMaster>")
                zip.Add("ppt/slideMasters/_rels/slideMaster1.xml.rels", Relationships(
                    Relationship("rId1", "slideLayout", "../slideLayouts/slideLayout1.xml") &
                    Relationship("rId2", "theme", "../theme/theme1.xml")))
                zip.Add("ppt/slideLayouts/slideLayout1.xml",
                    "<p:sldLayout " & DrawingNamespaces & " type=""blank"" preserve=""1""><p:cSld name=""Blank""><p:spTree>" & EmptyGroup & "</p:spTree></p:cSld>" &
                    "<p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr></p:sldLayout>")
                zip.Add("ppt/slideLayouts/_rels/slideLayout1.xml.rels", Relationships(
                    Relationship("rId1", "slideMaster", "../slideMasters/slideMaster1.xml")))
                zip.Add("ppt/theme/theme1.xml", Theme())
            End Using
        End Sub

        ''' <summary>
        ''' Only empties the slide list. The zip file is opened and closed entirely within Save, so
        ''' no file stays open here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _slides.Clear()
        End Sub

        ''' <summary>
        ''' Declares the a, r and p prefixes that every slide, master, layout and presentation root
        ''' element uses.
        ''' </summary>
        Private Const DrawingNamespaces As String =
            "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
            "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" " &
            "xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main"""

        ''' <summary>
        ''' The group properties each shape tree has to begin with. They take shape id 1, which is
        ''' why the picture uses id 2.
        ''' </summary>
        Private Const EmptyGroup As String =
            "<p:nvGrpSpPr><p:cNvPr id=""1"" name=""""/><p:cNvGrpSpPr/><p:nvPr/></p:nvGrpSpPr><p:grpSpPr/>"

        ''' <summary>The theme PowerPoint requires for the master: colours, fonts and three of
        ''' each plain format style.</summary>
        Private Shared Function Theme() As String
            ' Name and hex value pairs, read two at a time by the Step 2 loop. dk1 and lt1 are
            ' written before the loop so the scheme keeps the order dk1, lt1, dk2, lt2, accents,
            ' hlink, folHlink.
            Dim colors = {"dk2", "1F497D", "lt2", "EEECE1", "accent1", "4F81BD", "accent2", "C0504D", "accent3", "9BBB59",
                          "accent4", "8064A2", "accent5", "4BACC6", "accent6", "F79646", "hlink", "0000FF", "folHlink", "800080"}
            Dim scheme As New StringBuilder("<a:dk1><a:srgbClr val=""000000""/></a:dk1><a:lt1><a:srgbClr val=""FFFFFF""/></a:lt1>")
            For i = 0 To colors.Length - 1 Step 2
                scheme.Append("<a:" & colors(i) & "><a:srgbClr val=""" & colors(i + 1) & """/></a:" & colors(i) & ">")
            Next
            Dim font = "<a:latin typeface=""Calibri""/><a:ea typeface=""""/><a:cs typeface=""""/>"
            Dim fill = "<a:solidFill><a:schemeClr val=""phClr""/></a:solidFill>"
            ' Repeats a fragment three times, one for each entry that each style list here is
            ' given.
            Dim three = Function(s As String) String.Concat(Enumerable.Repeat(s, 3))
            Return "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" name=""Office""><a:themeElements>" &
                "<a:clrScheme name=""Office"">" & scheme.ToString() & "</a:clrScheme>" &
                "<a:fontScheme name=""Office""><a:majorFont>" & font & "</a:majorFont><a:minorFont>" & font & "</a:minorFont></a:fontScheme>" &
                "<a:fmtScheme name=""Office""><a:fillStyleLst>" & three(fill) & "</a:fillStyleLst>" &
                "<a:lnStyleLst>" & three("<a:ln w=""9525"">" & fill & "</a:ln>") & "</a:lnStyleLst>" &
                "<a:effectStyleLst>" & three("<a:effectStyle><a:effectLst/></a:effectStyle>") & "</a:effectStyleLst>" &
                "<a:bgFillStyleLst>" & three(fill) & "</a:bgFillStyleLst></a:fmtScheme></a:themeElements></a:theme>"
        End Function
    End Class

    ''' <summary>A .docx with one section per PDF page, in that page's size. Word's "Keep layout"
    ''' and "Page pictures" put a page-sized picture behind the page (AddPicture) and text frames
    ''' at their place (AddFrame); "Flowing text" writes plain paragraphs (AddParagraph).</summary>
    Public Class DocxWriter
        ''' <summary>
        ''' Alternating entries: an even index holds one page's body XML and the next odd index its
        ''' sectPr. EndPage always adds both, so Save can read them in pairs.
        ''' </summary>
        Private ReadOnly _sections As New List(Of String)()
        ''' <summary>
        ''' Collects the current page's paragraphs until EndPage moves them into _sections and
        ''' clears this builder.
        ''' </summary>
        Private ReadOnly _content As New StringBuilder()
        ''' <summary>
        ''' The position plus one gives the number used in image n.png, in rImg n and in the drawing
        ''' ids.
        ''' </summary>
        Private ReadOnly _images As New List(Of Byte())()

        ''' <summary>One paragraph of runs (text, bold).</summary>
        Public Sub AddParagraph(runs As IEnumerable(Of KeyValuePair(Of String, Boolean)), fontSize As Single)
            ' Each pair is text and bold flag. No font name or colour is passed, so those runs
            ' take Word's defaults.
            _content.Append("<w:p>")
            For Each item In runs
                _content.Append(Run(item.Key, fontSize, item.Value, False, Nothing, Nothing))
            Next
            _content.Append("</w:p>")
        End Sub

        ''' <summary>A paragraph in a frame at the text's place on the page.</summary>
        Public Sub AddFrame(frame As LayoutTextFrame)
            Dim b = frame.Bounds
            _content.Append("<w:p><w:pPr><w:framePr w:w=""" & Twips(b.Width) & """ w:h=""" & Twips(b.Height) & """ w:hRule=""atLeast"" w:wrap=""around"" w:hAnchor=""page"" w:vAnchor=""page"" w:x=""" & Twips(b.Left) & """ w:y=""" & Twips(b.Top) & """/>" &
                            "<w:spacing w:before=""0"" w:after=""0"" w:line=""240"" w:lineRule=""auto""/></w:pPr>" &
                            Run(frame.Text, frame.FontSize, frame.Bold, frame.Italic, frame.FontName, frame.Color) & "</w:p>")
        End Sub

        ''' <summary>A picture of the page size at the page's top left corner, behind the text.</summary>
        Public Sub AddPicture(png As Byte(), size As SizeF)
            _images.Add(png)
            ' The count after adding is the 1-based number shared by rImg n and image n.png in
            ' Save. As relativeHeight it stacks later pictures above earlier ones, with behindDoc
            ' keeping all of them behind the text.
            Dim n = _images.Count
            Dim cx = Emu(size.Width)
            Dim cy = Emu(size.Height)
            _content.Append("<w:p><w:pPr><w:spacing w:before=""0"" w:after=""0""/></w:pPr><w:r><w:drawing>" &
                "<wp:anchor distT=""0"" distB=""0"" distL=""0"" distR=""0"" simplePos=""0"" relativeHeight=""" & n & """ behindDoc=""1"" locked=""1"" layoutInCell=""1"" allowOverlap=""1"">" &
                "<wp:simplePos x=""0"" y=""0""/><wp:positionH relativeFrom=""page""><wp:posOffset>0</wp:posOffset></wp:positionH>" &
                "<wp:positionV relativeFrom=""page""><wp:posOffset>0</wp:posOffset></wp:positionV>" &
                "<wp:extent cx=""" & cx & """ cy=""" & cy & """/><wp:effectExtent l=""0"" t=""0"" r=""0"" b=""0""/><wp:wrapNone/>" &
                "<wp:docPr id=""" & n & """ name=""Page " & n & """/><wp:cNvGraphicFramePr/>" &
                "<a:graphic xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture"">" &
                "<pic:pic xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:nvPicPr><pic:cNvPr id=""" & n & """ name=""image" & n & ".png""/><pic:cNvPicPr/></pic:nvPicPr>" &
                "<pic:blipFill><a:blip r:embed=""rImg" & n & """/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" &
                "<pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""" & cx & """ cy=""" & cy & """/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></pic:spPr></pic:pic>" &
                "</a:graphicData></a:graphic></wp:anchor></w:drawing></w:r></w:p>")
        End Sub

        ''' <summary>Ends the content of one PDF page: a section of the page's size with the given
        ''' margin (points) on every side.</summary>
        Public Sub EndPage(pageSize As SizeF, margin As Single)
            ' Has to follow each page's content. Anything added after the last EndPage stays in
            ' _content and is never written by Save.
            Dim m = Twips(margin)
            _sections.Add(_content.ToString())
            _sections.Add("<w:sectPr><w:type w:val=""nextPage""/><w:pgSz w:w=""" & Twips(pageSize.Width) & """ w:h=""" & Twips(pageSize.Height) & """/>" &
                          "<w:pgMar w:top=""" & m & """ w:right=""" & m & """ w:bottom=""" & m & """ w:left=""" & m & """ w:header=""0"" w:footer=""0"" w:gutter=""0""/></w:sectPr>")
            _content.Clear()
        End Sub

        Public Sub Save(path As String)
            Dim body As New StringBuilder()
            ' Walks the pairs. With three pages, the sectPr at i = 0 and i = 2 is wrapped in an
            ' empty paragraph, while the one at i = 4 is appended bare as the body's final
            ' section.
            For i = 0 To _sections.Count - 1 Step 2
                body.Append(_sections(i))
                ' A section ends with a paragraph carrying its properties; the last one belongs to
                ' the body itself.
                If i + 2 < _sections.Count Then
                    body.Append("<w:p><w:pPr><w:spacing w:before=""0"" w:after=""0""/>" & _sections(i + 1) & "</w:pPr></w:p>")
                Else
                    body.Append(_sections(i + 1))
                End If
            Next
            Dim rels As New StringBuilder()
            Using zip As New OfficePackage(path)
                ' Images are stored and their rImg relationships built together, so every r:embed
                ' in the document has a target.
                For i = 1 To _images.Count
                    zip.Add("word/media/image" & i & ".png", _images(i - 1))
                    rels.Append(Relationship("rImg" & i, "image", "media/image" & i & ".png"))
                Next
                ' Only the document part needs an override, because rels, xml and png are covered
                ' by the defaults in ContentTypes.
                zip.Add("[Content_Types].xml", ContentTypes(PartType("/word/document.xml", "wordprocessingml.document.main+xml")))
                zip.Add("_rels/.rels", Relationships(Relationship("rId1", "officeDocument", "word/document.xml")))
                zip.Add("word/_rels/document.xml.rels", Relationships(rels.ToString()))
                zip.Add("word/document.xml",
                    "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" " &
                    "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" " &
                    "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing""><w:body>" &
                    body.ToString() & "</w:body></w:document>")
            End Using
        End Sub

        ''' <summary>
        ''' A Nothing fontName or color writes no element for it. Size is in half-points: 11 pt
        ''' gives 22, and 0.4 pt rounds to 1 and is raised to 2.
        ''' </summary>
        Private Shared Function Run(text As String, fontSize As Single, bold As Boolean, italic As Boolean, fontName As String, color As Color?) As String
            Dim props As New StringBuilder()
            If Not String.IsNullOrEmpty(fontName) Then props.Append("<w:rFonts w:ascii=""" & Escape(fontName) & """ w:hAnsi=""" & Escape(fontName) & """ w:cs=""" & Escape(fontName) & """/>")
            If bold Then props.Append("<w:b/>")
            If italic Then props.Append("<w:i/>")
            If color.HasValue Then props.Append("<w:color w:val=""" & color.Value.R.ToString("X2") & color.Value.G.ToString("X2") & color.Value.B.ToString("X2") & """/>")
            props.Append("<w:sz w:val=""" & Math.Max(2, CInt(Math.Round(fontSize * 2))) & """/>")
            ' xml:space="preserve" keeps leading, trailing and repeated spaces that Word would
            ' otherwise drop.
            Return "<w:r><w:rPr>" & props.ToString() & "</w:rPr><w:t xml:space=""preserve"">" & Escape(text) & "</w:t></w:r>"
        End Function

        Private Shared Function Twips(points As Single) As Integer
            ' Negative values become 0, then 20 twips per point are rounded, so 36.5 pt gives 730.
            Return CInt(Math.Round(Math.Max(0.0F, points) * 20))
        End Function
    End Class

    ''' <summary>The zip package of an Office file: parts are written as UTF-8 XML or as bytes.</summary>
    Friend Class OfficePackage
        Implements IDisposable

        Private ReadOnly _zip As ZipArchive

        Public Sub New(path As String)
            ' FileMode.Create replaces an existing file. The archive owns the stream and closes it
            ' when it is disposed.
            _zip = New ZipArchive(New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None), ZipArchiveMode.Create)
        End Sub

        Public Sub Add(name As String, xml As String)
            ' UTF8Encoding(False) writes no byte-order mark. Each XML part gets the declaration
            ' followed by a line break.
            Add(name, New UTF8Encoding(False).GetBytes("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf & xml))
        End Sub

        Public Sub Add(name As String, data As Byte())
            ' Create mode lets only one entry be open at a time, so each entry is written and
            ' closed before the next Add.
            Using s = _zip.CreateEntry(name).Open()
                s.Write(data, 0, data.Length)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing writes the zip's central directory, so the file is not a complete package
            ' until this runs.
            _zip.Dispose()
        End Sub
    End Class

    Friend Module OfficeXml
        Friend Function Emu(points As Single) As Long
            ' 12700 EMU per point, rounded, so 612 pt gives 7772400.
            Return CLng(Math.Round(points * 12700.0))
        End Function

        ''' <summary>
        ''' The defaults cover every rels, xml and png part by extension. partTypes adds the
        ''' Override elements for main parts that need a more specific type.
        ''' </summary>
        Friend Function ContentTypes(partTypes As String) As String
            Return "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types"">" &
                "<Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/>" &
                "<Default Extension=""xml"" ContentType=""application/xml""/><Default Extension=""png"" ContentType=""image/png""/>" &
                partTypes & "</Types>"
        End Function

        Friend Function PartType(partName As String, type As String) As String
            ' The type given is appended to the officedocument content-type prefix, for example
            ' "theme+xml".
            Return "<Override PartName=""" & partName & """ ContentType=""application/vnd.openxmlformats-officedocument." & type & """/>"
        End Function

        Friend Function Relationships(items As String) As String
            Return "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & items & "</Relationships>"
        End Function

        Friend Function Relationship(id As String, type As String, target As String) As String
            ' The type becomes the last segment of the relationships namespace. The target is
            ' relative to the folder of the part that owns the rels.
            Return "<Relationship Id=""" & id & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/" & type & """ Target=""" & target & """/>"
        End Function

        ''' <summary>Text for XML: markup characters escaped, characters XML does not allow
        ''' dropped.</summary>
        Friend Function Escape(text As String) As String
            Dim sb As New StringBuilder()
            ' Nothing is treated as empty text.
            For Each c In If(text, "")
                Select Case c
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : sb.Append("&quot;")
                    Case Else
                        ' IsXmlChar rejects each half of a surrogate pair when tested alone, so
                        ' surrogates are let through separately to keep pairs intact. Control
                        ' characters such as U+0001 are dropped.
                        If Xml.XmlConvert.IsXmlChar(c) OrElse Char.IsSurrogate(c) Then sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function
    End Module

End Namespace
