' Rotates one PDF page by 90 degrees and inserts pages from another PDF, or from the open one,
' into the open document; both work by writing a new temporary PDF with iTextSharp and switching
' the viewer to it. Rotation updates the page's /Rotate entry and turns the page's editor objects
' with it, and turns them back if writing fails. Insertion first saves a snapshot that holds the
' current form values, comments and editor metadata, then copies pages from that snapshot and from
' the source into a new file. Annotations found in a source without editor metadata become editor
' objects on the inserted pages.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.CompilerServices
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.security
Imports Microsoft.Win32
Imports TorteNix.PdfiumViewer


Partial Public Class Form1
    Inherits Form

#Region "Rotate"
    ''' <summary>
    ''' Turns one object of the types handled here about the old page size, in bottom-left page
    ''' coordinates. Objects of other types are left unchanged. Sticky notes and stamps move only by
    ''' their centre, so their width and height are kept rather than swapped.
    ''' </summary>
    Private Shared Sub RotateNewerObject90(item As EditorObject, clockwise As Boolean, oldPageWidth As Single, oldPageHeight As Single)
        ' Maps a point through PageGeometry.RotateBottomLeftPoint using the page size from before
        ' the turn.
        Dim RotatePoint = Function(point As PointF) As PointF
                              Return If(clockwise, PageGeometry.RotateBottomLeftPoint(point.X, point.Y, True, oldPageWidth, oldPageHeight), PageGeometry.RotateBottomLeftPoint(point.X, point.Y, False, oldPageWidth, oldPageHeight))
                          End Function

        If TypeOf item Is StickyNoteObject Then
            Dim stickyNote = DirectCast(item, StickyNoteObject)
            Dim center = RotatePoint(New PointF(stickyNote.X + stickyNote.Width / 2, stickyNote.Y + stickyNote.Height / 2))
            stickyNote.X = center.X - stickyNote.Width / 2
            stickyNote.Y = center.Y - stickyNote.Height / 2
            Return
        End If
        If TypeOf item Is TextMarkupObject Then
            Dim markupObj As TextMarkupObject = DirectCast(item, TextMarkupObject)
            ' Both corners of each rectangle are turned and then normalized, because after a
            ' quarter turn the old top-left corner is no longer the top-left corner.
            markupObj.Rects = markupObj.Rects.Select(Function(r)
                                                         Dim tl = RotatePoint(New PointF(r.Left, r.Top))
                                                         Dim br = RotatePoint(New PointF(r.Right, r.Bottom))
                                                         Return PageGeometry.NormalizeRect(tl.X, tl.Y, br.X, br.Y)
                                                     End Function).ToList()
            markupObj.UpdateBounds()
            Return
        End If
        If TypeOf item Is DimensionObject Then
            Dim [dim] As DimensionObject = DirectCast(item, DimensionObject)
            Dim normal = [dim].Direction()
            ' Takes a point on the dimension line by moving Offset along the perpendicular of
            ' Direction from P1. This must be read before P1 changes, because the new offset is
            ' measured from the turned point and not from the stored value.
            Dim ptOnLine = New PointF([dim].P1X - normal.Y * [dim].Offset, [dim].P1Y + normal.X * [dim].Offset)
            Dim np1 = RotatePoint(New PointF([dim].P1X, [dim].P1Y))
            Dim np2 = RotatePoint(New PointF([dim].P2X, [dim].P2Y))
            Dim newLinePt = RotatePoint(ptOnLine)
            [dim].P1X = np1.X : [dim].P1Y = np1.Y
            [dim].P2X = np2.X : [dim].P2Y = np2.Y
            ' A horizontal dimension becomes vertical and the reverse; any other orientation value
            ' is kept unchanged.
            If [dim].Orientation = "Horizontal" Then
                [dim].Orientation = "Vertical"
            ElseIf [dim].Orientation = "Vertical" Then
                [dim].Orientation = "Horizontal"
            End If
            ' Runs after both points and the orientation are updated, so OffsetForPoint measures
            ' the turned line point against the new geometry.
            [dim].Offset = [dim].OffsetForPoint(newLinePt)
            [dim].UpdateBounds()
            Return
        End If
        If TypeOf item Is MeasureObject Then
            Dim m = DirectCast(item, MeasureObject)
            m.Points = m.Points.Select(Function(p) RotatePoint(p)).ToList()
            ' Adds 90 for clockwise and 270 for counter-clockwise, which equals minus 90. For
            ' example, a normalized 300 turned clockwise gives 390 Mod 360 = 30.
            m.TextRotation = (m.NormalizedTextRotation() + If(clockwise, 90, 270)) Mod 360
            m.UpdateBounds()
            Return
        End If
        If TypeOf item Is StampObject Then
            Dim s = DirectCast(item, StampObject)
            Dim center = RotatePoint(New PointF(s.X + s.Width / 2, s.Y + s.Height / 2))
            s.X = center.X - s.Width / 2
            s.Y = center.Y - s.Height / 2
            ' Visual Basic Mod keeps the sign of the dividend, so the extra +360 and second Mod
            ' keep the result in 0 to 360. For example, -400 turned clockwise gives -310, then 50,
            ' then 50.
            s.Rotation = ((s.Rotation + If(clockwise, 90.0F, 270.0F)) Mod 360.0F + 360.0F) Mod 360.0F
        End If
    End Sub

    ''' <summary>
    ''' Turns every editor object on one page by a quarter turn, using the page size from before the
    ''' turn. After the turn the page width and height trade places, so clamping passes the old
    ''' height as the width and the old width as the height.
    ''' </summary>
    Private Sub RotateEditorObjects90(pageIndex As Integer, oldPageWidth As Single, oldPageHeight As Single, clockwise As Boolean)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        Dim _rotateEditorPage = editorManager.Document.GetPage(pageIndex)
        If _rotateEditorPage Is Nothing Then Return

        ' 270 stands for a counter-clockwise quarter turn, so that the sum stays positive before
        ' Mod 360.
        Dim _pageRotationDelta As Integer = If(clockwise, 90, 270)

        For Each obj In _rotateEditorPage.Objects
            If TypeOf obj Is NoteObject Then
                Dim n As NoteObject = DirectCast(obj, NoteObject)
                ' Notes, text and images go through the top-left rectangle helper, while
                ' rectangles further down use the bottom-left one. Each type is handled in the
                ' coordinate convention of its own helper.
                Dim newRect As RectangleF = PageGeometry.ClampToPage(PageGeometry.RotateTopLeftRect(n.X, n.Y, n.Width, n.Height, clockwise, oldPageWidth, oldPageHeight), oldPageHeight, oldPageWidth)
                n.X = newRect.X
                n.Y = newRect.Y
                n.Width = newRect.Width
                n.Height = newRect.Height
                ' Besides its position, the object's own rotation advances by the same quarter
                ' turn, so its content keeps its direction relative to the page.
                n.Rotation = (n.Rotation + _pageRotationDelta) Mod 360
            ElseIf TypeOf obj Is TextObject Then  ' Text objects
                Dim t As TextObject = DirectCast(obj, TextObject)
                Dim newRect As RectangleF = PageGeometry.ClampToPage(PageGeometry.RotateTopLeftRect(t.X, t.Y, t.Width, t.Height, clockwise, oldPageWidth, oldPageHeight), oldPageHeight, oldPageWidth)
                t.X = newRect.X
                t.Y = newRect.Y
                t.Width = newRect.Width
                t.Height = newRect.Height
                t.Rotation = (t.Rotation + _pageRotationDelta) Mod 360
            ElseIf TypeOf obj Is ImageObject Then  ' Image objects
                Dim i As ImageObject = DirectCast(obj, ImageObject)
                Dim newRect As RectangleF = PageGeometry.ClampToPage(PageGeometry.RotateTopLeftRect(i.X, i.Y, i.Width, i.Height, clockwise, oldPageWidth, oldPageHeight), oldPageHeight, oldPageWidth)
                i.X = newRect.X
                i.Y = newRect.Y
                i.Width = newRect.Width
                i.Height = newRect.Height
                i.Rotation = (i.Rotation + _pageRotationDelta) Mod 360
            ElseIf TypeOf obj Is RectangleObject Then
                Dim r As RectangleObject = DirectCast(obj, RectangleObject)
                Dim newRect As RectangleF = PageGeometry.ClampToPage(PageGeometry.RotateBottomLeftRect(r.X, r.Y, r.Width, r.Height, clockwise, oldPageWidth, oldPageHeight), oldPageHeight, oldPageWidth)
                r.X = newRect.X
                r.Y = newRect.Y
                r.Width = newRect.Width
                r.Height = newRect.Height
            ElseIf TypeOf obj Is ArrowObject Then
                Dim arr As ArrowObject = DirectCast(obj, ArrowObject)
                ' Only the arrow's end point is moved and clamped here.
                Dim newEnd As PointF = PageGeometry.ClampPointToPage(PageGeometry.RotateBottomLeftPoint(arr.EndX, arr.EndY, clockwise, oldPageWidth, oldPageHeight), oldPageHeight, oldPageWidth)
                arr.EndX = newEnd.X
                arr.EndY = newEnd.Y
            ElseIf TypeOf obj Is InkObject Then
                Dim ink As InkObject = DirectCast(obj, InkObject)
                ' Builds new stroke lists and assigns them to Strokes, instead of changing each
                ' point inside the existing lists.
                Dim rotatedStrokes As New List(Of List(Of PointF))()
                For Each stroke In ink.Strokes
                    Dim rotatedStroke As New List(Of PointF)(stroke.Count)
                    For Each p In stroke
                        rotatedStroke.Add(PageGeometry.RotateBottomLeftPoint(p.X, p.Y, clockwise, oldPageWidth, oldPageHeight))
                    Next
                    rotatedStrokes.Add(rotatedStroke)
                Next
                ink.Strokes = rotatedStrokes
            ElseIf TypeOf obj Is LineObject Then  ' Line objects
                Dim line As LineObject = DirectCast(obj, LineObject)
                ' Line endpoints are turned without clamping, unlike the rectangle-based objects
                ' above.
                Dim newStart As PointF = PageGeometry.RotateBottomLeftPoint(line.StartX, line.StartY, clockwise, oldPageWidth, oldPageHeight)
                Dim newEnd As PointF = PageGeometry.RotateBottomLeftPoint(line.EndX, line.EndY, clockwise, oldPageWidth, oldPageHeight)
                line.StartX = newStart.X
                line.StartY = newStart.Y
                line.EndX = newEnd.X
                line.EndY = newEnd.Y
            ElseIf TypeOf obj Is FreeArrowObject Then
                Dim freeArrow As FreeArrowObject = DirectCast(obj, FreeArrowObject)
                Dim newStart As PointF = PageGeometry.RotateBottomLeftPoint(freeArrow.StartX, freeArrow.StartY, clockwise, oldPageWidth, oldPageHeight)
                Dim newEnd As PointF = PageGeometry.RotateBottomLeftPoint(freeArrow.EndX, freeArrow.EndY, clockwise, oldPageWidth, oldPageHeight)
                freeArrow.StartX = newStart.X
                freeArrow.StartY = newStart.Y
                freeArrow.EndX = newEnd.X
                freeArrow.EndY = newEnd.Y
            Else
                ' Any type not matched above goes to RotateNewerObject90.
                Form1.RotateNewerObject90(obj, clockwise, oldPageWidth, oldPageHeight)
            End If
        Next

        ' Marked as modified even when the page has no objects, because the page itself has been
        ' turned.
        editorManager.Document.IsModified = True
    End Sub

    ''' <summary>
    ''' Turns one page, given as a zero-based index, by 90 degrees. It writes a new PDF with the
    ''' changed /Rotate entry, reloads the renderer and editor from that file, and keeps the scroll
    ''' position through the captured anchor.
    ''' </summary>
    Private Sub RotatePageInternal(pageIndex As Integer, clockwise As Boolean)
        If String.IsNullOrWhiteSpace(currentFilePath) Then Return
        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then Return
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return

        ' Captured before anything is reloaded, so the viewer can return to the same place after
        ' it switches to the new file.
        Dim _anchor As ContinuousPdfViewer.ViewAnchor? = If(continuousViewer Is Nothing, CType(Nothing, ContinuousPdfViewer.ViewAnchor?), continuousViewer.CaptureViewAnchor())
        ' A GUID in "N" format makes each temporary file name unique within the session folder.
        Dim _tempPath As String = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_rotate_" & Guid.NewGuid().ToString("N") & ".pdf")

        Dim _reader As iTextSharp.text.pdf.PdfReader = Nothing
        Dim _stamper As iTextSharp.text.pdf.PdfStamper = Nothing
        Dim _oldPageWidth As Single = 0
        Dim _oldPageHeight As Single = 0
        Dim _objectsRotated As Boolean = False

        Try
            Dim oldPageSize = pdfRenderer.GetPageSize(pageIndex)
            _oldPageWidth = oldPageSize.Width
            _oldPageHeight = oldPageSize.Height

            Dim sourcePdf = GetActivePdfPath()


            _reader = New iTextSharp.text.pdf.PdfReader(sourcePdf)

            ' Editor metadata is removed from the reader and written again below from the current
            ' editor state, so the new file does not hold stale object data.
            metadataStore.RemoveEditorMetadata(_reader)

            Using _output As New IO.FileStream(_tempPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                _stamper = New PdfStamper(_reader, _output)
                ' With RotateContents off, iTextSharp does not add its own rotation to the new
                ' content it writes on rotated pages, so the form values and comments written
                ' below are not turned a second time.
                _stamper.RotateContents = False
                ' iTextSharp numbers pages from 1, while this form uses zero-based indexes.
                Dim page_index As Integer = pageIndex + 1

                Dim _pageDict As iTextSharp.text.pdf.PdfDictionary = _reader.GetPageN(page_index)
                Dim _existingRotation As Integer = _reader.GetPageRotation(page_index)
                Dim _newRotation As Integer

                If clockwise Then
                    ' For example, an existing rotation of 270 turned clockwise gives 0.
                    _newRotation = (_existingRotation + 90) Mod 360
                    RotateEditorObjectsClockwise90(pageIndex, _oldPageWidth, _oldPageHeight)
                Else
                    _newRotation = (_existingRotation + 270) Mod 360
                    RotateEditorObjectsCounterClockwise90(pageIndex, _oldPageWidth, _oldPageHeight)
                End If
                ' Set right after the objects turn, so that if a later step fails the Catch block
                ' knows to turn them back.
                _objectsRotated = True

                _pageDict.Put(iTextSharp.text.pdf.PdfName.Rotate, New iTextSharp.text.pdf.PdfNumber(_newRotation))

                ApplyFormValuesToStamper(_stamper)

                ApplyCommentsToStamper(_stamper)

                ' Runs after the objects are turned, so the editorManager passed in already holds
                ' the new positions.
                metadataStore.AddMetadataToStamper(_stamper, editorManager)

                _stamper.Close()
                ' Set to Nothing after closing, so the Catch block does not close the stamper a
                ' second time.
                _stamper = Nothing
            End Using

            _reader.Close()
            _reader = Nothing

            ' The viewer and renderer let go of the current document before the working PDF is
            ' switched to the new file.
            If continuousViewer IsNot Nothing Then continuousViewer.ClearDocument()

            If pdfRenderer IsNot Nothing Then pdfRenderer.Close()

            SetWorkingPdf(_tempPath)
            ' From here on, the new file is the working PDF. Clearing these keeps a later failure
            ' from turning the objects back or deleting the file now in use.
            _objectsRotated = False
            _tempPath = String.Empty

            If pdfRenderer Is Nothing Then pdfRenderer = New PdfiumRenderer()

            If Not pdfRenderer.Open(workingPdfPath) Then Throw New InvalidOperationException(Localization.Tr("The rotated PDF file could not be reopened."))

            ' Rebuilds the editor document for the reopened renderer; the objects are then loaded
            ' again from the metadata written above.
            editorManager.NewDocument(currentFilePath, pdfRenderer)

            metadataStore.LoadFromPdf(workingPdfPath, editorManager)

            If continuousViewer IsNot Nothing Then
                ' BeginDocumentReload is paired with RefreshAfterDocumentReload here, or with
                ' EndDocumentReload in the Catch block if anything fails.
                continuousViewer.BeginDocumentReload()

                continuousViewer.LoadDocument(pdfRenderer, editorManager)

                continuousViewer.RefreshAfterDocumentReload(pageIndex, _anchor)
            End If

            currentPageIndex = pageIndex

            SetEditorTool(EditorTool.Select, False)

            structuralDocumentModified = True

            editorManager.Document.IsModified = True

            UpdateFormTitle()

        Catch ex As Exception

            If continuousViewer IsNot Nothing Then continuousViewer.EndDocumentReload()

            Try
                If _stamper IsNot Nothing Then _stamper.Close()
            Catch
            End Try

            Try
                If _reader IsNot Nothing Then _reader.Close()
            Catch
            End Try

            ' The page keeps its old rotation, so the editor objects are turned back to match it.
            If _objectsRotated Then
                Try
                    If clockwise Then
                        ' The objects are now in the turned frame, so width and height are passed
                        ' swapped to turn them back about the turned page size.
                        RotateEditorObjectsCounterClockwise90(pageIndex, _oldPageHeight, _oldPageWidth)
                    Else
                        RotateEditorObjectsClockwise90(pageIndex, _oldPageHeight, _oldPageWidth)
                    End If
                Catch
                End Try
            End If

            ' When the failure came after the switch, _tempPath is empty and File.Exists returns
            ' False, so the file in use is never deleted.
            If File.Exists(_tempPath) Then
                Try
                    File.Delete(_tempPath)
                Catch
                End Try
            End If

            MessageBox.Show(Localization.Tr("Rotation failed:") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Rotate"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Insert pages"

    ''' <summary>
    ''' Turns text such as "3, 1-3, 5" into one-based page numbers in order of first appearance,
    ''' without repeats. With a page count of 5, that example gives 3, 1, 2, 5. Empty text gives an
    ''' empty list. A part such as "-2" splits into an empty bound and fails to parse. A number
    ''' outside 1 to pageCount throws ArgumentOutOfRangeException, and a reversed range throws
    ''' FormatException.
    ''' </summary>
    Private Function ParsePageSelection(pageText As String, pageCount As Integer) As List(Of Integer)
        Dim pages As New List(Of Integer)()
        If String.IsNullOrWhiteSpace(pageText) Then
            Return pages
        End If

        Dim parts = pageText.Split(","c)

        For Each part In parts
            Dim value = part.Trim()
            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If

            If value.Contains("-"c) Then
                Dim bounds = value.Split("-"c)
                ' A part with more than one dash, such as "1-2-3", is rejected as a whole rather
                ' than partly used.
                If bounds.Length <> 2 Then
                    Throw New FormatException(Localization.Tr("Invalid page range: ") & value)
                End If

                Dim firstPage As Integer
                If Not Integer.TryParse(bounds(0).Trim(), firstPage) Then
                    Throw New FormatException(Localization.Tr("Invalid page number: ") & bounds(0))
                End If

                Dim lastPage As Integer
                If Not Integer.TryParse(bounds(1).Trim(), lastPage) Then
                    Throw New FormatException(Localization.Tr("Invalid page number: ") & bounds(1))
                End If

                If firstPage < 1 OrElse firstPage > pageCount OrElse lastPage < 1 OrElse lastPage > pageCount Then
                    Throw New ArgumentOutOfRangeException("pageText", Localization.Tr("A page number is outside the document."))
                End If
                If firstPage > lastPage Then
                    Throw New FormatException(Localization.Tr("The first page number of a range may not be higher than the last."))
                End If

                For page = firstPage To lastPage
                    If Not pages.Contains(page) Then pages.Add(page)
                Next
            Else
                Dim page As Integer
                If Not Integer.TryParse(value, page) Then
                    Throw New FormatException(Localization.Tr("Invalid page number: ") & value)
                End If

                If page < 1 OrElse page > pageCount Then Throw New ArgumentOutOfRangeException("pageText", Localization.Tr("Page ") & page.ToString() & Localization.Tr(" does not exist."))

                If Not pages.Contains(page) Then pages.Add(page)
            End If
        Next

        Return pages
    End Function

    ''' <summary>
    ''' Asks the user where to insert and what to insert, then adds either a blank page or pages
    ''' from a PDF. Any exception, including page selection parse errors, ends in a message box and
    ''' not in a crash.
    ''' </summary>
    Private Sub InsertPages()
        If Not EnsureCanEdit("Inserting pages") Then Return
        If String.IsNullOrWhiteSpace(currentFilePath) Then Return
        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then Return
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return

        Dim targetPageCount As Integer = editorManager.Document.Pages.Count
        If targetPageCount <= 0 Then Return

        Dim currentPage As Integer = currentPageIndex
        ' The continuous viewer's active page takes priority over currentPageIndex. It is then
        ' clamped into the existing pages, and passed to the dialog as a one-based number.
        If continuousViewer IsNot Nothing Then currentPage = continuousViewer.ActivePageIndex
        If currentPage < 0 Then currentPage = 0
        If currentPage >= targetPageCount Then currentPage = targetPageCount - 1

        Using insertForm As New InsertPagesForm(targetPageCount, currentPage + 1)
            If insertForm.ShowDialog(Me) <> DialogResult.OK Then Return

            ' InsertPageIndex counts the existing pages that stay before the insertion. So 0
            ' inserts before the first page and targetPageCount appends after the last.
            Dim insertIndex = insertForm.InsertPageIndex
            If insertIndex < 0 Then insertIndex = 0
            If insertIndex > targetPageCount Then insertIndex = targetPageCount

            Try
                If insertForm.InsertBlankPage Then
                    InsertBlankPageInternal(insertIndex, currentPage)
                Else
                    InsertPdfPagesInternal(insertForm.SourcePdfPath, insertForm.SourcePageSelection, insertIndex)
                End If
            Catch ex As Exception
                MessageBox.Show(Me, Localization.Tr("Inserting pages failed:") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Insert Pages"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes the active PDF, with its current form values, comments and editor metadata, to a new
    ''' temporary file and returns its path; the caller must delete that file. If this fails, the
    ''' partial file is deleted and the exception is thrown again.
    ''' </summary>
    Private Function CreateEditableDocumentSnapshot() As String
        Dim snapshotPath = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_insert_snapshot_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            Dim sourcePdf = GetActivePdfPath()
            reader = New PdfReader(sourcePdf)

            metadataStore.RemoveEditorMetadata(reader)

            Using output As New FileStream(snapshotPath, FileMode.Create, FileAccess.Write, FileShare.None)
                stamper = New PdfStamper(reader, output)
                stamper.RotateContents = False

                ApplyFormValuesToStamper(stamper)
                ApplyCommentsToStamper(stamper)

                metadataStore.AddMetadataToStamper(stamper, editorManager)

                stamper.Close()
                stamper = Nothing
            End Using

            reader.Close()
            reader = Nothing

            Return snapshotPath

        Catch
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

            If File.Exists(snapshotPath) Then
                Try
                    File.Delete(snapshotPath)
                Catch
                End Try
            End If

            ' A plain Throw passes on the original exception with its stack trace after cleanup.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Collects the source PDF's annotations as editor objects, with notes kept separately. Returns
    ''' Nothing and writes no cleaned file when nothing is found. Otherwise it writes a copy without
    ''' those annotations, so the copied pages do not also carry the annotations that are added
    ''' again as editor objects.
    ''' </summary>
    Private Function ImportSourceAnnotations(sourcePdfPath As String, cleanedPdfPath As String) As ImportedSourceObjects
        Dim importer As New PdfAnnotationImporter()
        Dim imported As New ImportedSourceObjects()

        imported.Objects.AddRange(importer.ImportRectangles(sourcePdfPath))
        imported.Objects.AddRange(importer.ImportLines(sourcePdfPath))
        imported.Objects.AddRange(importer.ImportInks(sourcePdfPath))
        imported.Objects.AddRange(importer.ImportFreeArrows(sourcePdfPath))
        imported.Objects.AddRange(importer.ImportTexts(sourcePdfPath))
        imported.Notes.AddRange(importer.ImportNotes(sourcePdfPath))
        imported.Objects.AddRange(importer.ImportImages(sourcePdfPath))

        If imported.IsEmpty Then Return Nothing

        importer.CreatePdfWithoutImportedAnnotations(sourcePdfPath, cleanedPdfPath)
        Return imported
    End Function

    ''' <summary>
    ''' Moves imported objects onto their inserted pages. An object's zero-based source page plus
    ''' one is looked up in sourcePages, and its position there is added to insertIndex. For
    ''' example, with sourcePages [4, 2] and insertIndex 3, an object on source index 1 (page 2)
    ''' lands on page index 4. Objects on pages that were not selected are skipped.
    ''' </summary>
    Private Sub AddImportedSourceObjects(imported As ImportedSourceObjects, sourcePages As List(Of Integer), insertIndex As Integer)
        If imported Is Nothing OrElse editorManager Is Nothing Then Return

        Dim affectedPages As New HashSet(Of Integer)()

        For Each obj In imported.Objects
            ' ParsePageSelection removes repeats, so IndexOf finds the single slot of each
            ' selected page.
            Dim newPage = sourcePages.IndexOf(obj.PageIndex + 1)
            If newPage < 0 Then Continue For

            obj.PageIndex = insertIndex + newPage
            editorManager.AddObject(obj)
            affectedPages.Add(obj.PageIndex)
        Next

        For Each importedNote In imported.Notes
            ' A note is added only with both its note and arrow parts, through AddNoteWithArrow.
            If importedNote Is Nothing OrElse importedNote.Note Is Nothing OrElse importedNote.Arrow Is Nothing Then Continue For

            Dim newPage = sourcePages.IndexOf(importedNote.Note.PageIndex + 1)
            If newPage < 0 Then Continue For

            importedNote.Note.PageIndex = insertIndex + newPage
            editorManager.AddNoteWithArrow(importedNote.Note, importedNote.Arrow)
            affectedPages.Add(importedNote.Note.PageIndex)
        Next

        ' Only pages that received objects are redrawn.
        If continuousViewer IsNot Nothing Then
            For Each pageIndex In affectedPages
                continuousViewer.RefreshEditorObjects(pageIndex)
            Next
        End If

        editorManager.Document.IsModified = True
    End Sub

    ''' <summary>
    ''' Builds a new PDF from the first insertIndex pages of the snapshot, then the selected source
    ''' pages in selection order, then the remaining snapshot pages. For example, with 5 pages,
    ''' insertIndex 2 and selection "4,2", the order is T1, T2, S4, S2, T3, T4, T5. The current PDF
    ''' is then replaced with this new file.
    ''' </summary>
    Private Sub InsertPdfPagesInternal(sourcePdfPath As String, sourcePageSelection As String, insertIndex As Integer)
        If String.IsNullOrWhiteSpace(sourcePdfPath) Then
            Throw New ArgumentException(Localization.Tr("No source PDF has been selected."))
        End If
        If Not File.Exists(sourcePdfPath) Then
            Throw New FileNotFoundException(Localization.Tr("The source PDF does not exist."), sourcePdfPath)
        End If

        Dim currentFullPath = IO.Path.GetFullPath(currentFilePath)
        Dim sourceFullPath = IO.Path.GetFullPath(sourcePdfPath)
        Dim editableSnapshotPath As String = Nothing
        Dim importSourcePath As String = Nothing
        Dim tempPdfPath = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_insert_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim cleanedSourcePath = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_insertsrc_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim importedObjects As ImportedSourceObjects = Nothing
        Dim targetPdfReader As PdfReader = Nothing
        Dim sourcePdfReader As PdfReader = Nothing
        Dim output As FileStream = Nothing
        Dim pdfDocument As iTextSharp.text.Document = Nothing
        Dim copy As PdfCopy = Nothing

        Try
            editableSnapshotPath = CreateEditableDocumentSnapshot()
            ' Paths are compared in full and without regard to case. When the open file is
            ' inserted into itself, the snapshot is used as the source, so its pages include the
            ' current unsaved edits.
            importSourcePath = If(String.Equals(currentFullPath, sourceFullPath, StringComparison.OrdinalIgnoreCase), editableSnapshotPath, sourcePdfPath)
            ' Annotations are imported only from an outside source without editor metadata; a file
            ' that already holds editor metadata is copied as it is.
            If Not String.Equals(importSourcePath, editableSnapshotPath, StringComparison.OrdinalIgnoreCase) AndAlso Not metadataStore.ContainsQuataviaMetadata(importSourcePath) Then
                importedObjects = ImportSourceAnnotations(importSourcePath, cleanedSourcePath)
                If importedObjects IsNot Nothing Then importSourcePath = cleanedSourcePath
            End If

            targetPdfReader = New PdfReader(editableSnapshotPath)
            sourcePdfReader = New PdfReader(importSourcePath)

            Dim sourcePages As List(Of Integer)
            ' The keywords "all" and "alle" select every source page; any other text is parsed as
            ' a page list.
            If sourcePageSelection.Trim().Equals("all", StringComparison.OrdinalIgnoreCase) OrElse sourcePageSelection.Trim().Equals("alle", StringComparison.OrdinalIgnoreCase) Then
                sourcePages = New List(Of Integer)()
                For page = 1 To sourcePdfReader.NumberOfPages
                    sourcePages.Add(page)
                Next
            Else
                sourcePages = ParsePageSelection(sourcePageSelection, sourcePdfReader.NumberOfPages)
            End If

            If sourcePages.Count = 0 Then
                Throw New InvalidOperationException(Localization.Tr("No source pages have been selected."))
            End If

            output = New FileStream(tempPdfPath, FileMode.Create, FileAccess.Write, FileShare.None)
            pdfDocument = New iTextSharp.text.Document()
            copy = New PdfCopy(pdfDocument, output)
            ' PdfCopy needs the document opened before any page is added.
            pdfDocument.Open()

            For page = 1 To insertIndex
                copy.AddPage(copy.GetImportedPage(targetPdfReader, page))
            Next

            For Each page In sourcePages
                copy.AddPage(copy.GetImportedPage(sourcePdfReader, page))
            Next

            For page = insertIndex + 1 To targetPdfReader.NumberOfPages
                copy.AddPage(copy.GetImportedPage(targetPdfReader, page))
            Next

            ' The document is closed before the stream, and fields are set to Nothing so the
            ' Finally block skips them. The readers are closed before the current PDF is replaced.
            pdfDocument.Close()
            pdfDocument = Nothing
            copy = Nothing
            output.Close()
            output = Nothing
            targetPdfReader.Close()
            targetPdfReader = Nothing
            sourcePdfReader.Close()
            sourcePdfReader = Nothing

            ReplaceCurrentPdfAfterPageChange(tempPdfPath, insertIndex)
            ' The undo history is cleared once the page structure has changed, so no undo step
            ' spans the insertion.
            If undoRedoManager IsNot Nothing Then undoRedoManager.Clear()

            If importedObjects IsNot Nothing Then
                ' Runs after the replacement, so the new page indexes refer to the document that
                ' now holds the inserted pages.
                AddImportedSourceObjects(importedObjects, sourcePages, insertIndex)
            End If
        Finally
            If pdfDocument IsNot Nothing Then
                Try
                    pdfDocument.Close()
                Catch
                End Try
            End If

            If output IsNot Nothing Then
                Try
                    output.Close()
                Catch
                End Try
            End If

            If targetPdfReader IsNot Nothing Then
                Try
                    targetPdfReader.Close()
                Catch
                End Try
            End If

            If sourcePdfReader IsNot Nothing Then
                Try
                    sourcePdfReader.Close()
                Catch
                End Try
            End If

            ' The temporary result is deleted on success as well, so
            ' ReplaceCurrentPdfAfterPageChange must not depend on this file remaining afterwards.
            If File.Exists(tempPdfPath) Then
                Try
                    File.Delete(tempPdfPath)
                Catch
                End Try
            End If

            If File.Exists(cleanedSourcePath) Then
                Try
                    File.Delete(cleanedSourcePath)
                Catch
                End Try
            End If

            If Not String.IsNullOrWhiteSpace(editableSnapshotPath) AndAlso File.Exists(editableSnapshotPath) Then
                Try
                    File.Delete(editableSnapshotPath)
                Catch
                End Try
            End If
        End Try
    End Sub

#End Region

End Class
