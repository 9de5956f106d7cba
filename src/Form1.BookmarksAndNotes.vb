' Edits the PDF outline (bookmarks) and handles the note-and-arrow editing, document creation,
' closing and start-screen parts of the main form. Bookmark edits from the navigation panel go
' through RewriteActivePdf: it opens the working file with iTextSharp, lets WriteBookmarks rebuild
' the outline tree through the recursive WriteOutlineLevel and CreateDestination, and writes the
' result to a temporary file. ReloadWorkingPdf then reopens the renderer and viewer on that file
' and reloads navigation. Note and arrow changes reported by the continuous viewer become commands
' pushed onto undoRedoManager. Each command carries a callback that repaints the affected page
' after undo or redo. The handlers share state with the rest of the form through editorManager,
' currentPageIndex and the selection fields.
Option Strict On
Option Explicit On

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports PDFiumCore
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.Versioning
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Implements IMessageFilter

    ''' <summary>
    ''' PDF name keys for outline dictionaries and name trees, created once and shared by the static
    ''' outline writers below.
    ''' </summary>
    Private Shared ReadOnly NameOutlines As New PdfName("Outlines")
    Private Shared ReadOnly NameFirst As New PdfName("First")
    Private Shared ReadOnly NameLast As New PdfName("Last")
    Private Shared ReadOnly NameNext As New PdfName("Next")
    Private Shared ReadOnly NamePrev As New PdfName("Prev")
    Private Shared ReadOnly NameParent As New PdfName("Parent")
    Private Shared ReadOnly NameCount As New PdfName("Count")
    Private Shared ReadOnly NameTitle As New PdfName("Title")
    Private Shared ReadOnly NameDest As New PdfName("Dest")
    Private Shared ReadOnly NameA As New PdfName("A")
    Private Shared ReadOnly NameNames As New PdfName("Names")
    Private Shared ReadOnly NameKids As New PdfName("Kids")
    Private Shared ReadOnly NameType As New PdfName("Type")
    Private Shared ReadOnly NameXYZ As New PdfName("XYZ")
    Private Shared ReadOnly NameFit As New PdfName("Fit")
    Private Shared ReadOnly NameC As New PdfName("C")
    Private Shared ReadOnly NameF As New PdfName("F")
    Private Shared ReadOnly NameSE As New PdfName("SE")

    ''' <summary>
    ''' Searches a PDF name tree depth-first and returns the direct object of the first key whose
    ''' Unicode text equals wanted, or Nothing. Leaf nodes hold a flat Names array of key/value
    ''' pairs, and intermediate nodes hold Kids. The depth limit of 32 stops a cyclic or deeply
    ''' nested tree from recursing without end.
    ''' </summary>
    Private Shared Function FindInNameTree(node As PdfDictionary, wanted As String, depth As Integer) As PdfObject
        If node Is Nothing OrElse depth > 32 Then Return Nothing
        Dim names = node.GetAsArray(NameNames)
        If names IsNot Nothing Then
            ' The bound Size - 2 with step 2 visits only complete pairs. With Size 5, i takes 0
            ' and 2, checking pairs (0,1) and (2,3), and the unpaired entry 4 is skipped.
            For i = 0 To names.Size - 2 Step 2
                Dim keyName = names.GetAsString(i)
                ' A key that is not a PDF string makes GetAsString return Nothing, so that entry
                ' is skipped rather than compared.
                If keyName IsNot Nothing AndAlso keyName.ToUnicodeString() = wanted Then
                    Return names.GetDirectObject(i + 1)
                End If
            Next
        End If
        Dim kids = node.GetAsArray(NameKids)
        If kids IsNot Nothing Then
            For i = 0 To kids.Size - 1
                ' Kids are searched in array order and the first hit wins. A kid that is not a
                ' dictionary reaches the Nothing guard at the top and yields no result.
                Dim found = FindInNameTree(kids.GetAsDict(i), wanted, depth + 1)
                If found IsNot Nothing Then Return found
            Next
        End If
        Return Nothing
    End Function

    Private Sub NavigationPanel_BookmarkActivated(item As BookmarkItem)
        ' Scroll to the exact spot and mirror the page into the current page
        ' index so follow-up actions act on the bookmarked page.
        If item Is Nothing OrElse continuousViewer Is Nothing Then Return
        ' A bookmark whose page index falls outside the viewer's current page count is ignored, so
        ' no scroll is attempted.
        If item.PageIndex < 0 OrElse item.PageIndex >= continuousViewer.PageCount Then Return
        continuousViewer.ScrollToPageTop(item.PageIndex, item.VisualTop)
        currentPageIndex = item.PageIndex
    End Sub

    ''' <summary>
    ''' Builds the right-click menu for a page. fraction is multiplied by the page height to get the
    ''' cursor's distance from the page top, so it is the vertical cursor position as a share of the
    ''' page.
    ''' </summary>
    Private Sub ShowPageContextMenu(pageIndex As Integer, fraction As Single, screenPoint As Point)
        If Not IsDocumentOpen() OrElse navigationPanel Is Nothing OrElse pdfRenderer Is Nothing Then Return

        ' targetTop sits 12 units above the cursor and is clamped at zero. For example, fraction
        ' 0.5 on a 792-unit page gives 396 - 12 = 384, while fraction 0.01 gives 7.92 - 12, which
        ' is clamped to 0.
        Dim pageHeight = pdfRenderer.GetPageSize(pageIndex).Height
        ' Capture the cursor position in PDF user space now, so every menu
        ' action targets the exact spot inside the page.
        Dim targetTop = Math.Max(0.0F, fraction * pageHeight - 12.0F)

        ' Focus the target page so the tab mutation acts on the page
        ' the cursor is over.
        Dim refreshTabs As System.Action(Of System.Action) =
            New System.Action(Of System.Action)(Sub(changeAction)
                                                    ' The bookmark change runs first, and
                                                    ' currentPageIndex is set to the clicked page only
                                                    ' afterwards, so later actions use that page.
                                                    changeAction()
                                                    currentPageIndex = pageIndex
                                                End Sub)

        Dim menu As New ContextMenuStrip
        ' pageIndex and targetTop are captured by the lambdas, so the item uses the position where
        ' the menu opened, not where the cursor is when the item is clicked.
        menu.Items.Add(Localization.Pick("Add Bookmark Here", "Bladwijzer hier toevoegen"),
                       Nothing,
                       Sub(sender As Object, e As EventArgs)
                           refreshTabs(Sub() navigationPanel.AddBookmarkForPage(pageIndex, targetTop))
                       End Sub)
        ' Retargeting is offered only while the panel has a selected bookmark. The check is made
        ' once, when the menu is built.
        If navigationPanel.HasSelectedBookmark Then
            menu.Items.Add(Localization.Pick("Point Selected Bookmark Here",
                                             "Geselecteerde bladwijzer hierheen laten wijzen"),
                           Nothing,
                           Sub(sender As Object, e As EventArgs)
                               refreshTabs(Sub() navigationPanel.MoveSelectedBookmark(pageIndex, targetTop))
                           End Sub)
        End If

        ' Header and footer items appear only when the document already has a header/footer set,
        ' and both simply delegate to the existing dialogs.
        If documentHeaderFooter IsNot Nothing Then
            menu.Items.Add(New ToolStripSeparator)
            menu.Items.Add(Localization.Pick("Edit Header and Footer...",
                                             "Kop- en voettekst wijzigen..."),
                           Nothing,
                           Sub() AddHeaderFooter())
            menu.Items.Add(Localization.Pick("Remove Header and Footer",
                                             "Kop- en voettekst verwijderen"),
                           Nothing,
                           Sub() RemoveHeaderFooter())
        End If

        ' Repaint any temporary tab highlight once the menu closes.
        AddHandler menu.Closed,
            Sub(sender As Object, e As ToolStripDropDownClosedEventArgs)
                navigationPanel.ClearTemporaryHighlight()
            End Sub

        menu.Show(screenPoint)
    End Sub

    ''' <summary>
    ''' Builds an unsaved bookmark for what the viewer shows now. The position comes from a pending
    ''' bookmark target if one is set, otherwise from the viewer's top view location, and otherwise
    ''' from the active page with a NaN top. CreateDestination turns a NaN top into a whole-page
    ''' Fit. DestinationChanged is True, so WriteOutlineLevel always builds a fresh destination for
    ''' it instead of copying one from the file.
    ''' </summary>
    Private Function CreateBookmarkAtCurrentView() As BookmarkItem
        If continuousViewer Is Nothing OrElse Not IsDocumentOpen() Then Return Nothing

        Dim pageIndex As Integer = 0
        Dim visualTop As Single = 0.0F
        If pendingBookmarkPage >= 0 Then
            ' A bookmarked top that the async layout has not reached yet
            pageIndex = pendingBookmarkPage
            visualTop = pendingBookmarkTop
        ElseIf Not continuousViewer.GetTopViewLocation(pageIndex, visualTop) Then
            pageIndex = Math.Max(0, continuousViewer.ActivePageIndex)
            visualTop = Single.NaN
        End If

        ' The title number is one-based: page index 4 gives the title "Page 5", or its translated
        ' equivalent.
        Return New BookmarkItem With {
            .Title = Localization.Pick("Page ", "Pagina ") & (pageIndex + 1).ToString,
            .PageIndex = pageIndex,
            .VisualTop = visualTop,
            .DestinationChanged = True
        }
    End Function

    ''' <summary>
    ''' Ensures the navigation panel and its bookmarks tab are visible before adding, so the new
    ''' bookmark appears where the user can see and rename it.
    ''' </summary>
    Private Sub AddBookmarkFromShortcut()
        If navigationPanel Is Nothing OrElse Not IsDocumentOpen() Then Return
        If Not navigationPanel.Visible OrElse Not navigationPanel.ShowBookmarksTab Then
            navigationPanel.ShowBookmarksTab = True
            ApplyNavigationVisible(True, True)
        End If
        navigationPanel.AddBookmark(False)
    End Sub

    ''' <summary>
    ''' Writes the edited bookmark list into the PDF. When RewriteActivePdf returns False (no
    ''' document, missing file, stale navigation or a failed write), navigation is reloaded from the
    ''' file so the panel again shows what the PDF actually holds.
    ''' </summary>
    Private Sub NavigationPanel_BookmarksEdited(items As List(Of BookmarkItem))
        If Not IsDocumentOpen() Then Return
        If Not RewriteActivePdf(Sub(reader, stamper) WriteBookmarks(reader, stamper, items)) Then
            LoadNavigation(True)
        End If
    End Sub

    ' Rewrites the outline tree of the open document with the given bookmarks.
    Private Shared Sub WriteBookmarks(reader As PdfReader,
                                      stamper As PdfStamper,
                                      items As List(Of BookmarkItem))
        ' An empty or missing list removes the Outlines entry from the catalog entirely instead of
        ' writing an empty root.
        Dim catalog = reader.Catalog
        If items Is Nothing OrElse items.Count = 0 Then
            catalog.Remove(NameOutlines)
            Return
        End If

        Dim writer = stamper.Writer
        ' The root's reference is reserved before anything is written, because every top-level
        ' item needs it as its Parent.
        Dim rootRef = writer.PdfIndirectReference
        Dim rootDict As New PdfDictionary
        rootDict.Put(NameType, NameOutlines)
        ' WriteOutlineLevel adds all item dictionaries to the body and returns the number of
        ' visible entries, which becomes the root's Count.
        Dim visibleCount = WriteOutlineLevel(reader, writer, items, rootRef, rootDict)
        rootDict.Put(NameCount, New PdfNumber(visibleCount))
        ' The root dictionary is added only after its First and Last keys were set by
        ' WriteOutlineLevel, then linked from the catalog, which replaces any previous outline.
        writer.AddToBody(rootDict, rootRef)
        catalog.Put(NameOutlines, rootRef)
    End Sub

    ' Writes one level of bookmark items and returns the number of visible
    ' descendants at and below this level.
    Private Shared Function WriteOutlineLevel(reader As PdfReader,
                                              writer As PdfWriter,
                                              items As List(Of BookmarkItem),
                                              parentRef As PdfIndirectReference,
                                              parent As PdfDictionary) As Integer
        ' An empty level writes nothing and adds no First or Last keys to the parent, so a
        ' childless item gets no Count either.
        If items.Count = 0 Then Return 0

        ' References for all siblings are reserved up front, so each item can point Prev and Next
        ' at siblings that have not been written yet.
        Dim refs As New List(Of PdfIndirectReference)
        For index = 0 To items.Count - 1
            refs.Add(writer.PdfIndirectReference)
        Next
        parent.Put(NameFirst, refs(0))
        parent.Put(NameLast, refs(refs.Count - 1))

        Dim visibleCount = 0
        For index = 0 To items.Count - 1
            Dim item = items(index)
            Dim dict As New PdfDictionary
            ' The title is encoded as UnicodeBig (UTF-16 with byte order mark), so non-Latin text
            ' survives. A Nothing title becomes an empty string.
            dict.Put(NameTitle, New PdfString(If(item.Title, ""), "UnicodeBig"))
            dict.Put(NameParent, parentRef)
            If index > 0 Then dict.Put(NamePrev, refs(index - 1))
            If index < items.Count - 1 Then dict.Put(NameNext, refs(index + 1))

            Dim sourceDict As PdfDictionary = Nothing
            ' SourceNumber is the object number of the item this bookmark was read from. Zero or
            ' less means a new bookmark. A number that does not resolve to a dictionary leaves
            ' sourceDict as Nothing.
            If item.SourceNumber > 0 Then
                sourceDict = TryCast(reader.GetPdfObject(item.SourceNumber), PdfDictionary)
            End If
            If sourceDict IsNot Nothing Then
                ' Carry over keys the editor does not model (color, flags, style)
                For Each carryName In {NameC, NameF, NameSE}
                    If sourceDict.Contains(carryName) Then
                        dict.Put(carryName, sourceDict.Get(carryName))
                    End If
                Next
            End If

            ' The original Dest or A (action) entries are copied unchanged only when the user did
            ' not retarget the item and the source has one of them. Otherwise a new destination is
            ' built, but only for a page index that exists in the file. An out-of-range index
            ' leaves the item with no destination.
            Dim keptSource = sourceDict IsNot Nothing AndAlso
                             Not item.DestinationChanged AndAlso
                             (sourceDict.Contains(NameDest) OrElse sourceDict.Contains(NameA))
            If keptSource Then
                If sourceDict.Contains(NameDest) Then dict.Put(NameDest, sourceDict.Get(NameDest))
                If sourceDict.Contains(NameA) Then dict.Put(NameA, sourceDict.Get(NameA))
            ElseIf item.PageIndex >= 0 AndAlso item.PageIndex < reader.NumberOfPages Then
                dict.Put(NameDest, CreateDestination(reader, item))
            End If

            ' Children are written before this item's dictionary, with this item's reserved
            ' reference as their Parent. For example, an open item with child A (open, 3 children)
            ' and child B gets descendants = (1 + 3) + 1 = 5 and Count 5. Closed, it would get
            ' Count -5 and add only 1 to its own level.
            Dim descendants = WriteOutlineLevel(reader, writer, item.Children, refs(index), dict)
            If item.Children.Count > 0 Then
                ' A negative count tells viewers the subtree starts closed
                dict.Put(NameCount, New PdfNumber(If(item.IsOpen, descendants, -descendants)))
            End If

            ' The dictionary is added to the body only now, after First, Last and Count from the
            ' recursion were put into it.
            writer.AddToBody(dict, refs(index))
            visibleCount += 1
            If item.IsOpen Then visibleCount += descendants
        Next

        Return visibleCount
    End Function

    ''' <summary>
    ''' Builds an explicit destination array. iTextSharp page numbers are one-based, hence PageIndex
    ''' + 1.
    ''' </summary>
    Private Shared Function CreateDestination(reader As PdfReader, item As BookmarkItem) As PdfArray
        Dim pageNumber = item.PageIndex + 1
        Dim destination As New PdfArray
        destination.Add(reader.GetPageOrigRef(pageNumber))

        ' Preserve the visual spot inside the page instead of snapping to the
        ' page top; unrotated pages only, since the recorded Y is the visual
        ' top in unrotated page space.
        Dim cropBox = reader.GetCropBox(pageNumber)
        ' An XYZ destination takes the form [page /XYZ left top zoom], and the null left and zoom
        ' keep the reader's current values. PDF Y grows upward, so the top is the crop box top
        ' minus the visual offset. With a crop box top of 842 and VisualTop 100, the destination
        ' top is 742. A NaN top, a rotated page or a missing crop box falls back to Fit.
        If Not Single.IsNaN(item.VisualTop) AndAlso
           reader.GetPageRotation(pageNumber) = 0 AndAlso cropBox IsNot Nothing Then
            destination.Add(NameXYZ)
            destination.Add(New PdfNull)
            destination.Add(New PdfNumber(cropBox.Top - item.VisualTop))
            destination.Add(New PdfNull)
        Else
            destination.Add(NameFit)
        End If

        Return destination
    End Function

    ' Applies one full-document rewrite to the working PDF: writes the edited
    ' PDF with iTextSharp to a temporary file, then reopens the viewer on the
    ' result. Returns False when nothing ran or the rewrite failed.
    Private Function RewriteActivePdf(edit As Action(Of PdfReader, PdfStamper)) As Boolean
        ' The caller receives True only after both the write and the reload succeeded.
        If Not IsDocumentOpen() Then Return False

        Dim pdfPath = GetActivePdfPath()
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not File.Exists(pdfPath) Then Return False
        ' Only edit when the loaded navigation belongs to the active file;
        ' otherwise reload the navigation first.
        If GetNavigationFileKey(pdfPath) <> navigationLoadedKey Then
            LoadNavigation(True)
            Return False
        End If

        ' Each rewrite writes to a uniquely named file in the session folder, so it never
        ' overwrites the file the reader is reading.
        Dim sourcePath = Path.Combine(QuataviaTemp.SessionFolder, "quatavia_nav_" & Guid.NewGuid.ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Cursor = Cursors.WaitCursor
        Try
            reader = New PdfReader(pdfPath)
            Using output As New FileStream(sourcePath, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim stamper As New PdfStamper(reader, output)
                ' RotateContents = False stops the stamper from adjusting content it adds to
                ' rotated pages. Only catalog-level changes such as the outline are made here.
                stamper.RotateContents = False
                edit(reader, stamper)
                ' The stamper must be closed while the stream is still open, because closing it
                ' writes the finished PDF. Only then does the Using block dispose the stream.
                stamper.Close()
            End Using
            ' The reader is closed and cleared before the reload, which releases the source file,
            ' and the Finally block then does not close it a second time.
            reader.Close()
            reader = Nothing

            ' Reopen with fresh caches and formal data over the new file
            ReloadWorkingPdf(sourcePath)
            Return True
        Catch ex As Exception
            ' Any exception ends the viewer's reload mode, whether it was raised before or after
            ' ReloadWorkingPdf called BeginDocumentReload.
            If continuousViewer IsNot Nothing Then continuousViewer.EndDocumentReload()
            MessageBox.Show(Me, Localization.Pick("The change could not be applied:",
                                                  "De wijziging kon niet worden doorgevoerd:") &
                            Environment.NewLine & ex.Message,
                            "Mesurio PDF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            Cursor = Cursors.Default
            ' Close failures during cleanup are swallowed, so they cannot hide the original
            ' outcome.
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
            ' The temporary output is removed in every case, after ReloadWorkingPdf has already
            ' run on success. Delete errors are ignored.
            If File.Exists(sourcePath) Then
                Try
                    File.Delete(sourcePath)
                Catch
                End Try
            End If
        End Try
    End Function

    ' Reopens the viewer and the renderer caches on a freshly written working
    ' PDF, then reloads all formal data.
    Private Sub ReloadWorkingPdf(newPdfPath As String)
        ' Keep the viewer position: anchor and the page it belongs to.
        Dim anchor As ContinuousPdfViewer.ViewAnchor? = Nothing
        ' Without a viewer, the current page index is kept as the anchor page.
        Dim anchorPage = currentPageIndex
        If continuousViewer IsNot Nothing Then
            anchor = continuousViewer.CaptureViewAnchor()
            anchorPage = continuousViewer.ActivePageIndex
            ' BeginDocumentReload precedes ClearDocument. If a later step throws, the Catch in
            ' RewriteActivePdf is what calls EndDocumentReload.
            continuousViewer.BeginDocumentReload()
            continuousViewer.ClearDocument()
        End If

        ' The renderer is closed before SetWorkingPdf and then reopened on workingPdfPath. An open
        ' failure throws and is reported by RewriteActivePdf's error message.
        pdfRenderer.Close()
        SetWorkingPdf(newPdfPath)
        If Not pdfRenderer.Open(workingPdfPath) Then
            Throw New InvalidOperationException(Localization.Pick(
                "The changed PDF file could not be reopened.",
                "Het gewijzigde PDF-bestand kon niet opnieuw worden geopend."))
        End If

        ' Snap data computed from the old file is discarded before the viewer reloads pages from
        ' the new one.
        ClearSnapCache()
        If continuousViewer IsNot Nothing Then
            continuousViewer.LoadDocument(pdfRenderer, editorManager)
            ' A negative active page index is clamped to 0 before the saved anchor is restored.
            continuousViewer.RefreshAfterDocumentReload(Math.Max(0, anchorPage), anchor)
        End If
        ' A rewrite always counts as an unsaved change, so both the structural flag and the editor
        ' document flag are set before the title is updated.
        structuralDocumentModified = True
        If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then editorManager.Document.IsModified = True
        UpdateFormTitle()

        LoadNavigation(True)
    End Sub

    ''' <summary>
    ''' Creates a new PDF from dialog settings and opens it as an untitled document. Nothing happens
    ''' if the user declines to discard or save the current changes, or cancels the dialog.
    ''' </summary>
    Private Sub CreateNewPdf()
        If Not ConfirmDiscardOrSaveChanges() Then Return

        Dim settings As NewPdfSettings
        Using dlg As New NewPdfForm(Me.Font)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            settings = dlg.ToSettings()
        End Using

        ' Build the file in its own session sub folder.
        Dim tempFolder = Path.Combine(QuataviaTemp.SessionFolder, "new_" & Guid.NewGuid.ToString("N"))
        ' Each new document gets its own GUID-named subfolder, so the fixed file name
        ' "Untitled.pdf" or its translation cannot collide with another new document.
        Directory.CreateDirectory(tempFolder)
        Dim tempPdf = Path.Combine(tempFolder, Localization.Pick("Untitled", "Naamloos") & ".pdf")

        Cursor = Cursors.WaitCursor
        Try
            PdfBuilder.Build(settings, tempPdf)
        Catch ex As Exception
            ' The cursor is reset inside the Catch because the early Return skips the reset that
            ' follows the Try block.
            Cursor = Cursors.Default
            MessageBox.Show(Me, Localization.Pick("The PDF could not be created:",
                                                  "De PDF kon niet worden gemaakt:") &
                            Environment.NewLine & ex.Message,
                            Localization.Pick("New PDF", "Nieuwe PDF"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Cursor = Cursors.Default

        ' The file is new and has no relation to any folder the session opened
        ' before, therefore the internal sub folder must not become the default.
        openingUntitled = True
        ' openingUntitled is set only around OpenPdfFileCore, and the Finally clears it even when
        ' opening throws.
        untitledSuggestedFolder = ""
        Try
            OpenPdfFileCore(tempPdf)
        Finally
            openingUntitled = False
        End Try

        ' Files built from images count as structurally modified from the start.
        If IsDocumentOpen() AndAlso settings.FromImages Then
            ' Only documents built from images get the structural modified flag; other new files
            ' open unflagged.
            structuralDocumentModified = True
            UpdateFormTitle()
        End If
    End Sub

    ''' <summary>
    ''' Closes the open document after confirmation and returns the form to its empty state.
    ''' Selection and tool are cleared and the viewer engine is unloaded before the working copy is
    ''' deleted, and the start screen is refreshed last.
    ''' </summary>
    Private Sub CloseDocument()
        If Not IsDocumentOpen() Then Return
        If Not ConfirmDiscardOrSaveChanges() Then Return

        ' A text compare window left open would still refer to the closed document, so it is
        ' closed first.
        If textCompareWindow IsNot Nothing AndAlso Not textCompareWindow.IsDisposed Then textCompareWindow.Close()

        ' Editor selection and the active tool refer to the closed document
        ClearSelectionAndTool()
        UnloadViewerEngine()

        ' Remove the temporary working copy of the closed document
        If Not String.IsNullOrWhiteSpace(workingPdfPath) AndAlso File.Exists(workingPdfPath) Then
            Try
                File.Delete(workingPdfPath)
            Catch
            End Try
        End If
        ' workingPdfPath is cleared even when the delete failed, so the closed file is never
        ' reused.
        workingPdfPath = ""

        ResetFormFields()
        documentSecurity = Nothing
        UpdateSecurityUi()

        ' Drop the per-document caches of both manager classes
        If editorManager?.Document IsNot Nothing Then
            editorManager.Document.Clear()
            editorManager.Document.FilePath = ""
            editorManager.Document.IsModified = False
        End If
        documentComments.Clear()
        undoRedoManager?.Clear()

        ' A next open is a fresh document, without workflow flags
        structuralDocumentModified = False
        ' Untitled state, file path and page index are reset, so the next open starts from page 0
        ' with no carried-over flags.
        untitledDocument = False
        currentFilePath = ""
        currentPageIndex = 0
        ClearSnapCache()
        ClearRedactionMarks(False)
        ' With no document open, navigation reloads empty, and UpdateStartScreen then shows the
        ' start panel again.
        LoadNavigation(True)
        ScheduleCommentsRefresh()
        UpdateFormTitle()
        UpdateZoomDisplay()
        UpdateStartScreen()
    End Sub

    ''' <summary>
    ''' Creates the start panel hidden inside the scroll container and wires its open, new and
    ''' recent-file requests. The DocumentChanged hook is attached only if the viewer already exists
    ''' at this point. The final UpdateStartScreen call sets the initial visibility.
    ''' </summary>
    Private Sub SetupStartScreen()
        startScreen = New StartPanel With {
            .Dock = DockStyle.Fill,
            .Font = Me.Font,
            .Visible = False
        }
        AddHandler startScreen.OpenRequested, Sub() OpenPdfDocument()
        AddHandler startScreen.NewRequested, Sub() CreateNewPdf()
        AddHandler startScreen.RecentRequested, Sub(filePath As String) OpenPdfFile(filePath)
        pnlScrollContainer.Controls.Add(startScreen)

        If continuousViewer IsNot Nothing Then
            AddHandler continuousViewer.DocumentChanged,
                Sub()
                    UpdateStartScreen()
                End Sub
        End If

        UpdateStartScreen()
    End Sub

    ' Shows the start screen with its recent file list while no document is
    ' open, and hides it again once a document is open.
    Private Sub UpdateStartScreen()
        ' Nothing happens before the panel is created or after it has been disposed.
        If startScreen Is Nothing OrElse startScreen.IsDisposed Then Return
        If Not IsDocumentOpen() Then
            ' The recent list is refreshed every time the panel is shown, so it reflects files
            ' opened since the last time.
            startScreen.SetRecentFiles(GetRecentFiles())
            startScreen.Visible = True
            startScreen.BringToFront()
        Else
            startScreen.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Finds the note that owns an arrow, searching only the arrow's own page. The owner id set on
    ''' the arrow takes priority. Only when that finds nothing does the code look for a note whose
    ''' ArrowId points back at this arrow. Returns Nothing if neither search matches.
    ''' </summary>
    Private Function FindNoteForArrow(arrow As ArrowObject) As NoteObject
        If arrow Is Nothing Then Return Nothing
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return Nothing

        Dim page = editorManager.Document.GetPage(arrow.PageIndex)
        If page Is Nothing Then Return Nothing

        ' Preferred path: use OwnerObjectId
        If arrow.OwnerObjectId.HasValue Then
            For Each obj In page.Objects
                Dim note = TryCast(obj, NoteObject)
                If note IsNot Nothing AndAlso note.Id = arrow.OwnerObjectId.Value Then
                    Return note
                End If
            Next
        End If

        ' Fallback for older/broken arrows: use ArrowId on note
        For Each obj In page.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.ArrowId.HasValue AndAlso note.ArrowId.Value = arrow.Id Then
                Return note
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Records a finished drag of an arrow's end point as an undoable step. The command is keyed by
    ''' the owning note's id, so an arrow without a findable note is moved but gets no undo entry.
    ''' </summary>
    Private Sub ContinuousViewer_ArrowTargetMoved(arrow As ArrowObject, oldEndX As Single, oldEndY As Single, newEndX As Single, newEndY As Single)
        If arrow Is Nothing Then Return
        If undoRedoManager Is Nothing Then Return

        Dim pageIndex = arrow.PageIndex
        Dim arrowId = arrow.Id

        ' Find note via OwnerObjectId, with fallback to ArrowId
        Dim note = FindNoteForArrow(arrow)
        If note Is Nothing Then Return

        ' The callback captures pageIndex, so undo and redo repaint the page where the arrow was,
        ' using the viewer field as it is at that time.
        Dim cmd As New MoveArrowTargetCommand(editorManager, note.Id, arrowId, pageIndex, oldEndX, oldEndY, newEndX, newEndY, Sub()
                                                                                                                                   ' After undo/redo, repaint the objects of the page
                                                                                                                                   If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                                                               End Sub)
        undoRedoManager.Push(cmd)
    End Sub

    ''' <summary>
    ''' Records a finished resize as an undoable step, storing both bounds rectangles. Unlike the
    ''' move handler, there is no check for an unchanged size.
    ''' </summary>
    Private Sub ContinuousViewer_NoteResized(note As NoteObject, oldX As Single, oldY As Single, oldWidth As Single, oldHeight As Single, newX As Single, newY As Single, newWidth As Single, newHeight As Single)
        If note Is Nothing Then Return
        If undoRedoManager Is Nothing OrElse editorManager Is Nothing Then Return

        Dim pageIndex = note.PageIndex
        Dim noteId = note.Id

        Dim cmd As New ResizeNoteCommand(editorManager, noteId, pageIndex, oldX, oldY, oldWidth, oldHeight, newX, newY, newWidth, newHeight, Sub()
                                                                                                                                                  ' After undo/redo, repaint the objects of the page
                                                                                                                                                  If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                                                                              End Sub)
        undoRedoManager.Push(cmd)
    End Sub

    Private Sub ContinuousViewer_NoteMoved(note As NoteObject, oldX As Single, oldY As Single, newX As Single, newY As Single)
        If note Is Nothing Then Return
        If undoRedoManager Is Nothing OrElse editorManager Is Nothing Then Return
        ' Moves under 0.001 on both axes are ignored, so a click without a real drag adds no undo
        ' step. For example, X from 10.0 to 10.0005 with Y unchanged is skipped.
        If Math.Abs(oldX - newX) < 0.001F AndAlso Math.Abs(oldY - newY) < 0.001F Then Return

        Dim pageIndex = note.PageIndex
        Dim noteId = note.Id
        Dim cmd As New MoveNoteCommand(editorManager, noteId, pageIndex, oldX, oldY, newX, newY, Sub()
                                                                                                     ' After undo/redo, repaint the objects of the page
                                                                                                     If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                                                                                 End Sub)
        undoRedoManager.Push(cmd)
    End Sub

    ''' <summary>
    ''' Arrow and note property changes from the viewer only set the modified flag and create no
    ''' undo entry.
    ''' </summary>
    Private Sub ContinuousViewer_ArrowChanged(arrow As ArrowObject)
        If arrow Is Nothing Then Return
        If editorManager Is Nothing Then Return
        editorManager.Document.IsModified = True
    End Sub

    Private Sub ContinuousViewer_NoteChanged(note As NoteObject)
        If note Is Nothing Then Return
        If editorManager Is Nothing Then Return
        editorManager.Document.IsModified = True
    End Sub

    ''' <summary>
    ''' Opens the editor for a note and its arrow, and pushes one undo command covering both if
    ''' anything changed. The dialog edits the objects in place, so every old value must be read
    ''' before it opens, and the new values are read back from the same objects afterwards.
    ''' </summary>
    Private Sub ContinuousViewer_NoteDoubleClicked(note As NoteObject)
        If note Is Nothing Then Return
        If editorManager Is Nothing Then Return

        Dim arrow = editorManager.FindArrowForNote(note)
        If arrow Is Nothing Then
            MessageBox.Show(Localization.Tr("The arrow belonging to this note could not be found."),
                            Localization.Tr("Note"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return
        End If

        ' Remember the old state so the change can be undone
        Dim oldTitle = note.Title
        Dim oldText = note.Text
        Dim oldFontSize = note.FontSize
        Dim oldBackgroundColor = note.BackgroundColor
        Dim oldForeColor = note.ForeColor
        Dim oldBorderColor = note.BorderColor

        Dim oldHeadLength = arrow.HeadLength
        Dim oldHeadWidth = arrow.HeadWidth
        Dim oldLineWidth = arrow.LineWidth
        Dim oldLineColor = arrow.LineColor
        Dim oldStyle = arrow.HeadStyle

        ' On cancel, nothing is recorded or flagged.
        If Not ShowEditNoteDialog(note, arrow) Then Return

        ' Read the new values
        Dim newTitle = note.Title
        Dim newText = note.Text
        Dim newFontSize = note.FontSize
        Dim newBackgroundColor = note.BackgroundColor
        Dim newForeColor = note.ForeColor
        Dim newBorderColor = note.BorderColor

        Dim newHeadLength = arrow.HeadLength
        Dim newHeadWidth = arrow.HeadWidth
        Dim newLineWidth = arrow.LineWidth
        Dim newLineColor = arrow.LineColor
        Dim newStyle = arrow.HeadStyle

        ' No change? Then done
        If oldTitle = newTitle AndAlso
           oldText = newText AndAlso
           Not Math.Abs(oldFontSize - newFontSize) > 0.001F AndAlso
           oldBackgroundColor.ToArgb() = newBackgroundColor.ToArgb() AndAlso
           oldForeColor.ToArgb() = newForeColor.ToArgb() AndAlso
           oldBorderColor.ToArgb() = newBorderColor.ToArgb() AndAlso
           Not Math.Abs(oldHeadLength - newHeadLength) > 0.001F AndAlso
           Not Math.Abs(oldHeadWidth - newHeadWidth) > 0.001F AndAlso
           Not Math.Abs(oldLineWidth - newLineWidth) > 0.001F AndAlso
           oldLineColor.ToArgb() = newLineColor.ToArgb() AndAlso
           oldStyle = newStyle Then
            ' Sizes and widths count as unchanged within 0.001, and colors are compared by ARGB
            ' value. When everything matches, no undo step is added and the modified flag stays as
            ' it was.
            Return
        End If

        ' Without an undo manager the edit still stands and is flagged below, but it cannot be
        ' undone.
        If undoRedoManager IsNot Nothing Then
            Dim pageIndex = note.PageIndex
            Dim noteId = note.Id
            Dim arrowId = arrow.Id

            Dim cmd As New EditNoteCommand(editorManager, noteId, arrowId, pageIndex,
                                           oldTitle, oldText, oldFontSize, oldBackgroundColor, oldForeColor, oldBorderColor,
                                           oldHeadLength, oldHeadWidth, oldLineWidth, oldLineColor,
                                           newTitle, newText, newFontSize, newBackgroundColor, newForeColor, newBorderColor,
                                           newHeadLength, newHeadWidth, newLineWidth, newLineColor,
                                           Sub()
                                               ' After undo/redo, repaint the objects of the page
                                               If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                           End Sub,
                                           oldStyle, newStyle)
            undoRedoManager.Push(cmd)
        End If

        editorManager.Document.IsModified = True
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(note.PageIndex)
        End If
    End Sub

    Private Sub ContinuousViewer_DeleteNoteRequested(note As NoteObject)
        DeleteNote(note)
    End Sub

    ''' <summary>
    ''' Deletes a note together with its arrow after confirmation, with No as the default button.
    ''' The arrow is looked up before anything is removed, so a note without an arrow is never
    ''' deleted alone. The undo snapshot is taken while both objects still exist, and the command is
    ''' pushed only after the removal and repaint.
    ''' </summary>
    Private Sub DeleteNote(note As NoteObject)
        If note Is Nothing Then Return
        If editorManager Is Nothing Then Return

        If MessageBox.Show(Localization.Tr("Are you sure you want to delete this note?") & Environment.NewLine &
                   Environment.NewLine & note.Text,
                   Localization.Tr("Delete note"), MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                   MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim pageIndex = note.PageIndex
        Dim arrow = editorManager.FindArrowForNote(note)
        If arrow Is Nothing Then
            MessageBox.Show(Localization.Tr("The arrow belonging to this note could not be found."), Localization.Tr("Delete note"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' First create a snapshot and the command (for undo)
        Dim deleteCmd As DeleteNoteCommand = Nothing
        ' A snapshot of the note and arrow is taken only when an undo manager exists, because it
        ' only feeds the delete command.
        If undoRedoManager IsNot Nothing Then
            Dim snapshot = NoteArrowSnapshot.FromObjects(note, arrow)
            deleteCmd = New DeleteNoteCommand(editorManager, snapshot,
                                              Sub()
                                                  ' After undo/redo, repaint the objects of the page
                                                  If continuousViewer IsNot Nothing Then continuousViewer.RefreshEditorObjects(pageIndex)
                                              End Sub)
        End If

        ' Remove from manager/document
        editorManager.RemoveObject(arrow.Id)
        editorManager.RemoveObject(note.Id)
        ' selectedNote is cleared so that nothing refers to the removed note afterwards.
        selectedNote = Nothing
        editorManager.Document.IsModified = True

        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(pageIndex)
        End If

        ' deleteCmd is Nothing exactly when undoRedoManager was Nothing, so this never pushes onto
        ' a missing manager.
        If deleteCmd IsNot Nothing Then undoRedoManager.Push(deleteCmd)
    End Sub

    ''' <summary>
    ''' Selecting a note clears every other selection kind, so the properties panel shows only the
    ''' note.
    ''' </summary>
    Private Sub ContinuousViewer_NoteSelected(note As NoteObject)
        selectedNote = note
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedText = Nothing
        selectedRectangle = Nothing
        UpdatePropertiesPanel()
    End Sub

    ''' <summary>
    ''' Returns True only when the dialog closes with OK. Either object being Nothing returns False
    ''' without showing the dialog.
    ''' </summary>
    Private Function ShowEditNoteDialog(note As NoteObject, arrow As ArrowObject) As Boolean
        If note Is Nothing Then Return False
        If arrow Is Nothing Then Return False

        Using dlg As New FormNoteEditor
            ' Fill the form with the existing content
            dlg.LoadNote(note, arrow)

            Return dlg.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Sets selectedLine before showing the menu, so LineDeleteItem_Click acts on the line that was
    ''' right-clicked. The shared MainContextMenu_Closed handler runs when the menu closes.
    ''' </summary>
    Private Sub ContinuousViewer_LineContextMenuRequested(line As LineObject, screenLocation As Point)
        If line Is Nothing Then Return

        selectedLine = line

        Dim menu As New ContextMenuStrip
        Dim deleteItem As New ToolStripMenuItem(Localization.Tr("Delete..."))

        AddHandler deleteItem.Click, AddressOf LineDeleteItem_Click
        menu.Items.Add(deleteItem)
        AddHandler menu.Closed, AddressOf MainContextMenu_Closed

        menu.Show(screenLocation)
    End Sub

    ''' <summary>
    ''' Works like the line menu: selectedFreeArrow is set first, so FreeArrowDeleteItem_Click
    ''' targets the right-clicked arrow.
    ''' </summary>
    Private Sub ContinuousViewer_FreeArrowContextMenuRequested(arrow As FreeArrowObject, screenLocation As Point)
        If arrow Is Nothing Then Return

        selectedFreeArrow = arrow

        Dim menu As New ContextMenuStrip
        Dim deleteItem As New ToolStripMenuItem(Localization.Tr("Delete..."))

        AddHandler deleteItem.Click, AddressOf FreeArrowDeleteItem_Click
        menu.Items.Add(deleteItem)
        AddHandler menu.Closed, AddressOf MainContextMenu_Closed

        menu.Show(screenLocation)
    End Sub

End Class
