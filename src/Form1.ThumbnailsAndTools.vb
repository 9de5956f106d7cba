Option Strict On

Partial Public Class Form1
    Inherits Form

#Region "Annotationsimport"

    ''' <summary>
    ''' Marks imported Sticky-Note annotations (Subtype "Text") and all their replies for removal.
    ''' Internal annotations are skipped.
    ''' </summary>
    ''' <param name="importer">The PdfAnnotationImporter to mark annotations for removal.</param>
    ''' <param name="annotationComments">The dictionary of annotation comments to check.</param>
    Private Sub MarkImportedStickiesForRemoval(importer As PdfAnnotationImporter, annotationComments As Dictionary(Of String, PdfAnnotationComment))
        ' With no importer or no comment table there is nothing to mark, so the method returns
        ' without recording any key.
        If importer Is Nothing OrElse annotationComments Is Nothing Then Exit Sub
        For Each comment As PdfAnnotationComment In annotationComments.Values
            ' Internal entries are skipped even when their Subtype is "Text", so only annotations
            ' that came in through the import are queued.
            If comment.IsInternal Then Continue For
            ' Sticky notes are annotations with Subtype "Text"
            If comment.Subtype = "Text" Then
                ' The method only records keys in the importer's ExtraAnnotationsToRemove. It
                ' removes nothing from annotationComments, which is why that table can be
                ' enumerated here without changing under the loop.
                importer.ExtraAnnotationsToRemove.Add(comment.Key)
                ' Remove all replies
                For Each relatedKey As String In comment.RelatedKeys
                    ' Replies go into the same collection as their parent, so a sticky note and
                    ' its whole thread are marked together. A key that is reached twice is added
                    ' twice, and what that means depends on the collection type.
                    importer.ExtraAnnotationsToRemove.Add(relatedKey)
                Next
            End If
        Next
    End Sub

#End Region

#Region "Text markieren"

    ''' <summary>
    ''' The guard builds the button only once. A repeated call keeps the existing button, so its
    ''' Click handler is not wired a second time.
    ''' </summary>
    Private Sub CreateTextSelectToolButton()
        If btnToolTextSelect IsNot Nothing Then Return
        ' Size and TabIndex are copied from the rectangle tool button so the new button matches
        ' the toolbox. btnToolRectangle must therefore exist before this runs.
        btnToolTextSelect = New Button() With {.Name = "btnToolTextSelect", .Size = btnToolRectangle.Size}
        btnToolTextSelect.Image = CreateToolIcon("textselect")
        btnToolTextSelect.UseVisualStyleBackColor = True
        btnToolTextSelect.TabIndex = btnToolRectangle.TabIndex
        ' A lambda is used because btnToolSelectText_Click takes no sender or event arguments.
        AddHandler btnToolTextSelect.Click, Sub() btnToolSelectText_Click()
        Me.pnlToolbox.Controls.Add(btnToolTextSelect)
    End Sub

    ''' <summary>
    ''' Returns the text characters of a page. Results are cached per page.
    ''' </summary>
    Private Function GetPageTextCharacters(pageIndex As Integer) As List(Of PdfTextChar)
        ' The cache is keyed by page index. A hit returns the stored list object itself, so every
        ' caller of the same page shares one list.
        Dim cached As List(Of PdfTextChar) = Nothing
        If searchTextCache.TryGetValue(pageIndex, cached) Then Return cached
        ' TryCast yields Nothing when there is no viewer or when its renderer is not a
        ' PdfiumRenderer. In that case, and when the renderer is closed, an empty list is returned
        ' without being cached, so the page is read again once a document is open.
        Dim renderer = TryCast(continuousViewer?.Renderer, PdfiumRenderer)
        If renderer Is Nothing OrElse Not renderer.IsOpen Then Return New List(Of PdfTextChar)
        Try
            cached = renderer.GetPageCharacters(pageIndex)
        Catch
            cached = New List(Of PdfTextChar)
        End Try
        ' Index assignment is used instead of Add, so an existing entry for the page is
        ' overwritten rather than raising an error.
        searchTextCache(pageIndex) = cached
        Return cached
    End Function

#End Region

#Region "Textauswahl"

    Private Sub SetupTextSelect()
        ' The provider is set on the PdfPageView type, not on one instance, so it serves every
        ' page. It routes through GetPageTextCharacters, which means text selection and search
        ' read from the same per-page cache.
        PdfPageView.TextCharProvider = Function(pageIndex As Integer) As List(Of PdfTextChar)
                                           Return GetPageTextCharacters(pageIndex)
                                       End Function
    End Sub

    ''' <summary>
    ''' Handles text selection keyboard shortcuts. Returns True when the key press has been
    ''' consumed by text selection, False when it should pass through to the rest of the app.
    ''' </summary>
    Private Function TryHandleTextSelectKeys(keyData As Keys) As Boolean
        ' Without a viewer no key is consumed, so Ctrl+C and Ctrl+A pass through to the rest of
        ' the app.
        If continuousViewer Is Nothing Then Return False
        Select Case keyData
            ' keyData holds the modifiers together with the key code, so this case matches only
            ' plain Ctrl+C. Ctrl+Shift+C falls through and returns False.
            Case Keys.Control Or Keys.C
                ' With no selection, Ctrl+C is not consumed. It reaches the final Return False, so
                ' other copy handling can still run.
                If continuousViewer.HasTextSelection Then
                    continuousViewer.CopySelectedText()
                    Return True
                End If
            Case Keys.Control Or Keys.A
                ' Ctrl+A is taken only while the Select Text tool is active. With any other tool
                ' it passes through.
                If currentEditorTool = EditorTool.SelectText Then
                    ' Select all text on the active page.
                    continuousViewer.SelectAllTextOnActivePage()
                    Return True
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Unlike the Ctrl+C path, which falls through quietly, the menu command shows a message
    ''' explaining how to make a selection when there is none.
    ''' </summary>
    Private Sub CopySelectedTextFromMenu()
        If continuousViewer IsNot Nothing AndAlso continuousViewer.HasTextSelection Then
            continuousViewer.CopySelectedText()
            Return
        End If
        MessageBox.Show(Me, Localization.Tr("No text is selected.") & Environment.NewLine & Environment.NewLine & Localization.Tr("Choose the Select Text tool (Tools > Select Text) and drag over the text you want to copy."), Localization.Tr("Copy"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "Seitenminiaturen"

    ''' <summary>
    ''' Builds the thumbnail strip and its divider inside the scroll container, then wires the
    ''' events that keep thumbnails and viewer in step. It ends by applying the saved visibility.
    ''' </summary>
    Private Sub SetupThumbnailsAndSearch()
        thumbnailPanel = New PageThumbnailPanel() With {
            .Dock = DockStyle.Left,
            .Width = Ui(260),
            .Font = Me.Font
        }
        thumbnailSplitter = New Panel() With {
            .Dock = DockStyle.Left,
            .Width = Math.Max(1, Ui(3)),
            .BackColor = Color.FromArgb(200, 200, 200)
        }
        ' WinForms docks controls starting from the back of the z-order. The panel added last is
        ' therefore placed at the far left, and the splitter sits to its right.
        pnlScrollContainer.Controls.Add(thumbnailSplitter)
        pnlScrollContainer.Controls.Add(thumbnailPanel)
        ' Bringing the viewer to the front makes it the last control laid out, so it gets the
        ' space the two left-docked controls leave.
        continuousViewer.BringToFront()

        AddHandler thumbnailPanel.PageClicked, AddressOf ThumbnailPanel_PageClicked
        AddHandler thumbnailPanel.PageMoveRequested, AddressOf ThumbnailPanel_PageMoveRequested
        AddHandler continuousViewer.DocumentChanged, AddressOf ContinuousViewer_DocumentChanged
        ' The thumbnail highlight follows whichever page the viewer reports as active. The null
        ' check keeps the handler harmless if thumbnailPanel is cleared later.
        AddHandler continuousViewer.ActivePageChanged, Sub(pageIndex As Integer)
                                                           If thumbnailPanel IsNot Nothing Then
                                                               thumbnailPanel.ActivePage = pageIndex
                                                           End If
                                                       End Sub
        CreateSearchBar()

        ' With no saved setting the default of True shows the thumbnails. ApplyThumbnailsVisible
        ' also sets the menu check mark.
        ApplyThumbnailsVisible(AppSettings.GetBoolean("ShowThumbnails", True))
    End Sub

    Private Sub ApplyThumbnailsVisible(show As Boolean)
        ' Before SetupThumbnailsAndSearch has run, this does nothing. thumbnailSplitter is not
        ' checked, because it is created together with thumbnailPanel.
        If thumbnailPanel Is Nothing Then Return
        thumbnailPanel.Visible = show
        thumbnailSplitter.Visible = show
        ' mnuThumbnails may not exist yet, so the check mark is set only when it does.
        If mnuThumbnails IsNot Nothing Then mnuThumbnails.Checked = show
    End Sub

    Private Sub ContinuousViewer_DocumentChanged()
        ' Search state belongs to the previous document, so it is reset at once, even when the
        ' thumbnail refresh below is skipped.
        ResetSearchForNewDocument()
        ' BeginInvoke needs a window handle and cannot run on a disposed form, so the refresh is
        ' queued only while the form is alive.
        If thumbnailPanel IsNot Nothing AndAlso Me.IsHandleCreated AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
            ' Defer the thumbnail re-render to the message loop.
            Me.BeginInvoke(New Action(
                Sub()
                    ' The panel can be disposed between queueing and running, so it is checked
                    ' again here.
                    If thumbnailPanel Is Nothing OrElse thumbnailPanel.IsDisposed Then Exit Sub
                    ' The renderer and active page are read when the queued call runs, not when it
                    ' was queued, so the thumbnails match whatever the viewer holds at that
                    ' moment.
                    thumbnailPanel.SetDocument(continuousViewer.Renderer)
                    thumbnailPanel.ActivePage = continuousViewer.ActivePageIndex
                End Sub))
        End If
    End Sub

    Private Sub ToggleThumbnails()
        If thumbnailPanel Is Nothing Then Return
        ' Flips the current visibility, applies it, and stores it so the next start shows the same
        ' state.
        Dim show = Not thumbnailPanel.Visible
        ApplyThumbnailsVisible(show)
        AppSettings.SetBoolean("ShowThumbnails", show)
    End Sub

    Private Sub ThumbnailPanel_PageClicked(pageIndex As Integer)
        If continuousViewer Is Nothing Then Return
        ' ScrollToPage only moves the view. SetActivePage also makes the clicked page the active
        ' one.
        continuousViewer.ScrollToPage(pageIndex)
        continuousViewer.SetActivePage(pageIndex)
    End Sub

    Private Sub ThumbnailPanel_PageMoveRequested(fromIndex As Integer, toIndex As Integer)
        ' A page move rewrites the document: subject it to the same edit checks
        ' as other changes.
        If Not EnsureCanEdit("Moving pages") Then Return
        ' A move needs both the editor model and an open renderer. Without either, the request is
        ' ignored.
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then Return
        Dim pageCount = editorManager.Document.Pages.Count
        ' Out-of-range indices and a move onto the same position are ignored without a message.
        ' For example, with 5 pages, fromIndex 5 or toIndex -1 returns with no change.
        If fromIndex < 0 OrElse fromIndex >= pageCount OrElse toIndex < 0 OrElse toIndex >= pageCount OrElse fromIndex = toIndex Then Return
        Try
            ' Any exception from the rebuild is shown in a message box rather than propagating
            ' back into the thumbnail panel's event.
            MovePageInternal(fromIndex, toIndex)
        Catch ex As Exception
            MessageBox.Show(Me, Localization.Tr("Moving the page failed:") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Move Page"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a page within the document. All pages are copied via iTextSharp
    ''' in the new order into a temp file, which then replaces the current PDF.
    ''' </summary>
    Private Sub MovePageInternal(fromIndex As Integer, toIndex As Integer)
        ' These are declared outside Try so that Finally can close or delete whatever was created
        ' before a failure.
        Dim snapshotPath As String = Nothing
        ' The "N" GUID format gives 32 hex digits without hyphens. This makes each temp name
        ' unique within the session folder, so separate moves never share a file.
        Dim tempPath As String = System.IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_move_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As iTextSharp.text.pdf.PdfReader = Nothing
        Dim fs As System.IO.FileStream = Nothing
        Dim document As iTextSharp.text.Document = Nothing
        Dim copy As iTextSharp.text.pdf.PdfCopy = Nothing
        Try
            ' Snapshot of the current document.
            snapshotPath = CreateEditableDocumentSnapshot()
            reader = New iTextSharp.text.pdf.PdfReader(snapshotPath)

            ' Build the new page order (1-based) and move the source page.
            Dim order As New List(Of Integer)()
            ' iTextSharp numbers pages from 1 while fromIndex and toIndex are 0-based, so before
            ' the move order(i) holds page i + 1.
            For p As Integer = 1 To reader.NumberOfPages
                order.Add(p)
            Next
            ' toIndex is the final position, counted after the removal. For example, with 5 pages,
            ' fromIndex 1 and toIndex 3: order 1,2,3,4,5 becomes 1,3,4,5 after RemoveAt, then
            ' 1,3,4,2,5 after Insert, so page 2 ends up fourth.
            Dim sourcePage As Integer = order(fromIndex)
            order.RemoveAt(fromIndex)
            order.Insert(toIndex, sourcePage)

            ' FileShare.None opens the temp file exclusively while it is being written.
            fs = New System.IO.FileStream(tempPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
            document = New iTextSharp.text.Document()
            copy = New iTextSharp.text.pdf.PdfCopy(document, fs)
            ' The iTextSharp Document must be open before PdfCopy can add pages.
            document.Open()
            For Each targetPageNumber As Integer In order
                copy.AddPage(copy.GetImportedPage(reader, targetPageNumber))
            Next
            ' Closing the document finishes the PDF into fs. Each variable is then set to Nothing
            ' so Finally does not close it a second time.
            document.Close()
            document = Nothing
            copy = Nothing
            ' The stream and the reader are closed before the replacement, so the temp file is
            ' complete and no longer held when ReplaceCurrentPdfAfterPageChange uses it.
            fs.Close()
            fs = Nothing
            reader.Close()
            reader = Nothing

            ' toIndex, the moved page's new position, is passed along with the new file.
            ReplaceCurrentPdfAfterPageChange(tempPath, toIndex)
            ' The undo history is cleared once the file has been replaced, so no earlier step can
            ' be undone across the page move.
            If undoRedoManager IsNot Nothing Then undoRedoManager.Clear()
            If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then
                ' The model is marked modified so the move counts as unsaved work, and the title
                ' is then refreshed.
                editorManager.Document.IsModified = True
            End If
            UpdateFormTitle()
        Finally
            ' Each cleanup step has its own empty Catch, so a failure in one does not stop the
            ' rest.
            If document IsNot Nothing Then
                Try : document.Close() : Catch : End Try
            End If
            If fs IsNot Nothing Then
                Try : fs.Close() : Catch : End Try
            End If
            If reader IsNot Nothing Then
                Try : reader.Close() : Catch : End Try
            End If
            ' The temp file is deleted on success too, so ReplaceCurrentPdfAfterPageChange has to
            ' be done with it by the time it returns.
            If IO.File.Exists(tempPath) Then
                Try : IO.File.Delete(tempPath) : Catch : End Try
            End If
            ' snapshotPath stays Nothing when CreateEditableDocumentSnapshot threw, and the check
            ' then skips the delete.
            If Not String.IsNullOrWhiteSpace(snapshotPath) AndAlso IO.File.Exists(snapshotPath) Then
                Try : IO.File.Delete(snapshotPath) : Catch : End Try
            End If
        End Try
    End Sub

#End Region

#Region "Werkzeuge"

    Private Sub SetEditorTool(tool As EditorTool, Optional preserveViewport As Boolean = True)
        ' Activating an editing tool makes changes; the pure view tools do not.
        If tool <> EditorTool.Select AndAlso tool <> EditorTool.Pan AndAlso tool <> EditorTool.SelectText AndAlso Not EnsureCanEdit("Adding notes, text, shapes and images") Then Exit Sub
        ' This runs before currentEditorTool is assigned, so UpdateFormFillMode receives the new
        ' tool while the field still holds the old one.
        UpdateFormFillMode(tool)
        ' Capture the active page and scroll position before anything changes,
        ' so the viewport can be restored after the tool change.
        Dim activeIndex As Integer = currentPageIndex
        Dim preservedScrollX As Integer = 0
        Dim preservedScrollY As Integer = 0
        If continuousViewer IsNot Nothing Then
            activeIndex = continuousViewer.ActivePageIndex
            preservedScrollX = continuousViewer.HorizontalScroll.Value
            preservedScrollY = continuousViewer.VerticalScroll.Value
        End If
        currentEditorTool = tool
        ' Switching to an editing tool clears the current selection.
        Select Case tool
            ' Only these creation tools clear the object selections. Select, Pan, SelectText and
            ' any unlisted tool keep them.
            Case EditorTool.Note, EditorTool.Text, EditorTool.Line, EditorTool.Arrow, EditorTool.Rectangle, EditorTool.Image, EditorTool.Ink, EditorTool.StickyNote, EditorTool.Stamp, EditorTool.Dimension, EditorTool.MeasureLength, EditorTool.MeasureArea, EditorTool.MeasureRadius, EditorTool.MeasureDiameter, EditorTool.MeasureAngle, EditorTool.MeasureCount, EditorTool.Circle, EditorTool.Redact, EditorTool.Calibrate
                selectedInk = Nothing
                selectedNote = Nothing
                selectedLine = Nothing
                selectedFreeArrow = Nothing
                selectedRectangle = Nothing
                selectedText = Nothing
                selectedImage = Nothing
                If continuousViewer IsNot Nothing Then continuousViewer.ClearSelection()
        End Select
        If continuousViewer IsNot Nothing Then
            ' Each flag is a comparison with the new tool, so switching tools turns off every mode
            ' except the one that matches.
            continuousViewer.PanMode = tool = EditorTool.Pan
            continuousViewer.LineMode = tool = EditorTool.Line
            continuousViewer.FreeArrowMode = tool = EditorTool.Arrow
            ' The ellipse flag is passed for every tool because the Rectangle tool draws both
            ' rectangles and ellipses.
            continuousViewer.ShapeIsEllipse = currentShapeIsEllipse
            continuousViewer.RectangleMode = tool = EditorTool.Rectangle
            ApplyInkPreview()
            continuousViewer.InkMode = tool = EditorTool.Ink
            continuousViewer.InkSelectionEnabled = tool = EditorTool.Select
            continuousViewer.TextSelectMode = tool = EditorTool.SelectText
            ' The markup kind is cleared on every tool change. A highlight, underline or
            ' strike-out kind therefore survives only if it is set after this method returns.
            PdfPageView.MarkupOnSelectKind = ""
            ' Any half-made dimension or measurement is cancelled before the mode flags change.
            continuousViewer.CancelDimensionCreation()
            PdfPageView.DimensionMode = tool = EditorTool.Dimension
            continuousViewer.CancelMeasureCreation()
            PdfPageView.MeasureMode = MeasureModeForTool(tool)
            PdfPageView.RedactMode = tool = EditorTool.Redact
        End If
        UpdateToolButtons()
        ' Cursor choice: Pan gets a hand, creation tools get a cross, and every other tool gets
        ' the default. SelectText is the exception described next.
        Select Case tool
            Case EditorTool.Pan
                If continuousViewer IsNot Nothing Then
                    continuousViewer.Cursor = Cursors.Hand
                    continuousViewer.SetPageCursor(Cursors.Hand)
                End If
            Case EditorTool.SelectText
                If continuousViewer IsNot Nothing Then
                    continuousViewer.Cursor = Cursors.Default
                    ' For text selection the viewer keeps the default cursor and only the pages
                    ' show the I-beam, so the I-beam appears over page content only.
                    continuousViewer.SetPageCursor(Cursors.IBeam)
                End If
            Case EditorTool.Note, EditorTool.Text, EditorTool.Line, EditorTool.Arrow, EditorTool.Rectangle, EditorTool.Image, EditorTool.Ink, EditorTool.StickyNote, EditorTool.Stamp, EditorTool.Dimension, EditorTool.MeasureLength, EditorTool.MeasureArea, EditorTool.MeasureRadius, EditorTool.MeasureDiameter, EditorTool.MeasureAngle, EditorTool.MeasureCount, EditorTool.Circle, EditorTool.Redact, EditorTool.Calibrate
                If continuousViewer IsNot Nothing Then
                    continuousViewer.Cursor = Cursors.Cross
                    continuousViewer.SetPageCursor(Cursors.Cross)
                End If
            Case Else
                If continuousViewer IsNot Nothing Then
                    continuousViewer.Cursor = Cursors.Default
                    continuousViewer.SetPageCursor(Cursors.Default)
                End If
        End Select
        UpdatePropertiesPanel()
        ' The restore is queued on the viewer's message loop, so it runs after the layout and
        ' scroll changes caused by the mode switch and can put the view back. Passing False skips
        ' the restore.
        If preserveViewport AndAlso continuousViewer IsNot Nothing AndAlso Not continuousViewer.IsDisposed Then
            ' The viewer is copied to a local so the queued call checks this instance.
            ' ReapplyViewportAfterToolChange does nothing if continuousViewer has been replaced in
            ' the meantime.
            Dim viewer As ContinuousPdfViewer = continuousViewer
            viewer.BeginInvoke(New Action(Sub() ReapplyViewportAfterToolChange(viewer, activeIndex, preservedScrollX, preservedScrollY)))
        End If
    End Sub

    Private Sub UpdateToolButtons()
        ApplyToolButtonState(btnToolSelect, currentEditorTool = EditorTool.Select)
        ApplyToolButtonState(btnToolPan, currentEditorTool = EditorTool.Pan)
        ApplyToolButtonState(btnToolNote, currentEditorTool = EditorTool.Note)
        ApplyToolButtonState(btnToolText, currentEditorTool = EditorTool.Text)
        ApplyToolButtonState(btnToolLine, currentEditorTool = EditorTool.Line)
        ApplyToolButtonState(btnToolArrow, currentEditorTool = EditorTool.Arrow)
        ' Rectangle and ellipse share EditorTool.Rectangle, and currentShapeIsEllipse decides
        ' which of the two buttons is highlighted.
        ApplyToolButtonState(btnToolRectangle, currentEditorTool = EditorTool.Rectangle AndAlso Not currentShapeIsEllipse)
        If btnToolEllipse IsNot Nothing Then ApplyToolButtonState(btnToolEllipse, currentEditorTool = EditorTool.Rectangle AndAlso currentShapeIsEllipse)
        ApplyToolButtonState(btnToolImage, currentEditorTool = EditorTool.Image)
        UpdateInkToolButtons()
        ' The four text buttons share SelectText and are told apart by MarkupOnSelectKind: "" for
        ' plain selection, or "Highlight", "Underline" or "StrikeOut".
        If btnToolTextSelect IsNot Nothing Then ApplyToolButtonState(btnToolTextSelect, currentEditorTool = EditorTool.SelectText AndAlso PdfPageView.MarkupOnSelectKind = "")
        If btnToolHighlightText IsNot Nothing Then ApplyToolButtonState(btnToolHighlightText, currentEditorTool = EditorTool.SelectText AndAlso PdfPageView.MarkupOnSelectKind = "Highlight")
        If btnToolUnderlineText IsNot Nothing Then ApplyToolButtonState(btnToolUnderlineText, currentEditorTool = EditorTool.SelectText AndAlso PdfPageView.MarkupOnSelectKind = "Underline")
        If btnToolStrikeText IsNot Nothing Then ApplyToolButtonState(btnToolStrikeText, currentEditorTool = EditorTool.SelectText AndAlso PdfPageView.MarkupOnSelectKind = "StrikeOut")
        If btnToolDimension IsNot Nothing Then ApplyToolButtonState(btnToolDimension, currentEditorTool = EditorTool.Dimension)
        If btnToolMeasureLength IsNot Nothing Then ApplyToolButtonState(btnToolMeasureLength, currentEditorTool = EditorTool.MeasureLength)
        If btnToolMeasureArea IsNot Nothing Then ApplyToolButtonState(btnToolMeasureArea, currentEditorTool = EditorTool.MeasureArea)
        If btnToolMeasureRadius IsNot Nothing Then ApplyToolButtonState(btnToolMeasureRadius, currentEditorTool = EditorTool.MeasureRadius)
        If btnToolMeasureDiameter IsNot Nothing Then ApplyToolButtonState(btnToolMeasureDiameter, currentEditorTool = EditorTool.MeasureDiameter)
        If btnToolCircle IsNot Nothing Then ApplyToolButtonState(btnToolCircle, currentEditorTool = EditorTool.Circle)
        If btnToolMeasureAngle IsNot Nothing Then ApplyToolButtonState(btnToolMeasureAngle, currentEditorTool = EditorTool.MeasureAngle)
        If btnToolRedact IsNot Nothing Then ApplyToolButtonState(btnToolRedact, currentEditorTool = EditorTool.Redact)
        If btnToolMeasureCount IsNot Nothing Then ApplyToolButtonState(btnToolMeasureCount, currentEditorTool = EditorTool.MeasureCount)
        If btnToolStamp IsNot Nothing Then ApplyToolButtonState(btnToolStamp, currentEditorTool = EditorTool.Stamp)
        If btnToolSticky IsNot Nothing Then ApplyToolButtonState(btnToolSticky, currentEditorTool = EditorTool.StickyNote)
        UpdateToolGroupButtons()
    End Sub

    Private Sub ApplyToolButtonState(button As Button, selected As Boolean)
        ' toolButtonSelected records each button's state. ToolGroupButton_Click reads it to decide
        ' whether a click opens the group's list.
        If button IsNot Nothing Then toolButtonSelected(button) = selected
        If selected Then
            button.BackColor = Color.Silver
            button.ForeColor = Color.White
        Else
            button.BackColor = Color.FromArgb(245, 245, 245)
            button.ForeColor = Color.FromArgb(32, 32, 32)
        End If
    End Sub

#End Region

#Region "Symbolleiste"

    Private Sub tsbOpen_Click(sender As Object, e As EventArgs) Handles tsbOpen.Click
        OpenPdfDocument()
    End Sub

    Private Sub tsbSave_Click(sender As Object, e As EventArgs) Handles tsbSave.Click
        SaveDocument(False)
    End Sub

    Private Sub tsbSaveAs_Click(sender As Object, e As EventArgs) Handles tsbSaveAs.Click
        SaveDocument(True)
    End Sub

    Private Sub tsbUndo_Click(sender As Object, e As EventArgs) Handles tsbUndo.Click
        ' Undo and Redo do nothing when no undo manager exists.
        If undoRedoManager IsNot Nothing Then undoRedoManager.Undo()
    End Sub

    Private Sub tsbRedo_Click(sender As Object, e As EventArgs) Handles tsbRedo.Click
        If undoRedoManager IsNot Nothing Then undoRedoManager.Redo()
    End Sub

    Private Sub tsbZoomIn_Click(sender As Object, e As EventArgs) Handles tsbZoomIn.Click
        If continuousViewer Is Nothing Then Return
        ZoomInView()
    End Sub

    Private Sub tsbZoomOut_Click(sender As Object, e As EventArgs) Handles tsbZoomOut.Click
        If continuousViewer Is Nothing Then Return
        ZoomOutView()
    End Sub

    Private Sub UpdateZoomDisplay()
        If tslblZoom Is Nothing Then Return
        If continuousViewer Is Nothing Then
            ' Without a viewer the label shows a fixed "100%" instead of asking GetZoomPercent.
            tslblZoom.Text = "100%"
        Else
            tslblZoom.Text = GetZoomPercent().ToString() & "%"
        End If
    End Sub

    Private Sub tsbRotate_Click(sender As Object, e As EventArgs) Handles tsbRotate.Click
        RotateCurrentPage()
    End Sub

    Private Sub ApplyMainToolStripStyle()
        tsMain.ImageScalingSize = New Size(Ui(40), Ui(40))
        tsMain.GripStyle = ToolStripGripStyle.Hidden
        tsMain.RenderMode = ToolStripRenderMode.System
        tsMain.Padding = New Padding(Ui(8), Ui(4), Ui(8), Ui(4))
        tsMain.BackColor = Color.FromArgb(248, 248, 248)
        tsMain.ForeColor = Color.FromArgb(35, 35, 35)

        For Each item As ToolStripItem In tsMain.Items
            ' Every toolbar item gets its own new Segoe UI 9 pt Font object.
            item.Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)
            item.Margin = New Padding(2, 1, 2, 1)
        Next

        tsbOpen.Text = Localization.Tr("Open")
        tsbSave.Text = Localization.Tr("Save")
        tsbSaveAs.Text = Localization.Tr("Save As")
        tsbExport.Text = Localization.Tr("Export")
        tsbUndo.Text = Localization.Tr("Undo")
        tsbRedo.Text = Localization.Tr("Redo")
        ' The zoom buttons show symbols, which are not passed through Localization.
        tsbZoomOut.Text = "−"
        tsbZoomIn.Text = "+"
        tsbRotate.Text = Localization.Tr("Rotate")
        ' With AutoSize off, the label keeps a fixed width while the percentage text changes
        ' length.
        tslblZoom.AutoSize = False
        tslblZoom.TextAlign = ContentAlignment.MiddleCenter

        tsbOpen.ToolTipText = Localization.Tr("Open PDF (Ctrl+O)")
        tsbSave.ToolTipText = Localization.Tr("")
        tsbSaveAs.ToolTipText = Localization.Tr("Save As (Ctrl+Shift+S)")
        tsbUndo.ToolTipText = Localization.Tr("")
        tsbRedo.ToolTipText = Localization.Tr("")
        tsbZoomOut.ToolTipText = Localization.Tr("Zoom out")
        tsbZoomIn.ToolTipText = Localization.Tr("Zoom in")
        tsbExport.ToolTipText = Localization.Tr("Export PDF (Ctrl+E)")
        tsbRotate.ToolTipText = Localization.Tr("Rotate page (Ctrl+R)")

        ' The fixed height of 52 applies only when UiScale is exactly 1.0.
        Dim targetHeight As Integer = 52

        If UiScale <> 1.0R Then
            Dim textHeight As Integer = TextRenderer.MeasureText("Ag", tsbOpen.Font).Height
            ' The height is the taller of the icon size and the measured height of "Ag", plus the
            ' toolbar's vertical padding and Ui(12). For example, if these come to 80, 16 and 24,
            ' the toolbar is 120 high.
            targetHeight = Math.Max(tsMain.ImageScalingSize.Height, textHeight) + tsMain.Padding.Vertical + Ui(12)
        End If

        ' AutoSize is turned off so the explicit height is kept, and pnlTop gets the same height
        ' so the toolbar fills it exactly.
        tsMain.AutoSize = False
        tsMain.Height = targetHeight
        pnlTop.Height = targetHeight
    End Sub

#End Region

#Region "Werkzeugleiste"

    Private Sub btnToolSelect_Click(sender As Object, e As EventArgs) Handles btnToolSelect.Click
        SetEditorTool(EditorTool.Select)
    End Sub

    Private Sub btnToolPan_Click(sender As Object, e As EventArgs) Handles btnToolPan.Click
        SetEditorTool(EditorTool.Pan)
    End Sub

    Private Sub btnToolNote_Click(sender As Object, e As EventArgs) Handles btnToolNote.Click
        SetEditorTool(EditorTool.Note)
    End Sub

    Private Sub btnToolText_Click(sender As Object, e As EventArgs) Handles btnToolText.Click
        SetEditorTool(EditorTool.Text)
    End Sub

    Private Sub btnToolLine_Click(sender As Object, e As EventArgs) Handles btnToolLine.Click
        SetEditorTool(EditorTool.Line)
    End Sub

    Private Sub btnToolArrow_Click(sender As Object, e As EventArgs) Handles btnToolArrow.Click
        SetEditorTool(EditorTool.Arrow)
    End Sub

    Private Sub btnToolRectangle_Click(sender As Object, e As EventArgs) Handles btnToolRectangle.Click
        ' The ellipse flag is reset and the shape defaults are loaded before SetEditorTool, so the
        ' viewer receives ShapeIsEllipse = False and the rectangle defaults.
        currentShapeIsEllipse = False
        LoadShapeDefaults()
        SetEditorTool(EditorTool.Rectangle)
    End Sub

    Private Sub btnToolImage_Click(sender As Object, e As EventArgs) Handles btnToolImage.Click
        ' Edit rights and an open document are checked before the file dialog, so no file is
        ' picked that could not be placed.
        If Not EnsureCanEdit("Adding images") Then Exit Sub
        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then Exit Sub
        Using dlg As New OpenFileDialog()
            dlg.Title = Localization.Tr("Select image")
            ' Filter entries come in description|pattern pairs. The first and last parts go
            ' through Localization, while the PNG and JPEG parts are literal.
            dlg.Filter = Localization.Tr("Images (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|") & "PNG (*.png)|*.png|JPEG (*.jpg;*.jpeg)|*.jpg;*.jpeg|" & Localization.Tr("Bitmap (*.bmp)|*.bmp")
            dlg.Multiselect = False
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                pendingImageData = IO.File.ReadAllBytes(dlg.FileName)
            Catch ex As Exception
                ' On a read failure the pending data is cleared and the method exits, so the
                ' active tool stays as it was.
                pendingImageData = Nothing
                MessageBox.Show(Localization.Tr("The image could not be opened.") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Image"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End Using
        ' Maximum size of the placed image.
        pendingImageMaxWidth = 200.0F
        pendingImageMaxHeight = 150.0F
        pendingImageCentered = False
        ' Image is an editing tool, so SetEditorTool runs EnsureCanEdit once more before
        ' activating it.
        SetEditorTool(EditorTool.Image)
    End Sub

#End Region

End Class
