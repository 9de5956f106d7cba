Imports System.IO
Imports System.Text.Json
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    Private Shared ReadOnly NameFilter As New PdfName("Filter")
    Private Shared ReadOnly NameColorSpace As New PdfName("ColorSpace")
    Private Shared ReadOnly NameSubtype As New PdfName("Subtype")
    Private Shared ReadOnly NameImage As New PdfName("Image")
    Private Shared ReadOnly NameDeviceRGB As New PdfName("DeviceRGB")
    Private Shared ReadOnly NameDeviceGray As New PdfName("DeviceGray")
    Private Shared ReadOnly NameDeviceCMYK As New PdfName("DeviceCMYK")
    Private Shared ReadOnly NameICCBased As New PdfName("ICCBased")
    Private Shared ReadOnly NameN As New PdfName("N")

#Region "Comments (Sticky Notes)"

    ' All comments are kept for the whole document, keyed by the unique Id of
    ' the object they belong to (annotation or placed object). The comments
    ' hang off the catalog.

    ' Catalog key that holds the comments of the whole document as JSON.
    Private Shared ReadOnly CommentsCatalogKey As New PdfName("QuataViaComments")

    ''' <summary>
    ''' Translates one of the stored object subtypes into the kind the comments
    ''' panel uses.
    ''' </summary>
    Private Shared Function KindForSubtype(ByVal subtype As String) As String
        Select Case subtype
            Case "Text"
                Return "sticky"
            Case "FreeText"
                Return "text"
            ' All three line-like subtypes share one panel kind. Anything not listed becomes
            ' "other".
            Case "Line", "PolyLine", "Polygon"
                Return "line"
            Case "Square"
                Return "rect"
            Case "Circle"
                Return "ellipse"
            Case "Ink"
                Return "pen"
            Case "Highlight"
                Return "highlighter"
            Case "Underline", "Squiggly"
                Return "underline"
            Case "StrikeOut"
                Return "strikeout"
            Case "Stamp"
                Return "stamp"
            Case Else
                Return "other"
        End Select
    End Function

    ''' <summary>Readable name for the kind of object behind a comment.</summary>
    Private Shared Function NameForSubtype(ByVal subtype As String) As String
        Select Case subtype
            Case "Text"
                Return "Sticky Note"
            Case "FreeText"
                Return "Text Box"
            Case "Square"
                Return "Rectangle"
            Case "Circle"
                Return "Ellipse"
            Case "Ink"
                Return "Pen"
            Case "StrikeOut"
                Return "Strikethrough"
            Case "PolyLine"
                Return "Polyline"
            Case "FileAttachment"
                Return "File Attachment"
            Case ""
                Return "Annotation"
            Case Else
                ' Unknown subtypes are shown by their raw name. An empty subtype is shown as
                ' "Annotation".
                Return subtype
        End Select
    End Function

    Private Sub CommentsPanel_ItemClicked(ByVal item As CommentPanelItem)
        If continuousViewer IsNot Nothing Then
            continuousViewer.ShowCommentLocation(item.PageIndex, item.VisualRect)
        End If
    End Sub

    ' Someone answers a comment from the panel. The reply belongs to the
    ' comment of the clicked item.
    Private Sub CommentsPanel_ReplyPosted(ByVal item As CommentPanelItem, ByVal text As String)
        ' Items without an object id, or empty replies, are ignored without asking for edit
        ' rights.
        If item.ObjectId = Guid.Empty OrElse String.IsNullOrWhiteSpace(text) Then
            Return
        End If
        If Not EnsureCanEdit("Adding comments") Then
            Return
        End If

        ' The first reply creates a comment entry for an object that had none.
        Dim comment = GetOrCreateComment(item.ObjectId)
        comment.Replies.Add(New CommentReply With {
            .Author = GetCommentAuthor(),
            .Created = Date.Now,
            .Text = text
        })
        comment.Modified = Date.Now
        MarkCommentsModified()
    End Sub

    ' Someone edits the text of a comment in the panel directly.
    Private Sub CommentsPanel_CommentTextEdited(ByVal item As CommentPanelItem, ByVal text As String)
        If item.ObjectId = Guid.Empty OrElse Not item.CanEditText Then
            Return
        End If
        If Not EnsureCanEdit("Adding comments") Then
            Return
        End If

        Dim note = TryCast(editorManager?.FindObject(item.ObjectId), StickyNoteObject)
        If note IsNot Nothing Then
            ' Only sticky notes are edited directly by the document editor;
            ' the comments stored in the document hold their text themselves.
            If Not String.Equals(note.Text, text, StringComparison.Ordinal) Then
                note.Text = If(text, "")
                ' The note keeps its own text. The comment entry only records when it changed.
                GetOrCreateComment(item.ObjectId).Modified = Date.Now
                MarkCommentsModified()
            End If
            Return
        End If

        Dim comment = GetOrCreateComment(item.ObjectId)
        If Not String.Equals(comment.CommentText, text, StringComparison.Ordinal) Then
            comment.CommentText = If(text, "")
            comment.Modified = Date.Now
            MarkCommentsModified()
        End If
    End Sub

    ' Someone deletes a reply by clicking its delete button. The reply is taken
    ' out of the comment of the clicked item.
    Private Sub CommentsPanel_ReplyDeleted(ByVal item As CommentPanelItem, ByVal reply As CommentReply)
        If item.ObjectId = Guid.Empty OrElse reply Is Nothing Then
            Return
        End If
        If Not EnsureCanEdit("Deleting comments") Then
            Return
        End If

        Dim comment As DocumentComment = Nothing
        ' A reply on an object without a stored comment cannot exist, so nothing is created or
        ' marked modified.
        If documentComments.TryGetValue(item.ObjectId, comment) Then
            ' Matched by reference, so another reply with the same text stays.
            comment.Replies.RemoveAll(Function(r) r Is reply)
            comment.Modified = Date.Now
            MarkCommentsModified()
        End If
    End Sub

    ''' <summary>
    ''' Comments have changed: the document is modified and the text shown in
    ''' the panel is refreshed.
    ''' </summary>
    Private Sub MarkCommentsModified()
        ' Both flags are set, so the document counts as modified even when comments are the only
        ' change.
        structuralDocumentModified = True
        If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then
            editorManager.Document.IsModified = True
        End If
        UpdateFormTitle()
        RefreshCommentsPanel()
    End Sub

    ''' <summary>
    ''' Stores the comments in the output document. All comments are written to
    ''' the catalog in one JSON string.
    ''' </summary>
    Private Sub ApplyCommentsToStamper(ByVal stamper As PdfStamper)
        If stamper Is Nothing OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return
        End If

        ' Only comments of objects that are still in the document are written.
        ' After exporting a number of pages to a new file comments of objects
        ' that are not there anymore are stale, so they do not end up in the
        ' new file.
        Dim existingIds As New HashSet(Of Guid)
        For Each pa In editorManager.Document.Pages
            For Each obj In pa.Objects
                existingIds.Add(obj.Id)
            Next
        Next
        ' Comments of objects that were deleted are dropped here. They are not removed from
        ' documentComments itself.
        Dim comments = (From c In documentComments.Values Where existingIds.Contains(c.ObjectId)).ToList()

        Dim catalog = stamper.Reader.Catalog
        ' With no comments left, the catalog key is removed so that a comment list stored earlier
        ' in the file does not come back.
        If comments.Count = 0 Then
            catalog.Remove(CommentsCatalogKey)
            Return
        End If

        Dim json = JsonSerializer.Serialize(comments)
        ' Stored as Unicode text so that non-ASCII authors and text survive. LoadDocumentComments
        ' reads it back with ToUnicodeString.
        catalog.Put(CommentsCatalogKey, New PdfString(json, PdfObject.TEXT_UNICODE))
    End Sub

    ''' <summary>
    ''' The comment of an object, for the export dialog, or Nothing when there
    ''' is no comment.
    ''' </summary>
    Private Function GetCommentForExport(ByVal objectId As Guid) As DocumentComment
        Dim comment As DocumentComment = Nothing
        If documentComments.TryGetValue(objectId, comment) Then
            Return comment
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes our comments from the output document: the entry in the
    ''' document's catalog.
    ''' </summary>
    Private Sub RemoveCommentsFromStamper(ByVal stamper As PdfStamper)
        Try
            ' Errors are ignored here, so the file is still written without the key.
            stamper.Reader.Catalog.Remove(CommentsCatalogKey)
        Catch
        End Try
    End Sub

    ' When the document is opened, the comments stored in it are loaded.
    Private Sub LoadDocumentComments(ByVal pdfPath As String)
        ' Cleared before reading, so a file without comments, or with unreadable ones, shows none
        ' of the previous document's comments.
        documentComments.Clear()
        pdfOnlyCommentsKey = ""

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            Dim value = reader.Catalog.GetAsString(CommentsCatalogKey)
            If value Is Nothing Then
                Return
            End If
            ' Invalid JSON throws and is caught below. The document then opens without comments.
            Dim comments = JsonSerializer.Deserialize(Of List(Of DocumentComment))(value.ToUnicodeString())
            If comments Is Nothing Then
                Return
            End If
            For Each comment In comments
                ' Entries without an object id cannot be keyed. The panel handlers ignore
                ' Guid.Empty too.
                If comment Is Nothing OrElse comment.ObjectId = Guid.Empty Then
                    Continue For
                End If
                ' JSON without a Replies value leaves it Nothing. The reply handlers call
                ' Replies.Add and RemoveAll on it.
                If comment.Replies Is Nothing Then
                    comment.Replies = New List(Of CommentReply)
                End If
                ' When two entries share an ObjectId, the later one wins.
                documentComments(comment.ObjectId) = comment
            Next
        Catch ex As Exception
            ' The comments are optional
        Finally
            ' The reader is closed on every path, including failures. Errors while closing are
            ' ignored.
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try
    End Sub

#End Region

#Region "Comments (reading existing annotations)"

    ' When a PDF with (sticky) notes of other programs is opened, these are
    ' recognized and turned into comments, so everything works the same on them.
    Private Sub CaptureImportedComments(ByVal importer As PdfAnnotationImporter,
                                        ByVal annotationComments As Dictionary(Of String, PdfAnnotationComment),
                                        ByVal rectangles As List(Of RectangleObject),
                                        ByVal lines As List(Of LineObject),
                                        ByVal inks As List(Of InkObject),
                                        ByVal arrows As List(Of FreeArrowObject),
                                        ByVal texts As List(Of TextObject),
                                        ByVal notes As List(Of ImportedNote))
        If importer Is Nothing OrElse annotationComments Is Nothing OrElse annotationComments.Count = 0 Then
            Return
        End If
        Try
            ' The annotation's own text becomes the comment of the object,
            ' except for text boxes and sticky notes, where that text is the
            ' object's content and must stay there.
            CaptureKind(importer, annotationComments, "Rectangle", rectangles.Cast(Of EditorObject).ToList(), True)
            CaptureKind(importer, annotationComments, "Line", lines.Cast(Of EditorObject).ToList(), True)
            CaptureKind(importer, annotationComments, "Ink", inks.Cast(Of EditorObject).ToList(), True)
            CaptureKind(importer, annotationComments, "FreeArrow", arrows.Cast(Of EditorObject).ToList(), True)
            CaptureKind(importer, annotationComments, "Text", texts.Cast(Of EditorObject).ToList(), False)
            CaptureKind(importer, annotationComments, "Note", notes.Select(Function(n) CType(n.Note, EditorObject)).ToList(), False)
        Catch ex As Exception
            ' The comments are optional
        End Try
    End Sub

    ' Couples the imported annotations of one kind to the objects made from
    ' them, in the same order, and takes over their comments and replies.
    Private Sub CaptureKind(ByVal importer As PdfAnnotationImporter,
                            ByVal annotationComments As Dictionary(Of String, PdfAnnotationComment),
                            ByVal kind As String,
                            ByVal objects As List(Of EditorObject),
                            ByVal contentsIsComment As Boolean)
        Dim imported = importer.GetImportedAnnotations(kind)
        If imported Is Nothing Then
            Return
        End If
        ' Annotations and objects are paired by position, so both lists must be in the same order.
        ' When one list is longer, its extra entries are ignored.
        For i = 0 To Math.Min(imported.Count, objects.Count) - 1
            Dim obj = objects(i)
            If obj Is Nothing Then
                Continue For
            End If
            ' The key is page plus annotation index, the same form that annotationComments is
            ' keyed by.
            Dim key = PdfCommentReader.MakeKey(imported(i).PageIndex, imported(i).AnnotationIndex)
            Dim source As PdfAnnotationComment = Nothing
            If annotationComments.TryGetValue(key, source) Then
                Dim comment As New DocumentComment With {
                    .ObjectId = obj.Id,
                    .Author = source.Author,
                    .Created = If(source.Created = Date.MinValue, Date.Now, source.Created),
                    .Modified = Date.Now,
                    .CommentText = If(contentsIsComment, source.Contents, "")
                }
                comment.Replies.AddRange(source.Replies)
                documentComments(obj.Id) = comment
                ' The reply annotations are now part of the comment.
                For Each relatedKey In source.RelatedKeys
                    importer.ExtraAnnotationsToRemove.Add(relatedKey)
                Next
            End If
        Next
    End Sub

#End Region

#Region "Text comparison (changes)"

    ' Asks for the older version of the file to compare with. Nothing when the
    ' user cancels.
    Private Function AskOtherVersionPath() As String
        Using dialog As New OpenFileDialog
            dialog.Title = Localization.Pick("Choose the OLD version to compare with",
                                             "Kies de OUDE versie om mee te vergelijken")
            dialog.Filter = Localization.Pick("PDF files (*.pdf)|*.pdf",
                                              "PDF-bestanden (*.pdf)|*.pdf")
            dialog.CheckFileExists = True
            If Not String.IsNullOrWhiteSpace(currentFilePath) Then
                Try
                    ' An invalid current path only loses the starting folder. The dialog still
                    ' opens.
                    dialog.InitialDirectory = IO.Path.GetDirectoryName(currentFilePath)
                Catch
                End Try
            End If
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If
            Return dialog.FileName
        End Using
    End Function

    ' Compares the text of the current document with a different version of that
    ' file and shows the changes.
    Private Sub CompareTextWithOtherVersion()
        If Not IsDocumentOpen() Then
            Return
        End If

        ' Comparing needs the PDFium renderer. With any other renderer the command does nothing.
        Dim renderer = TryCast(pdfRenderer, PdfiumRenderer)
        If renderer Is Nothing Then
            Return
        End If

        Dim newVersionPath = AskOtherVersionPath()
        If newVersionPath Is Nothing Then
            Return
        End If

        ' Only one text comparison window is open at a time. Starting a new comparison closes the
        ' previous one.
        If textCompareWindow IsNot Nothing AndAlso Not textCompareWindow.IsDisposed Then
            textCompareWindow.Close()
        End If
        textCompareWindow = New TextCompareForm(renderer,
                                                IO.Path.GetFileName(currentFilePath),
                                                newVersionPath,
                                                AddressOf ShowTextChangeInDocument,
                                                Sub()
                                                    ' Closing the comparison clears its highlights from
                                                    ' the viewer.
                                                    continuousViewer?.SetSearchHighlights(Nothing, -1, Nothing)
                                                End Sub,
                                                Font)
        textCompareWindow.Show(Me)
    End Sub

    ' Highlights the given text change in the document, on the given page, and
    ' scrolls to it.
    Private Sub ShowTextChangeInDocument(ByVal pageIndex As Integer, ByVal rects As List(Of RectangleF))
        ' A page index outside the viewer's range is ignored, for example when the open document
        ' has fewer pages than the compared version.
        If continuousViewer Is Nothing OrElse pageIndex < 0 OrElse pageIndex >= continuousViewer.PageCount Then
            Return
        End If

        Dim hits As New Dictionary(Of Integer, List(Of RectangleF)) From {{pageIndex, rects}}
        continuousViewer.SetSearchHighlights(hits, pageIndex, rects)

        If rects IsNot Nothing AndAlso rects.Count > 0 Then
            ' The union starts from the first rectangle, not from RectangleF.Empty, which would
            ' stretch it to the page origin.
            Dim union = rects(0)
            For Each rc In rects
                union = RectangleF.Union(union, rc)
            Next
            continuousViewer.ScrollToPageRect(pageIndex, union)
        Else
            continuousViewer.ScrollToPage(pageIndex)
        End If
        currentPageIndex = pageIndex
    End Sub

#End Region

#Region "Comparison with other version"

    ' Compares the current page with the same page of a different version of the
    ' file.
    Private Sub CompareWithOtherVersion()
        If Not IsDocumentOpen() Then
            Return
        End If

        Dim renderer = TryCast(pdfRenderer, PdfiumRenderer)
        If renderer Is Nothing Then
            Return
        End If

        Dim newVersionPath = AskOtherVersionPath()
        If newVersionPath Is Nothing Then
            Return
        End If

        Dim pageIndex = currentPageIndex
        ' A negative ActivePageIndex means the viewer has no active page, so the last known page
        ' is used.
        If continuousViewer IsNot Nothing AndAlso continuousViewer.ActivePageIndex >= 0 Then
            pageIndex = continuousViewer.ActivePageIndex
        End If

        Try
            Using compareForm As New CompareForm(renderer, pageIndex,
                                                 IO.Path.GetFileName(currentFilePath),
                                                 newVersionPath, Font)
                compareForm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Localization.Pick("Compare", "Vergelijken"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Reduce File Size"

    ' Reduces the size of the open PDF with the settings chosen in the dialog
    ' and reports how much was gained.
    Private Sub CompressPdf()
        If Not IsDocumentOpen() Then
            Return
        End If
        If Not EnsureCanEdit("Reducing file size") Then
            Return
        End If

        Dim sizeBefore = New FileInfo(GetActivePdfPath()).Length
        Dim maxPixels As Integer
        Dim quality As Long
        Using dialog As New CompressForm(sizeBefore, Font)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            maxPixels = dialog.MaxPixels
            quality = dialog.JpegQuality
        End Using

        Dim reducedImages As Integer = 0
        ' Called before the file is rewritten.
        LoadNavigation(False)
        ' When the rewrite fails, no size report is shown. reducedImages is set inside the
        ' callback.
        If Not RewriteActivePdf(Sub(reader, stamper) reducedImages = ShrinkPdf(reader, stamper, maxPixels, quality)) Then
            Return
        End If

        ' Read again after the rewrite, because the active file has been replaced.
        Dim sizeAfter = New FileInfo(GetActivePdfPath()).Length
        Dim message As String
        ' A gain of less than 3% counts as nothing gained: from 1,000,000 bytes, anything from
        ' 970,000 bytes up gets this message. When sizeBefore is 0 this branch is always taken, so
        ' the division below never sees a zero.
        If sizeAfter >= sizeBefore * 0.97 Then
            message = Localization.Pick("This PDF was already compact; there was little to gain.",
                                        "Deze PDF was al compact; er viel weinig te winnen.") _
                      & Environment.NewLine & Environment.NewLine _
                      & CompressForm.FormatSize(sizeBefore) & "  →  " & CompressForm.FormatSize(sizeAfter)
        Else
            ' Only reached when the file shrank by more than 3%, so percent is at least 3. For
            ' example, 1,000,000 bytes down to 400,000 gives (1 - 0.4) * 100 = 60.
            Dim percent = CInt((1 - sizeAfter / sizeBefore) * 100)
            message = CompressForm.FormatSize(sizeBefore) & "  →  " & CompressForm.FormatSize(sizeAfter) _
                      & "   (" & percent.ToString() & Localization.Pick("% smaller)", "% kleiner)") _
                      & Environment.NewLine & Environment.NewLine _
                      & Localization.Pick("Images made smaller: ", "Afbeeldingen verkleind: ") & reducedImages.ToString() _
                      & Environment.NewLine & Environment.NewLine _
                      & Localization.Pick("Save the document to keep this (Save As keeps the original).",
                                          "Sla het document op om dit te bewaren (Opslaan als bewaart het origineel).")
        End If
        MessageBox.Show(Me, message, Localization.Pick("Reduce File Size", "PDF verkleinen"),
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' Shrinks a PDF: background images are made smaller at their real display
    ' resolution and re-compressed, and whatever else can be compressed is
    ' compressed. Returns the number of images that are made smaller.
    Private Shared Function ShrinkPdf(ByVal reader As PdfReader, ByVal stamper As PdfStamper, ByVal maxPixels As Integer, ByVal quality As Long) As Integer
        ' Full compression writes the cross-reference table and objects in compressed streams.
        ' That gains size even when no image can be shrunk.
        stamper.SetFullCompression()
        Dim reduced As Integer = 0
        ' Object numbers run from 1 to XrefSize - 1. Number 0 is the head of the free list and
        ' never holds an object.
        For n = 1 To reader.XrefSize - 1
            Dim stream As PrStream = Nothing
            ' An object that cannot be read is skipped, so one damaged object does not stop the
            ' rest of the file from being shrunk.
            Try
                stream = TryCast(reader.GetPdfObject(n), PrStream)
            Catch
                stream = Nothing
            End Try
            If stream Is Nothing Then
                Continue For
            End If
            Dim subtype = stream.GetAsName(NameSubtype)
            If subtype Is Nothing OrElse Not subtype.Equals(NameImage) Then
                ' Not an image: the only thing worth doing is applying compression
                If stream.Get(NameFilter) Is Nothing Then
                    Try
                        Dim existing = PdfReader.GetStreamBytesRaw(stream)
                        ' Streams of 512 bytes or less are left as they are.
                        If existing IsNot Nothing AndAlso existing.Length > 512 Then
                            stream.SetData(existing, True)
                        End If
                    Catch
                    End Try
                End If
                Continue For
            End If
            ' A failing image keeps its old data and is not counted. The loop then goes on with
            ' the next object.
            Try
                If ShrinkImage(stream, maxPixels, quality) Then
                    reduced += 1
                End If
            Catch
            End Try
        Next
        Return reduced
    End Function

    ' Returns the number of color components of an image: 1, 3 or 4, 0 when
    ' unsupported (this covers ICC based color spaces with a known count).
    Private Shared Function ImageComponents(ByVal stream As PrStream) As Integer
        ' GetPdfObject resolves an indirect reference, so a ColorSpace stored as a separate object
        ' is handled the same as a direct name.
        Dim cs = PdfReader.GetPdfObject(stream.Get(NameColorSpace))
        If cs Is Nothing Then
            Return 0
        End If
        ' Any other named space, such as Indexed, Separation or Lab, gives 0, and the image is
        ' reported as unsupported.
        If cs.IsName() Then
            If cs.Equals(NameDeviceRGB) Then
                Return 3
            ElseIf cs.Equals(NameDeviceGray) Then
                Return 1
            ElseIf cs.Equals(NameDeviceCMYK) Then
                Return 4
            Else
                Return 0
            End If
        End If
        Dim arr = TryCast(cs, PdfArray)
        ' An ICCBased color space is a two-entry array: the family name and the profile stream.
        ' Any other shape is unsupported.
        If arr Is Nothing OrElse arr.Size <> 2 Then
            Return 0
        End If
        Dim family = arr.GetAsName(0)
        If family Is Nothing OrElse Not family.Equals(NameICCBased) Then
            Return 0
        End If
        Dim iccStream = TryCast(PdfReader.GetPdfObject(arr(1)), PrStream)
        ' N is the number of components the ICC profile describes. Only 1, 3 or 4 match the device
        ' spaces above.
        Dim n = If(iccStream Is Nothing, Nothing, iccStream.GetAsNumber(NameN))
        If n IsNot Nothing AndAlso (n.IntValue = 1 OrElse n.IntValue = 3 OrElse n.IntValue = 4) Then
            Return n.IntValue
        End If
        Return 0
    End Function

#End Region

#Region "Delete pages (in the open document)"

    ' Removes the selected pages from the currently open document. This is not
    ' an undoable editing step: the old pages just vanish. Notes, text and
    ' other objects on those pages are deleted as well.
    Private Sub DeletePages()
        If Not EnsureCanEdit("Deleting pages") Then Return
        If String.IsNullOrWhiteSpace(currentFilePath) OrElse pdfRenderer Is Nothing _
           OrElse Not pdfRenderer.IsOpen OrElse editorManager Is Nothing _
           OrElse editorManager.Document Is Nothing Then
            Return
        End If

        Dim pageCount = editorManager.Document.Pages.Count
        ' A PDF must keep at least one page, so a one-page document cannot lose any.
        If pageCount <= 1 Then
            MessageBox.Show(Me, Localization.Tr("This document has only one page. A PDF must keep at least one page."),
                            Localization.Tr("Delete Pages"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim current = currentPageIndex
        If continuousViewer IsNot Nothing Then
            current = continuousViewer.ActivePageIndex
        End If
        ' Clamped to a valid index. For example, with 5 pages and an active index of -1 this gives
        ' 0, which the dialog shows as page 1.
        current = Math.Max(0, Math.Min(current, pageCount - 1))

        Dim selection = PageSelectionForm.Ask(Me, Localization.Tr("Delete Pages"), Localization.Tr("Delete..."),
                                              pageCount, current + 1)
        If String.IsNullOrWhiteSpace(selection) Then
            Return
        End If

        Dim pageNumbers As List(Of Integer)
        Try
            ' Invalid input throws, and its message is shown to the user.
            pageNumbers = ParsePageSelection(selection, pageCount)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Localization.Tr("Invalid page selection"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If pageNumbers.Count = 0 Then
            Return
        End If
        ' Deleting every page is refused. For example, with 4 pages, selecting 1-4 is blocked.
        If pageNumbers.Count >= pageCount Then
            MessageBox.Show(Me, Localization.Tr("You cannot delete all pages. A PDF must keep at least one page."),
                            Localization.Tr("Delete Pages"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim summary = If(pageNumbers.Count = 1, Localization.Tr("Delete page ") & pageNumbers(0).ToString() & "?",
                         Localization.Tr("Delete ") & pageNumbers.Count.ToString() & Localization.Tr(" pages?")) _
                      & Environment.NewLine & Environment.NewLine _
                      & Localization.Tr("Notes, text and other objects on these pages are deleted as well.") & Environment.NewLine _
                      & Localization.Tr("This cannot be undone with Undo. To go back, close the document without saving.")
        ' No is the default button, so pressing Enter does not delete pages.
        If MessageBox.Show(Me, summary, Localization.Tr("Delete Pages"), MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Try
            DeletePagesInternal(pageNumbers)
        Catch ex As Exception
            MessageBox.Show(Me, Localization.Tr("Deleting pages failed:") & Environment.NewLine & Environment.NewLine & ex.Message,
                            Localization.Tr("Delete Pages"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
