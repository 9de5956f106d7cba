' Exports the open PDF to .pptx and .docx files, writes an invisible OCR text layer into PDF
' content, and opens PDFs from the command line, from drag and drop and from a recent-files list,
' with page rotation that can be undone. Each export asks for a page selection and an output path
' first. RunOfficeExport then opens a temporary copy of the document in a PdfiumRenderer and hands
' it to a writer callback. Page pictures come from RenderPagePng, and BuildWordParagraphs and
' BuildLayoutFrames turn extracted characters into paragraphs or positioned text frames. The
' recent list is a UTF-8 text file capped at ten entries, newest first, and every file opening
' goes through OpenPDFFile, deferred with BeginInvoke.
Imports System.Drawing.Imaging
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits Form

    ''' <summary>Writes the words of each OcrLineBox as invisible text into <paramref name="cb"/>.</summary>
    Private Shared Sub WriteOcrTextLayer(
    cb As PdfContentByte,
    font As BaseFont,
    lines As List(Of OcrLineBox),
    cropBox As iTextSharp.text.Rectangle,
    rotation As Integer)

        ' Every word in the call gets the same text matrix, built from the page rotation, so the
        ' invisible text runs in the same direction as the page is shown.
        Dim radians = rotation * Math.PI / 180.0
        ' Rounding to 6 decimals turns values like cos(90°) ≈ 6e-17 into exactly 0, so
        ' quarter-turn matrices hold only 0, 1 and -1.
        Dim cosR = CSng(Math.Round(Math.Cos(radians), 6))
        Dim sinR = CSng(Math.Round(Math.Sin(radians), 6))

        ' SaveState/RestoreState and BeginText/EndText bracket all lines, so the invisible
        ' rendering mode and scaling do not leak into content written after this call.
        cb.SaveState()
        cb.BeginText()
        cb.SetTextRenderingMode(PdfContentByte.TEXT_RENDER_MODE_INVISIBLE)

        ' Each line's words are assumed non-empty; Min/Max over an empty Words list would throw.
        For Each line In lines
            Dim top As Single = line.Words.Min(Function(w) w.Box.Top)
            Dim bottom As Single = line.Words.Max(Function(w) w.Box.Bottom)
            ' The font size is the line's full box height (lowest top to highest bottom), at least
            ' 1; a line spanning top 100 to bottom 112 gets size 12 and a baseline at 100 + 12 ×
            ' 0.78 ≈ 109.4.
            Dim fontSize = Math.Max(1.0F, bottom - top)
            ' Position at baseline (~78% of height below the top)
            Dim visualY As Single = top + fontSize * 0.78F

            For i = 0 To line.Words.Count - 1
                Dim word = line.Words(i)
                Dim natWidth = font.GetWidthPoint(word.Text, fontSize)
                ' Words whose glyphs have no measurable width in this font are skipped, which also
                ' prevents dividing by zero in the scaling below.
                If natWidth <= 0.01F Then Continue For

                ' Horizontal scaling stretches the word to the OCR box width, as a percentage
                ' clamped to 1..1000; a 60-point box with a natural width of 50 gives 120.
                Dim hScale = Math.Max(1.0F, Math.Min(1000.0F, word.Box.Width / natWidth * 100.0F))
                ' A trailing space is kept after every word but the last, so text extracted from
                ' the layer has word breaks within the line.
                Dim textStr = If(i < line.Words.Count - 1, word.Text & " ", word.Text)

                Dim ux As Single, uy As Single
                ' The baseline point is in visual, top-down page coordinates and must be mapped
                ' into the unrotated user space that the content stream uses.
                MapVisualToUser(word.Box.Left, visualY, cropBox, rotation, ux, uy)

                cb.SetFontAndSize(font, fontSize)
                cb.SetHorizontalScaling(hScale)
                ' Text matrix rotated to align with the page rotation
                cb.SetTextMatrix(cosR, sinR, -sinR, cosR, ux, uy)
                cb.ShowText(textStr)
            Next
        Next

        cb.EndText()
        cb.RestoreState()
    End Sub

    ''' <summary>Converts a point from visual (rotated) page coordinates back to user-area coordinates.</summary>
    Private Shared Sub MapVisualToUser(vx As Single, vy As Single,
    cropBox As iTextSharp.text.Rectangle, rotation As Integer,
    ByRef ux As Single, ByRef uy As Single)
        ' Visual coordinates have their origin at the top-left of the page as displayed, and y
        ' grows downwards; user space has y growing upwards from the crop box's bottom-left.
        Dim cbL = cropBox.Left, cbB = cropBox.Bottom
        Dim cbW = cropBox.Width, cbH = cropBox.Height
        ' For a 612×792 crop box at the origin, the visual point (100, 50) maps to (100, 742) at
        ' 0°, to (50, 100) at 90°, to (512, 50) at 180° and to (562, 692) at 270°; any rotation
        ' other than 90, 180 or 270 is treated as 0.
        Select Case rotation
            Case 90 : ux = cbL + vy : uy = cbB + vx
            Case 180 : ux = cbL + cbW - vx : uy = cbB + vy
            Case 270 : ux = cbL + cbW - vy : uy = cbB + cbH - vx
            Case Else : ux = cbL + vx : uy = cbB + cbH - vy
        End Select
    End Sub

    ' ════════════════════════════════════════════════════════════════════════
    '  Export to PowerPoint / Word – faithful conversion of the current PDF
    ' ════════════════════════════════════════════════════════════════════════

    Private Sub ExportToPowerPoint()
        ' Returns Nothing if editing is refused, no file is open or the selection is cancelled or
        ' empty; otherwise the list holds zero-based page indexes and has at least one entry.
        Dim pages = AskOfficeExportPages(Localization.Tr("Export to PowerPoint"))
        If pages Is Nothing Then Return
        Dim outputPath = AskOfficeOutputPath(Localization.Tr("Export to PowerPoint"),
                                             Localization.Tr("PowerPoint presentation (*.pptx)|*.pptx"),
                                             "pptx")
        If outputPath Is Nothing Then Return

        ' The slide size comes from the first selected page only, and every slide is a single
        ' picture at no more than 150 dpi and 2200 pixels on the long side.
        RunOfficeExport(Localization.Tr("Export to PowerPoint"), outputPath, Sub(renderer)
                                                                                 Using pptx = New OfficeExport.PptxWriter()
                                                                                     pptx.PageSize = renderer.GetPageSize(pages(0))
                                                                                     For Each pageIndex In pages
                                                                                         pptx.AddSlide(RenderPagePng(renderer, pageIndex, 150, 2200))
                                                                                     Next
                                                                                     pptx.Save(outputPath)
                                                                                 End Using
                                                                             End Sub)
    End Sub

    Private Sub ExportToWord()
        ' These guards and the page prompt repeat AskOfficeExportPages, but here the prompt also
        ' offers a content choice, which is written into chosen as a zero-based option index.
        If Not EnsureCanEdit("Exporting") Then Return
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing OrElse String.IsNullOrWhiteSpace(currentFilePath) Then Return
        Dim pageCount = editorManager.Document.Pages.Count
        ' The continuous viewer's active page, if there is one, is the default selection; it is
        ' zero-based, so 1 is added for the one-based dialog.
        Dim currentPage = If(continuousViewer Is Nothing, currentPageIndex, continuousViewer.ActivePageIndex)
        Dim chosen = 0
        Dim pageText = PageSelectionForm.AskWithChoice(
            Me,
            Localization.Tr("Export to Word"),
            Localization.Tr("Export..."),
            pageCount,
            currentPage + 1,
            Localization.Tr("Content"),
            {Localization.Tr("Keep layout: editable text in the same place, on top of the page graphics"),
             Localization.Tr("Flowing text: easy to edit, the layout is not kept"),
             Localization.Tr("Page pictures: looks exactly like the PDF, not editable")},
            chosen)
        If String.IsNullOrWhiteSpace(pageText) Then Return
        Dim pages = ParseOfficePages(pageText, pageCount)
        If pages Is Nothing Then Return
        Dim outputPath = AskOfficeOutputPath(Localization.Tr("Export to Word"),
                                             Localization.Tr("Word document (*.docx)|*.docx"),
                                             "docx")
        If outputPath Is Nothing Then Return
        ' "Keep layout" additionally draws the page graphics (without text) behind the
        ' text frames, so the copy looks like the PDF but the words can be edited. "Page
        ' pictures" puts only a picture of each page in the layout document.
        Dim keepLayout = (chosen = 0)

        ' Option 1 (flowing text) uses its own writer; options 0 and 2 share the layout writer and
        ' differ only in keepLayout.
        If chosen = 1 Then
            RunOfficeExport(Localization.Tr("Export to Word"), outputPath, Sub(renderer)
                                                                               WriteFlowingDocx(outputPath, renderer, pages)
                                                                           End Sub)
        Else
            RunOfficeExport(Localization.Tr("Export to Word"), outputPath, Sub(renderer)
                                                                               WriteLayoutDocx(outputPath, renderer, pages, keepLayout)
                                                                           End Sub)
        End If
    End Sub

    ''' <summary>Typical size of a list of sizes (the median).</summary>
    Private Shared Function MedianSize(sizes As List(Of Single)) As Single
        ' An empty list gives 11 as the default body text size.
        If sizes.Count = 0 Then Return 11.0F
        ' For even counts this takes the upper of the two middle values: [10, 12, 14, 16] gives
        ' index 2, i.e. 14; [9, 11, 30] gives 11.
        Return sizes.OrderBy(Function(s) s).ToList()(sizes.Count \ 2)
    End Function

    ''' <summary>Rebuilds readable paragraph blocks from the PDF's characters. Word-wrapped
    ''' PDF lines (small vertical gap, same font size) are joined with a space again;
    ''' paragraphs (larger gap or different size) start in a new paragraph. Headings are
    ''' marked by their clearly larger font size. This produces clean text for an
    ''' editable Word document.</summary>
    Private Function BuildWordParagraphs(chars As List(Of PdfTextChar)) As List(Of WordParagraph)
        Dim result As New List(Of WordParagraph)
        If chars Is Nothing OrElse chars.Count = 0 Then Return result

        ' 1. characters -> lines
        Dim lines As New List(Of WordLine)
        Dim current As New WordLine()
        For Each c In chars
            ' Carriage returns are dropped and line feeds end the current line, so CRLF and LF
            ' both give one line break.
            If c.Code = 13 Then Continue For
            If c.Code = 10 Then
                lines.Add(current) : current = New WordLine()
                Continue For
            End If
            Dim s = c.Text : If s.Length = 0 Then Continue For
            ' A weight of 600 or more counts as bold; the flag is stored once per UTF-16 char of
            ' the text, so Bold stays parallel to Text.
            Dim bold = c.FontWeight >= 600
            For Each ch In s
                current.Text.Append(ch)
                current.Bold.Add(bold)
            Next
            ' Only non-blank characters with a real size feed the median, so spaces with odd or
            ' zero sizes do not affect paragraph and heading decisions.
            If c.FontSize > 0.5F AndAlso Not Char.IsWhiteSpace(s(0)) Then
                current.Sizes.Add(c.FontSize)
            End If
            ' Boxes without area are ignored, so a line's box covers only visible glyphs and stays
            ' empty for a line of only such characters.
            If c.Box.Width > 0 AndAlso c.Box.Height > 0 Then
                current.Box = If(current.Box.IsEmpty, c.Box, RectangleF.Union(current.Box, c.Box))
            End If
        Next
        ' The last line is added even when empty; empty lines are skipped later by the
        ' trimmed-length check.
        lines.Add(current)

        ' 2. lines -> paragraphs
        Dim paragraph As StringBuilder = Nothing
        Dim paragraphBold As List(Of Boolean) = Nothing
        Dim paragraphSizes As List(Of Single) = Nothing
        Dim prevBox As RectangleF = RectangleF.Empty

        ' flush drops paragraphs that are only whitespace and hands the current builder and bold
        ' list to the result without copying; the loop then starts fresh objects.
        Dim flush = Sub()
                        If paragraph IsNot Nothing AndAlso paragraph.ToString().Trim().Length > 0 Then
                            Dim p = New WordParagraph()
                            p.Text = paragraph
                            p.Bold = paragraphBold
                            ' Heading: the typical font size of this paragraph. An editable
                            ' Word heading without additional markup, so styling by size.
                            p.IsHeading = MedianSize(paragraphSizes) >= 14.0F
                            result.Add(p)
                        End If
                    End Sub

        For Each l In lines
            Dim text = l.Text.ToString().Trim()
            Dim size = MedianSize(l.Sizes)
            ' The median is taken before the empty check, so whitespace-only lines are skipped
            ' without touching paragraph state or prevBox.
            If text.Length = 0 Then Continue For
            Dim newParagraph = True
            ' A line without a box, or the first line, always starts a new paragraph because
            ' newParagraph stays True.
            If paragraph IsNot Nothing AndAlso Not prevBox.IsEmpty AndAlso Not l.Box.IsEmpty Then
                Dim lineH = Math.Max(1.0F, prevBox.Height)
                ' RectangleF has y growing downwards, so the gap is the space from the previous
                ' line's bottom to this line's top; overlaps down to -0.3 line heights still count
                ' as consecutive.
                Dim gap = l.Box.Top - prevBox.Bottom
                Dim sameSize = Math.Abs(size - MedianSize(paragraphSizes)) <= 1.0F
                ' Consecutive lines of one paragraph: small gap (no more than ~0.8 lines),
                ' same font size (headings are their own paragraph).
                newParagraph = Not (gap > -lineH * 0.3F) OrElse Not (gap < lineH * 0.8F) OrElse Not sameSize
            End If
            If newParagraph Then
                flush()
                paragraph = New StringBuilder()
                paragraphBold = New List(Of Boolean)
                paragraphSizes = New List(Of Single)
            ElseIf paragraph.Length > 0 AndAlso paragraph(paragraph.Length - 1) <> "-"c Then
                paragraph.Append(" "c)
                paragraphBold.Add(paragraphBold(paragraphBold.Count - 1)) ' the inserted space takes the style of the preceding letter
            End If
            ' The line text carries its leading indentation, the style list runs parallel
            ' to the text: per char one flag, skip the indentation.
            Dim full = l.Text.ToString()
            ' skip counts the leading whitespace that Trim removed, so index skip + i in the bold
            ' list matches text(i); trailing whitespace is simply not copied.
            Dim skip = full.Length - full.TrimStart().Length
            For i = 0 To text.Length - 1
                paragraph.Append(text(i))
                paragraphBold.Add(l.Bold(skip + i))
            Next
            paragraphSizes.AddRange(l.Sizes)
            ' prevBox is kept from the last line that had a box, so gaps are measured from the
            ' last visible line.
            If Not l.Box.IsEmpty Then prevBox = l.Box
        Next
        flush()
        Return result
    End Function

    ''' <summary>Splits the characters into text frames: one frame per uninterrupted stretch
    ''' of text on a line (with its position and font size).</summary>
    Private Function BuildLayoutFrames(chars As List(Of PdfTextChar), pageWidth As Single) As List(Of OfficeExport.LayoutTextFrame)
        Dim frames As New List(Of OfficeExport.LayoutTextFrame)
        ' Unlike the paragraph builder, an empty list is not special-cased; it only leads to a
        ' single final flush.
        If chars Is Nothing Then Return frames

        Dim segment As LayoutSegment = Nothing
        ' The lambda shares segment with the loop: it hands the current segment to AddLayoutFrame
        ' and resets it, so the next character with a box opens a new frame.
        Dim flush As Action = Sub()
                                  AddLayoutFrame(frames, segment, pageWidth)
                                  segment = Nothing
                              End Sub

        For Each c In chars
            If c.Code = 13 Then Continue For
            If c.Code = 10 Then
                flush()
                Continue For
            End If
            Dim s = c.Text : If s.Length = 0 Then Continue For
            ' Only characters with a real box can open or extend a frame; box-less characters such
            ' as spaces join an open segment's text but are dropped when none is open.
            If c.Box.Width > 0 AndAlso c.Box.Height > 0 Then
                If segment IsNot Nothing AndAlso Not segment.Box.IsEmpty Then
                    Dim size = Math.Max(1.0F, c.FontSize)
                    Dim gap = c.Box.Left - segment.Box.Right
                    ' The baseline is compared with the median baseline of the segment so far,
                    ' with a tolerance of 30% of the font size and at least 1 point.
                    Dim sameBaseline = segment.Bases.Count = 0 OrElse
                                       Math.Abs(c.BaselineY - MedianSize(segment.Bases)) <= Math.Max(1.0F, size * 0.3F)
                    ' A wide gap, a jump backwards or another baseline starts a new frame.
                    If gap > Math.Max(size * 0.9F, 3.0F) OrElse gap < -size * 2.0F OrElse Not sameBaseline Then
                        flush()
                    End If
                End If
                If segment Is Nothing Then segment = New LayoutSegment()
                segment.Box = If(segment.Box.IsEmpty, c.Box, RectangleF.Union(segment.Box, c.Box))
                ' Whitespace extends the box and the text but adds nothing to the size, baseline,
                ' colour, font, bold or italic counts, so those statistics describe visible glyphs
                ' only.
                If Not Char.IsWhiteSpace(s(0)) Then
                    If c.FontSize > 0.5F Then segment.Sizes.Add(c.FontSize)
                    segment.Bases.Add(c.BaselineY)
                    segment.Colors.Add(c.TextColor)
                    segment.Fonts.Add(c.FontName)
                    segment.CharCount += 1
                    If c.FontWeight >= 600 Then segment.BoldCount += 1
                    If c.Italic Then segment.ItalicCount += 1
                End If
            ElseIf segment Is Nothing Then
                Continue For
            End If
            segment.Text.Append(s)
        Next
        flush()
        Return frames
    End Function

    Private Function AskOfficeExportPages(title As String) As List(Of Integer)
        If Not EnsureCanEdit("Exporting") Then Return Nothing
        ' Exports need a document that has a file path, because the output dialog suggests its
        ' folder and name.
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing OrElse String.IsNullOrWhiteSpace(currentFilePath) Then Return Nothing
        Dim pageCount = editorManager.Document.Pages.Count
        Dim currentPage = If(continuousViewer Is Nothing, currentPageIndex, continuousViewer.ActivePageIndex)
        ' The dialog shows one-based page numbers, so the zero-based current page is shifted by
        ' one.
        Dim pageText = PageSelectionForm.Ask(Me, title, Localization.Tr("Export..."), pageCount, currentPage + 1)
        If String.IsNullOrWhiteSpace(pageText) Then Return Nothing
        Return ParseOfficePages(pageText, pageCount)
    End Function

    Private Function ParseOfficePages(pageText As String, pageCount As Integer) As List(Of Integer)
        Try
            ' ParsePageSelection reports invalid input by throwing; its message is shown as a
            ' warning, and callers get Nothing just like after a cancel.
            Dim result = ParsePageSelection(pageText, pageCount)
            ' An empty selection counts as no selection, which lets callers read pages(0) without
            ' a further check.
            If result.Count = 0 Then Return Nothing
            ' Page numbers count from 1; the exports take zero-based page indexes.
            Return result.Select(Function(n) n - 1).ToList()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Localization.Tr("Invalid page selection"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End Try
    End Function

    Private Function AskOfficeOutputPath(title As String, filter As String, extension As String, Optional nameSuffix As String = "") As String
        ' Returns the chosen full path, or Nothing if the dialog is cancelled; nameSuffix is
        ' optional and defaults to no suffix.
        Using dlg As New SaveFileDialog()
            dlg.Title = title
            dlg.Filter = filter
            dlg.DefaultExt = extension
            dlg.AddExtension = True
            dlg.OverwritePrompt = True
            ' The dialog suggests the current file's folder and name (plus nameSuffix) with the
            ' extension swapped, and asks before overwriting.
            dlg.InitialDirectory = Path.GetDirectoryName(currentFilePath)
            dlg.FileName = Path.GetFileNameWithoutExtension(currentFilePath) & nameSuffix & "." & extension
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return dlg.FileName
        End Using
    End Function

    ''' <summary>Materializes the current PDF as a temporary file and hands it to
    ''' <paramref name="work"/> as an open renderer.</summary>
    Private Sub RunOfficeExport(title As String, outputPath As String, work As Action(Of PdfiumRenderer))
        Dim tempPath As String = Nothing
        Dim renderer As PdfiumRenderer = Nothing
        ' The wait cursor is set before the temporary file is written, because that and the whole
        ' callback run synchronously on the UI thread.
        Dim oldCursor = Cursor
        Cursor = Cursors.WaitCursor
        Try
            tempPath = CreateTemporaryExportPdf("quatavia_office_")
            renderer = New PdfiumRenderer()
            ' A failed open is turned into an exception, so it is logged and reported through the
            ' same catch as any error in the callback.
            If Not renderer.Open(tempPath) Then Throw New InvalidOperationException(Localization.Tr("The temporary PDF could not be opened."))
            work(renderer)
        Catch ex As Exception
            Cursor = oldCursor
            ErrorLog.Write(ex, title)
            MessageBox.Show(Me, Localization.Tr("The export failed:") & Environment.NewLine & Environment.NewLine & ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The early Return skips the completion prompt, but the Finally block still runs, so
            ' the renderer is disposed and the temporary file deleted on both success and failure.
            Return
        Finally
            Cursor = oldCursor
            If renderer IsNot Nothing Then
                Try
                    ' Errors during cleanup are swallowed so they cannot replace the original
                    ' error or block the success message.
                    renderer.Dispose()
                Catch
                End Try
            End If
            If Not String.IsNullOrWhiteSpace(tempPath) AndAlso File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try

        ' This prompt is only reached after the callback returned without an exception, so
        ' outputPath has been written by then.
        If MessageBox.Show(Me, Localization.Tr("Export completed:") & Environment.NewLine & Environment.NewLine & outputPath & Environment.NewLine & Environment.NewLine & Localization.Tr("Do you want to open it now?"), title, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            Try
                ' UseShellExecute opens the file with the application associated with its
                ' extension rather than starting it as a program.
                Process.Start(New ProcessStartInfo(outputPath) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show(Me, Localization.Tr("The file could not be opened:") & Environment.NewLine & Environment.NewLine & ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

    ''' <summary>Renders a page to a PNG for the office export - capped at
    ''' <paramref name="dpi"/> and <paramref name="maxPixels"/> on the long side,
    ''' transparency flattened to white (PowerPoint deals poorly with PNG transparency).
    ''' <paramref name="withoutText"/> renders the PDF's background graphics only -
    ''' without text, without annotations.</summary>
    Private Shared Function RenderPagePng(renderer As PdfiumRenderer, pageIndex As Integer, dpi As Single, maxPixels As Integer, Optional withoutText As Boolean = False) As Byte()
        ' Page sizes are in points (1/72 inch), so dpi/72 is the zoom for that resolution, and the
        ' pixel cap limits the page's longer side.
        Dim pageSize = renderer.GetPageSize(pageIndex)
        ' A 595×842 page at 150 dpi gives min(2.083, 2200/842 ≈ 2.61) = 2.083, about 1240×1754
        ' pixels; a 2000×1000 page is limited by the cap to 1.1, i.e. 2200×1100.
        Dim scale = Math.Min(dpi / 72.0F, maxPixels / Math.Max(1.0F, Math.Max(pageSize.Width, pageSize.Height)))
        Using bmp0 = If(withoutText, renderer.RenderPageWithoutText(pageIndex, scale), renderer.RenderPage(pageIndex, scale))
            ' The 24-bit copy has no alpha channel; clearing it to white and drawing the render on
            ' top turns transparent areas white.
            Using bmp = New Bitmap(bmp0.Width, bmp0.Height, Imaging.PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.DrawImageUnscaled(bmp0, 0, 0)
                End Using
                Using ms = New MemoryStream()
                    bmp.Save(ms, ImageFormat.Png)
                    Return ms.ToArray()
                End Using
            End Using
        End Using
    End Function


#Region "Settings & Utilities"

    ''' <summary>Arguments that Windows Explorer passes when a PDF file is opened, i.e. double click, file association.</summary>
    Private Sub Form1_Shown_OpenFromCommandLine(sender As Object, e As EventArgs) Handles Me.Shown

        ' Entry 0 is the executable itself, so scanning starts at 1; only the first argument that
        ' names an existing .pdf file is opened.
        Dim args = System.Environment.GetCommandLineArgs()
        For i As Integer = 1 To args.Length - 1
            ' Surrounding quotes are trimmed in case the shell passed them through with the path.
            Dim path = args(i).Trim(""""c)
            If Form1.IsPdfFile(path) Then
                ' BeginInvoke – open the file after the start-up paint
                BeginInvoke(CType(Sub() OpenPDFFile(path), MethodInvoker))
                Return
            End If
        Next

    End Sub

    ''' <summary>PDF files can be opened by dropping them on any area of the window:
    ''' drag & drop is enabled on every control and relayed to the form-wide handlers.</summary>
    Private Sub EnableFileDrop(ctrl As Control)
        ' Skipping controls that already allow drop keeps handlers from being attached twice and
        ' stops the recursion.
        If ctrl Is Nothing OrElse ctrl.AllowDrop Then Return
        ctrl.AllowDrop = True
        AddHandler ctrl.DragEnter, AddressOf FileDrop_DragEnter
        ' DragOver uses the same handler as DragEnter, so the copy or none effect is checked again
        ' while the pointer moves.
        AddHandler ctrl.DragOver, AddressOf FileDrop_DragEnter
        AddHandler ctrl.DragDrop, AddressOf FileDrop_DragDrop
        ' ControlAdded hooks controls created later, so panels or editors added at runtime also
        ' accept dropped files.
        AddHandler ctrl.ControlAdded, AddressOf FileDrop_ControlAdded
        For Each child As Control In ctrl.Controls
            EnableFileDrop(child)
        Next
    End Sub

    Private Sub FileDrop_ControlAdded(sender As Object, e As ControlEventArgs)
        EnableFileDrop(e.Control)
    End Sub

    ''' <summary>
    ''' Returns the first dropped path that ends in .pdf and exists, or Nothing; any error while
    ''' reading the drag data also gives Nothing.
    ''' </summary>
    Private Function GetDroppedPdf(e As DragEventArgs) As String
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return Nothing
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files Is Nothing Then Return Nothing
            For Each file In files
                If Form1.IsPdfFile(file) Then Return file
            Next
        Catch
        End Try
        Return Nothing
    End Function

    Private Sub FileDrop_DragEnter(sender As Object, e As DragEventArgs)
        e.Effect = If(GetDroppedPdf(e) IsNot Nothing, DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub FileDrop_DragDrop(sender As Object, e As DragEventArgs)
        Dim path = GetDroppedPdf(e)
        If path Is Nothing Then Return
        ' The form is activated because a drop from another window leaves focus there; opening is
        ' deferred so the drag operation finishes before the file loads.
        Activate()
        BeginInvoke(CType(Sub() OpenPDFFile(path), MethodInvoker))
    End Sub

    Private Sub Form1_Load_FileDrop(sender As Object, e As EventArgs) Handles MyBase.Load
        EnableFileDrop(Me)
    End Sub

    Private Shared Function IsPdfFile(filePath As String) As Boolean
        ' The extension check ignores case, and the file must exist at the time of the check.
        Return Not String.IsNullOrWhiteSpace(filePath) AndAlso
               filePath.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) AndAlso
               File.Exists(filePath)
    End Function


    ''' <summary>Recently-used files list path.</summary>
    Private ReadOnly Property RecentFilesPath As String
        Get
            ' The list is stored per user in a fixed subfolder of the local application data
            ' folder.
            Return Path.Combine(
                System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
                "TorteNix", "recent.txt")
        End Get
    End Property

    ''' <summary>
    ''' Retrieve recently-used files list. Limited to 10 entries.
    ''' </summary>
    Private Function GetRecentFiles() As List(Of String)
        Try
            If File.Exists(RecentFilesPath) Then
                ' Blank lines are dropped and duplicates removed ignoring case, keeping the first
                ' and therefore most recent entry, before capping at 10.
                Return File.ReadAllLines(RecentFilesPath, Encoding.UTF8).
                    Where(Function(line) Not String.IsNullOrWhiteSpace(line)).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    Take(10).
                    ToList()
            End If
        Catch
            ' Ignore read errors – just return empty list
        End Try
        Return New List(Of String)()
    End Function

    ''' <summary>Save recently-used files list. Limited to 10 entries.</summary>
    Private Sub SaveRecentFiles(files As List(Of String))
        Try
            ' The folder is created first because the list may be written before anything else has
            ' created it.
            Directory.CreateDirectory(Path.GetDirectoryName(RecentFilesPath))
            File.WriteAllLines(RecentFilesPath, files.Take(10), Encoding.UTF8)
        Catch
            ' Ignore write errors – non-critical
        End Try
    End Sub

    ''' <summary>Add a file path to the recently-used list.</summary>
    Private Sub AddRecentFile(filePath As String)
        ' Untitled documents are never recorded, since their path does not stand for a file the
        ' user saved.
        If String.IsNullOrWhiteSpace(filePath) OrElse untitledDocument Then Return
        Dim files = GetRecentFiles()
        ' Remove duplicate (case-insensitive)
        files.RemoveAll(Function(f) String.Equals(f, filePath, StringComparison.OrdinalIgnoreCase))
        ' Insert at top
        files.Insert(0, filePath)
        SaveRecentFiles(files)
    End Sub

    ''' <summary>Clear the recently-used files list.</summary>
    Private Sub ClearRecentFiles()
        SaveRecentFiles(New List(Of String)())
    End Sub

    ''' <summary>Rebuild the Recent Files dropdown items.</summary>
    Private Sub RecentMenu_DropDownOpening(sender As Object, e As EventArgs)
        ' The menu is rebuilt each time it opens, so it shows changes made by other actions and
        ' files that have since been deleted or restored.
        Dim menu = DirectCast(sender, ToolStripMenuItem)
        menu.DropDownItems.Clear()

        Dim files = GetRecentFiles()

        If files.Count = 0 Then
            Dim emptyItem As New ToolStripMenuItem(Localization.Tr("(no recent files)"))
            emptyItem.Enabled = False
            menu.DropDownItems.Add(emptyItem)
            Return
        End If

        For i As Integer = 0 To files.Count - 1
            Dim filePath = files(i)
            ' Display text: shortcut number prefix + filename
            Dim number = If(i < 9, (i + 1).ToString(), "0")
            ' The ampersand before the number makes it the menu mnemonic, and ampersands in the
            ' path are doubled so they show as text.
            Dim item As New ToolStripMenuItem("&" & number & "  " & ShortenPath(filePath).Replace("&", "&&"))
            item.ToolTipText = filePath
            ' Entries whose file no longer exists stay in the list but are disabled.
            item.Enabled = IO.File.Exists(filePath)

            ' filePath is declared inside the loop, so each handler captures its own path.
            AddHandler item.Click, Sub(s, ev)
                                       OpenPDFFile(filePath)
                                   End Sub

            menu.DropDownItems.Add(item)
        Next

        menu.DropDownItems.Add(New ToolStripSeparator())

        Dim clearItem As New ToolStripMenuItem(Localization.Tr("&Clear Recent Files"))
        AddHandler clearItem.Click, Sub(s, ev)
                                        ClearRecentFiles()
                                    End Sub
        menu.DropDownItems.Add(clearItem)
    End Sub

    ''' <summary>Shorten a file path for display: show "root...\parentfolder\filename.pdf".</summary>
    Private Shared Function ShortenPath(filePath As String) As String
        ' Paths of 60 characters or less are shown in full; longer ones keep only the root, the
        ' parent folder and the file name.
        If filePath.Length <= 60 Then Return filePath
        Dim fileName = System.IO.Path.GetFileName(filePath)
        Dim parentDir = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(filePath))
        Dim root = System.IO.Path.GetPathRoot(filePath)
        ' A long path ending in \Reports\summary.pdf on drive C becomes
        ' C:\...\Reports\summary.pdf, because the root already ends in a separator.
        Return root & "..." & System.IO.Path.DirectorySeparatorChar & parentDir & System.IO.Path.DirectorySeparatorChar & fileName
    End Function


#End Region

    Private Sub RotateCurrentPage()
        If Not EnsureCanEdit("Rotating pages") Then Return
        If String.IsNullOrWhiteSpace(currentFilePath) OrElse continuousViewer Is Nothing Then Return

        ' The page index is captured once, so undo and redo act on this page even if the user has
        ' moved to another page in the meantime.
        Dim pageIndex = currentPageIndex

        ' The rotation is applied immediately with True; the command undoes it by calling with
        ' False and redoes it with True again.
        RotatePageInternal(pageIndex, True)

        If undoRedoManager IsNot Nothing Then
            Dim cmd As New RotatePageCommand(
            Sub() RotatePageInternal(pageIndex, False),
            Sub() RotatePageInternal(pageIndex, True)
        )
            ' Without an undo manager the rotation still happens but cannot be undone.
            undoRedoManager.Push(cmd)
        End If
    End Sub

    ''' <summary>Rotates the editor objects of a page 90 degrees clockwise.</summary>
    Private Sub RotateEditorObjectsClockwise90(pageIndex As Integer, oldPageWidth As Single, oldPageHeight As Single)
        ' The old width and height are the page's dimensions before the rotation, from which the
        ' shared routine works out the objects' new positions.
        RotateEditorObjects90(pageIndex, oldPageWidth, oldPageHeight, True)
    End Sub

    ''' <summary>Rotates the editor objects of a page 90 degrees counter-clockwise.</summary>
    Private Sub RotateEditorObjectsCounterClockwise90(pageIndex As Integer, oldPageWidth As Single, oldPageHeight As Single)
        ' This is the same routine as the clockwise case, with the direction flag set to False.
        RotateEditorObjects90(pageIndex, oldPageWidth, oldPageHeight, False)
    End Sub

End Class
