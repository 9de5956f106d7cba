' Keeps a crash-recovery copy of unsaved work and offers it back on the next start, and applies
' redactions by turning marked pages into flattened images. SaveRecoveryNow writes a PDF snapshot
' plus a JSON description into RecoveryFolder, and CheckForRecoveredWork later pairs each JSON
' with its same-named PDF, skips entries whose writer is still running, and restores one through
' RestoreRecoveredWork. Redaction marks are kept per page index in redactionMarks, fed to
' PdfPageView through delegates set up in SetupRedaction. ApplyRedactions first renders every
' affected page with its marks burned in, then rewrites the PDF so those pages carry only that
' image plus an invisible layer of the text left uncovered.
Imports System.ComponentModel
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports Windows.Graphics.Printing

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ' True during "New file" load, so we don't clear the untitled flag at the end of OpenPdfFileCore

    ' True while we are writing the recovery snapshot.

    ' Folder suggested for the Save dialog when the open document has no folder of its own.

    Private Sub SaveRecoveryNow()
        ' The savingRecovery flag stops a second save from starting while one is still running,
        ' and a form with no unsaved work writes nothing.
        If Not HasUnsavedWork() OrElse savingRecovery Then Return
        savingRecovery = True
        Dim snapshot As String = ""
        Try
            ' The snapshot is a temporary file; it is copied under the fixed recovery name and
            ' then deleted in Finally, whether or not the copy succeeded.
            snapshot = CreateEditableDocumentSnapshot()
            Directory.CreateDirectory(RecoveryFolder)
            ' The PDF is written before its JSON, so a crash in between leaves a PDF without an
            ' info file rather than the reverse; CheckForRecoveredWork deletes any JSON that has
            ' no PDF beside it.
            File.Copy(snapshot, RecoveryPdfPath, True)
            ' The process ID lets a later start tell whether the instance that wrote this entry is
            ' still alive. PageCount is 0 when no renderer is loaded.
            Dim info As New RecoveryInfo With {
                .OriginalPath = If(untitledDocument, Path.GetFileName(currentFilePath), currentFilePath),
                .Untitled = untitledDocument,
                .SavedAt = DateTime.Now,
                .ProcessId = Process.GetCurrentProcess().Id,
                .PageCount = If(pdfRenderer IsNot Nothing, pdfRenderer.PageCount, 0)
            }
            File.WriteAllText(RecoveryInfoPath, JsonSerializer.Serialize(info))
        Catch ex As Exception
            ' Failures are only logged; the caller gets no error and the previous recovery files,
            ' if any, stay in place.
            ErrorLog.Write(ex, "Recovery save")
        Finally
            If snapshot <> "" Then
                Try
                    File.Delete(snapshot)
                Catch
                End Try
            End If
            savingRecovery = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True whenever a recovery PDF exists afterwards, which includes one left by an
    ''' earlier successful save even if this attempt failed.
    ''' </summary>
    Public Function TrySaveRecoveryAfterError() As Boolean
        Try
            SaveRecoveryNow()
            Return File.Exists(RecoveryPdfPath)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes this instance's own recovery pair; files that are missing or locked are skipped
    ''' silently.
    ''' </summary>
    Private Sub DeleteRecovery()
        For Each recoveryFile In New String() {RecoveryPdfPath, RecoveryInfoPath}
            Try
                If File.Exists(recoveryFile) Then
                    File.Delete(recoveryFile)
                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub CheckForRecoveredWork()
        ' Collected first, so that the dialogs below run only after the whole folder has been
        ' scanned without errors.
        Dim found As New List(Of Tuple(Of String, RecoveryInfo))()
        Try
            If Not Directory.Exists(RecoveryFolder) Then Return
            For Each infoFile In Directory.GetFiles(RecoveryFolder, "*.json")
                ' Entries are paired by base name: x.json belongs to x.pdf.
                Dim pdfFile = Path.ChangeExtension(infoFile, ".pdf")
                If Not File.Exists(pdfFile) Then
                    Try
                        File.Delete(infoFile)
                    Catch
                    End Try
                    Continue For
                End If
                Dim info As RecoveryInfo = Nothing
                Try
                    info = JsonSerializer.Deserialize(Of RecoveryInfo)(File.ReadAllText(infoFile))
                Catch
                    info = Nothing
                End Try
                ' Entries from this process, or from a live process named TorteNix, are skipped.
                ' Unreadable JSON is skipped, but its files are kept.
                If info IsNot Nothing AndAlso info.ProcessId <> Process.GetCurrentProcess().Id AndAlso Not IsTortenixRunning(info.ProcessId) Then
                    found.Add(Tuple.Create(pdfFile, info))
                End If
            Next
        Catch ex As Exception
            ErrorLog.Write(ex, "Recovery check")
            Return
        End Try

        ' Newest snapshots are offered first. Cancel leaves both files for the next start, No
        ' deletes them, and Yes restores only after the open document has been saved or discarded.
        For Each item In found.OrderByDescending(Function(c) c.Item2.SavedAt)
            Dim recovered = item.Item2
            Dim displayName = If(String.IsNullOrWhiteSpace(recovered.OriginalPath), Localization.Pick("Untitled", "Naamloos"), Path.GetFileName(recovered.OriginalPath))
            Dim answer = MessageBox.Show(Me,
                Localization.Pick("Mesurio PDF was not closed properly last time. Unsaved work was found:", "Mesurio PDF is de vorige keer niet netjes afgesloten. Er is niet-opgeslagen werk gevonden:") &
                Environment.NewLine & Environment.NewLine & displayName & "  (" & recovered.SavedAt.ToString("g") & ")" &
                Environment.NewLine & Environment.NewLine &
                Localization.Pick("Yes = restore it now" & Environment.NewLine & "No = throw it away" & Environment.NewLine & "Cancel = ask again next time",
                                  "Ja = nu herstellen" & Environment.NewLine & "Nee = weggooien" & Environment.NewLine & "Annuleren = volgende keer opnieuw vragen"),
                Localization.Pick("Restore Unsaved Work", "Niet-opgeslagen werk herstellen"),
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If answer = DialogResult.Cancel Then Continue For
            If answer = DialogResult.No Then
                DeleteRecoveryFiles(item.Item1)
            ElseIf ConfirmDiscardOrSaveChanges() AndAlso RestoreRecoveredWork(item.Item1, recovered, displayName) Then
                DeleteRecoveryFiles(item.Item1)
                ' Only one entry can be restored per start, so any older entries are offered again
                ' next time. A failed restore keeps the files and moves on to the next entry.
                Return
            End If
        Next
    End Sub

    Private Shared Function IsTortenixRunning(processId As Integer) As Boolean
        ' Non-positive IDs cannot belong to a running instance. GetProcessById throws for an ID
        ' that is not running, which the Catch turns into False.
        ' Another instance runs the same executable: TorteNix.exe, or under Mono the runtime.
        If processId <= 0 Then Return False
        Try
            Using proc = Process.GetProcessById(processId)
                ' The check compares name prefixes without regard to case, so a recycled ID now
                ' owned by an unrelated program counts as not running. Using disposes the process
                ' handle.
                Return Not proc.HasExited AndAlso proc.ProcessName.StartsWith(Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.FileName), StringComparison.OrdinalIgnoreCase)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes a recovery pair given its PDF path, deriving the JSON path by changing the
    ''' extension; errors on either file are ignored.
    ''' </summary>
    Private Shared Sub DeleteRecoveryFiles(pdfFile As String)
        For Each recoveryFile In New String() {pdfFile, Path.ChangeExtension(pdfFile, ".json")}
            Try
                If File.Exists(recoveryFile) Then
                    File.Delete(recoveryFile)
                End If
            Catch
            End Try
        Next
    End Sub

    Private Function RestoreRecoveredWork(pdfFile As String, info As RecoveryInfo, name As String) As Boolean
        Try
            ' The snapshot is copied into a fresh folder with a unique name, so the opened
            ' document does not depend on the recovery file that the caller deletes once this
            ' returns True.
            Dim folder = Path.Combine(QuataviaTemp.SessionFolder, "recovered_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            ' A name without .pdf gets it appended, e.g. "Untitled" becomes "Untitled.pdf", so the
            ' opened file keeps a PDF extension.
            Dim fileName = If(name.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase), name, name & ".pdf")
            Dim restoredPath = Path.Combine(folder, fileName)
            File.Copy(pdfFile, restoredPath, True)
            ' Reset in Finally, so a throwing open cannot leave the flag set for later opens.
            openingUntitled = True
            Try
                OpenPdfFileCore(restoredPath)
            Finally
                openingUntitled = False
            End Try
            ' OpenPdfFileCore can return without opening the file; that case counts as a failed
            ' restore and keeps the recovery files.
            If Not IsDocumentOpen() Then Return False
            untitledSuggestedFolder = ""
            ' For a document that had a real path, the Save dialog is pointed at its original
            ' folder; an untitled one stored only a file name, so no folder is suggested.
            If Not info.Untitled AndAlso Not String.IsNullOrWhiteSpace(info.OriginalPath) Then
                Try
                    untitledSuggestedFolder = Path.GetDirectoryName(info.OriginalPath)
                Catch
                End Try
            End If
            ' Marking the document as structurally modified makes the restored work count as
            ' unsaved, since it now lives only in the session folder.
            structuralDocumentModified = True
            UpdateFormTitle()
            MessageBox.Show(Me,
                Localization.Pick("Your work has been restored. Save it with File > Save As (you can choose the original file to replace it).", "Uw werk is hersteld. Sla het op met Bestand > Opslaan als (u kunt het oorspronkelijke bestand kiezen om het te vervangen)."),
                Localization.Pick("Restore Unsaved Work", "Niet-opgeslagen werk herstellen"),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        Catch ex As Exception
            ' The error is logged and shown; returning False keeps the recovery files so the
            ' restore can be offered again.
            ErrorLog.Write(ex, "Recovery restore")
            MessageBox.Show(Me,
                Localization.Pick("The work could not be restored:", "Het werk kon niet worden hersteld:") & Environment.NewLine & ex.Message,
                Localization.Pick("Restore Unsaved Work", "Niet-opgeslagen werk herstellen"),
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

#Region "Redaction"

    ''' <summary>
    ''' Created only once; it copies the size and tab order of the rectangle tool button so it fits
    ''' in the same toolbox.
    ''' </summary>
    Private Sub CreateRedactToolButton()
        If btnToolRedact Is Nothing Then
            Me.btnToolRedact = New Button With {
                .Name = "btnToolRedact",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("redact"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
            AddHandler btnToolRedact.Click, AddressOf SelectRedactTool
            pnlToolbox.Controls.Add(btnToolRedact)
        End If
    End Sub

    Private Sub SetupRedaction()
        ' PdfPageView reads and changes marks only through these delegates. A page with no marks
        ' gets Nothing, because TryGetValue leaves the variable unset.
        PdfPageView.RedactionMarksProvider =
            Function(pageIndex As Integer)
                Dim marks As List(Of RectangleF) = Nothing
                redactionMarks.TryGetValue(pageIndex, marks)
                Return marks
            End Function
        PdfPageView.RedactionMarksAdded = AddressOf AddRedactionMarks
        PdfPageView.RedactionMarkRemoveRequested = AddressOf RemoveRedactionMark
        PdfPageView.RedactionApplyRequested = Sub() ApplyRedactions()
        PdfPageView.RedactionClearRequested = Sub() ClearRedactionMarks(True)
        If continuousViewer IsNot Nothing Then
            ' Any other document change clears the marks without repainting, since their page
            ' indices may no longer match. During ApplyRedactions the flag keeps the marks alive
            ' while the PDF is rewritten.
            AddHandler continuousViewer.DocumentChanged,
                Sub()
                    If Not applyingRedactions Then ClearRedactionMarks(False)
                End Sub
        End If
    End Sub

    Private ReadOnly Property RedactionMarkCount As Integer
        Get
            ' Total over all pages, e.g. two marks on page index 0 and one on index 3 give 3.
            Return redactionMarks.Values.Sum(Function(marks) marks.Count)
        End Get
    End Property

    Private Sub AddRedactionMarks(pageIndex As Integer, rects As List(Of RectangleF))
        ' An empty or missing list adds nothing, and EnsureCanEdit can refuse the edit before any
        ' mark is stored.
        If rects Is Nothing OrElse rects.Count = 0 OrElse Not EnsureCanEdit("Redacting") Then Return
        Dim marks As List(Of RectangleF) = Nothing
        ' The list for a page is created on its first mark, so the dictionary holds keys only for
        ' pages that have marks.
        If Not redactionMarks.TryGetValue(pageIndex, marks) Then
            marks = New List(Of RectangleF)()
            redactionMarks(pageIndex) = marks
        End If
        marks.AddRange(rects)
        continuousViewer?.RefreshEditorObjects(pageIndex)
    End Sub

    Private Sub RemoveRedactionMark(pageIndex As Integer, mark As RectangleF)
        Dim marks As List(Of RectangleF) = Nothing
        If redactionMarks.TryGetValue(pageIndex, marks) Then
            ' List.Remove drops the first rectangle equal to the given one. An emptied list is
            ' removed with its key, which keeps the page out of ApplyRedactions' page list and the
            ' confirmation text.
            marks.Remove(mark)
            If marks.Count = 0 Then
                redactionMarks.Remove(pageIndex)
            End If
        End If
        continuousViewer?.RefreshEditorObjects(pageIndex)
    End Sub

    Private Sub ClearRedactionMarks(refresh As Boolean)
        If redactionMarks.Count = 0 Then Return
        ' Keys are copied before Clear so the affected pages can still be repainted afterwards.
        Dim pages = redactionMarks.Keys.ToList()
        redactionMarks.Clear()
        If refresh AndAlso continuousViewer IsNot Nothing Then
            For Each page In pages
                ' Page indices past the viewer's current page count are skipped, since the marks
                ' may predate a change to the document.
                If page < continuousViewer.PageCount Then
                    continuousViewer.RefreshEditorObjects(page)
                End If
            Next
        End If
    End Sub

    Private Sub ApplyRedactions()
        If Not IsDocumentOpen() Then Return
        ' Applying needs the Pdfium renderer for page rendering and character boxes; any other
        ' renderer makes this a no-op.
        Dim renderer = TryCast(pdfRenderer, PdfiumRenderer)
        If renderer Is Nothing Then Return

        If RedactionMarkCount = 0 Then
            MessageBox.Show(Me,
                Localization.Pick("There is nothing marked yet. Choose the Redact tool and drag over what must be removed, or select text, right-click and choose Redact.", "Er is nog niets gemarkeerd. Kies het gereedschap Zwartlakken en sleep over wat weg moet, of selecteer tekst, klik met rechts en kies Zwartlakken."),
                Localization.Pick("Redact", "Zwartlakken"),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not EnsureCanEdit("Redacting") Then Return

        ' Only pages inside the document are used, in page order; pageList shows them one-based,
        ' e.g. indices {2, 0} give "1, 3".
        Dim pages = redactionMarks.Keys.Where(Function(p) p >= 0 AndAlso p < renderer.PageCount).OrderBy(Function(p) p).ToList()
        Dim pageList = String.Join(", ", pages.Select(Function(p) (p + 1).ToString()))

        If MessageBox.Show(Me,
            Localization.Pick(
                "Apply " & RedactionMarkCount.ToString() & " redaction(s) on page(s) " & pageList & "?" & Environment.NewLine & Environment.NewLine &
                "• Everything under the black areas is removed for good (text, images, lines)." & Environment.NewLine &
                "• These pages become one image; the remaining text can still be selected and searched." & Environment.NewLine &
                "• Links and form fields on these pages are removed." & Environment.NewLine & Environment.NewLine &
                "This cannot be undone. Your file on disk only changes when you save; use Save As to keep the original.",
                RedactionMarkCount.ToString() & " zwartlakking(en) toepassen op pagina('s) " & pageList & "?" & Environment.NewLine & Environment.NewLine &
                "• Alles onder de zwarte vlakken wordt definitief verwijderd (tekst, afbeeldingen, lijnen)." & Environment.NewLine &
                "• Deze pagina's worden één afbeelding; de overige tekst blijft te selecteren en te doorzoeken." & Environment.NewLine &
                "• Koppelingen en formuliervelden op deze pagina's verdwijnen." & Environment.NewLine & Environment.NewLine &
                "Dit kan niet ongedaan worden gemaakt. Uw bestand verandert pas als u opslaat; gebruik Opslaan als om het origineel te bewaren."),
            Localization.Pick("Redact", "Zwartlakken"),
            MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Return

        Me.Cursor = Cursors.WaitCursor
        Dim pageImages As New Dictionary(Of Integer, Byte())()
        Dim pageSizes As New Dictionary(Of Integer, SizeF)()
        Dim remainingText As New Dictionary(Of Integer, List(Of OcrLineBox))()
        Try
            ' Phase one renders everything into memory. If it fails the document is left
            ' untouched, because the rewrite below has not begun.
            For Each page In pages
                Try
                    remainingText(page) = BuildRemainingTextLines(renderer, page, redactionMarks(page))
                Catch
                    remainingText(page) = New List(Of OcrLineBox)()
                End Try
                Dim pageSize = renderer.GetPageSize(page)
                ' Divides by 72 to turn the PDF size in points into square inches. The resolution
                ' is the lower of 200 dpi and the one that keeps the image near 40 million pixels:
                ' a 612 by 792 page is 93.5 sq in, sqrt(40000000 / 93.5) is about 654, so 200 dpi
                ' wins and the scale is 200 / 72, about 2.78. A 2384 by 3370 page is about 1550 sq
                ' in, giving about 161 dpi.
                Dim areaSqIn = pageSize.Width / 72.0 * (pageSize.Height / 72.0)
                Dim dpiScale = CSng(Math.Min(200.0, Math.Sqrt(40000000.0 / Math.Max(0.01, areaSqIn))) / 72.0)
                Using rendered = renderer.RenderPage(page, dpiScale)
                    ' Drawing onto a white 24-bit bitmap removes any transparency, so areas
                    ' without content come out white in the image.
                    Using flat As New Bitmap(rendered.Width, rendered.Height, PixelFormat.Format24bppRgb)
                        Using g = Graphics.FromImage(flat)
                            g.Clear(System.Drawing.Color.White)
                            g.DrawImage(rendered, 0, 0, rendered.Width, rendered.Height)
                            ' Pixels per page unit, used to map the marks, which are in page
                            ' units, onto the bitmap. Max avoids a division by zero for a page of
                            ' zero size.
                            Dim scaleX = rendered.Width / Math.Max(1.0F, pageSize.Width)
                            Dim scaleY = rendered.Height / Math.Max(1.0F, pageSize.Height)
                            For Each mark In redactionMarks(page)
                                ' Each box grows by one pixel on every side, so rounding at the
                                ' edges cannot leave a thin line of the covered content visible.
                                g.FillRectangle(Brushes.Black, mark.X * scaleX - 1.0F, mark.Y * scaleY - 1.0F, mark.Width * scaleX + 2.0F, mark.Height * scaleY + 2.0F)
                            Next
                        End Using
                        Using ms As New MemoryStream()
                            flat.Save(ms, ImageFormat.Png)
                            pageImages(page) = ms.ToArray()
                        End Using
                    End Using
                End Using
                pageSizes(page) = pageSize
            Next
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(Me, ex.Message, Localization.Pick("Redact", "Zwartlakken"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Phase two: while the flag is set, the DocumentChanged handler from SetupRedaction leaves
        ' the marks alone during the rewrite.
        applyingRedactions = True
        Try
            LoadNavigation(False)
            If RewriteActivePdf(Sub(reader, stamper) ReplacePagesWithImages(reader, stamper, pageImages, pageSizes, remainingText)) Then
                ' Marks are cleared only when RewriteActivePdf reports success; otherwise they
                ' stay for another attempt.
                redactionMarks.Clear()
                SetEditorTool(EditorTool.[Select], True)
            End If
        Finally
            applyingRedactions = False
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text that stays readable: every character whose box intersects any mark is
    ''' dropped, and the rest is grouped into words and lines with their boxes for the invisible
    ''' text layer.
    ''' </summary>
    Private Shared Function BuildRemainingTextLines(renderer As PdfiumRenderer, pageIndex As Integer, marks As List(Of RectangleF)) As List(Of OcrLineBox)
        Dim lines As New List(Of OcrLineBox)()
        Dim line As New OcrLineBox()
        Dim word As New StringBuilder()
        Dim wordBox = RectangleF.Empty
        ' Adds the pending word, if any, to the current line and always resets the word box, so
        ' the next word starts its own union of boxes.
        Dim flushWord As Action =
            Sub()
                If word.Length > 0 Then
                    line.Words.Add(New OcrWordBox With {.Text = word.ToString(), .Box = wordBox})
                    word.Clear()
                End If
                wordBox = RectangleF.Empty
            End Sub
        ' Lines with no words are not added. The closures assign a new object to the captured line
        ' variable, so later words go to the new line.
        Dim flushLine As Action =
            Sub()
                flushWord()
                If line.Words.Count > 0 Then
                    lines.Add(line)
                End If
                line = New OcrLineBox()
            End Sub

        For Each ch In renderer.GetPageCharacters(pageIndex)
            ' The first group of codes ends a line, the second ends a word, and the third is
            ' dropped without ending a word.
            Select Case ch.Code
                Case 10, 13
                    flushLine()
                Case 0, 9, 32, 160
                    flushWord()
                Case 2, 173
                Case Else
                    Dim chText = ch.Text
                    ' Characters with no text, or with a box of zero width and zero height, are
                    ' ignored because they cannot be placed.
                    If chText.Length > 0 AndAlso (ch.Box.Width > 0.0F OrElse ch.Box.Height > 0.0F) Then
                        Dim charBox = ch.Box
                        If marks.Any(Function(m) m.IntersectsWith(charBox)) Then
                            ' A covered character ends the word, so a partly covered word splits,
                            ' e.g. "secret" with "cre" covered gives the words "se" and "t".
                            flushWord()
                        Else
                            word.Append(chText)
                            wordBox = If(wordBox.IsEmpty, charBox, RectangleF.Union(wordBox, charBox))
                        End If
                    End If
            End Select
        Next
        ' Flushes the last line, which has no line-end code after it.
        flushLine()
        Return lines
    End Function

    Private Shared Sub ReplacePagesWithImages(reader As PdfReader, stamper As PdfStamper, pageImages As Dictionary(Of Integer, Byte()), pageSizes As Dictionary(Of Integer, SizeF), remainingText As Dictionary(Of Integer, List(Of OcrLineBox)))
        Dim ocrFont As BaseFont = Nothing
        For Each entry In pageImages
            ' iTextSharp numbers pages from 1, while the dictionaries use zero-based indices.
            Dim pageNumber = entry.Key + 1
            Dim pageSize = pageSizes(entry.Key)
            Dim page = reader.GetPageN(pageNumber)
            ' Removing Contents and swapping Resources for an empty dictionary drops every
            ' reference to the old text, images and fonts. The page's form fields are removed from
            ' the form, and removing Annots drops links and widgets.
            stamper.AcroFields.RemoveFieldsFromPage(pageNumber)
            page.Remove(PdfName.Contents)
            page.Remove(PdfName.Annots)
            page.Remove(New PdfName("Thumb"))
            page.Remove(New PdfName("PieceInfo"))
            page.Put(PdfName.Resources, New PdfDictionary())
            ' The MediaBox is rebuilt from the rendered size with its origin at zero and rotation
            ' set to 0, so the image fills the page exactly and the other page boxes cannot crop
            ' it.
            page.Put(PdfName.Mediabox, New PdfArray(New Single() {0.0F, 0.0F, pageSize.Width, pageSize.Height}))
            page.Remove(PdfName.Cropbox)
            page.Remove(New PdfName("TrimBox"))
            page.Remove(New PdfName("BleedBox"))
            page.Remove(New PdfName("ArtBox"))
            page.Put(PdfName.Rotate, New PdfNumber(0))
            Dim pageImage = iTextSharp.text.Image.GetInstance(entry.Value)
            Dim content = stamper.GetOverContent(pageNumber)
            ' This matrix stretches the image to the full page width and height, with its
            ' lower-left corner at the page origin.
            content.AddImage(pageImage, pageSize.Width, 0.0F, 0.0F, pageSize.Height, 0.0F, 0.0F)
            Dim lines As List(Of OcrLineBox) = Nothing
            If remainingText IsNot Nothing AndAlso remainingText.TryGetValue(entry.Key, lines) AndAlso lines.Count > 0 Then
                ' The font is created on first need and shared by every page of this call.
                If ocrFont Is Nothing Then
                    ocrFont = CreateOcrFont()
                End If
                WriteOcrTextLayer(content, ocrFont, lines, New iTextSharp.text.Rectangle(0.0F, 0.0F, pageSize.Width, pageSize.Height), 0)
            End If
        Next
    End Sub

#End Region

End Class
