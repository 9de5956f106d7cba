' Adds stamps, sticky notes and signatures to the form's annotation editor. Toolbar buttons and
' menus start a placement, and the page view calls back through shared delegates that are wired
' once at startup. Each placement, move, change or delete goes through editorManager and is pushed
' onto undoRedoManager as a pair of redo and undo actions. The *Internal helpers add or remove an
' object, refresh its page and schedule a comments refresh, and both the direct action and its
' undo entry call them. Each stamp or sticky gets a DocumentComment keyed by its Guid in
' documentComments, which the comments panel addresses in "N" format. Export helpers flatten
' editor objects into PdfExport records, and import helpers turn annotations read by the Pdfium
' renderer back into editor objects.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub ShowSignatureMenu(owner As Control, location As Point)
        ' Returns before building anything when no document is open, so no menu appears.
        If Not IsDocumentOpen() Then
            Return
        End If

        Dim signatureMenu As New ContextMenuStrip()
        signatureMenu.Items.AddRange(CreateSignatureMenuItems().ToArray())
        ' A new menu is built on every call and shares its Closed handler with the main context
        ' menu.
        AddHandler signatureMenu.Closed, AddressOf MainContextMenu_Closed
        signatureMenu.Show(owner, location)
    End Sub

    Private Function CreateSignatureMainMenuItem() As ToolStripMenuItem
        Dim signatureItem As New ToolStripMenuItem(Localization.Pick("Si&gnature", "&Handtekening"))
        AddHandler signatureItem.DropDownOpening, AddressOf SignatureMenuItem_DropDownOpening
        ' The placeholder child is needed because a ToolStripMenuItem without drop-down items
        ' shows no submenu and never raises DropDownOpening.
        signatureItem.DropDownItems.Add("(...)")
        documentMenuItems.Add(signatureItem)
        Return signatureItem
    End Function

    Private Sub CreateNewSignature(placeAfterwards As Boolean)
        Dim createdSignature As SavedSignature = Nothing
        Using signatureForm As New SignatureForm(Font)
            ' Cancelling the dialog, or confirming without a drawn signature (SignaturePng is
            ' Nothing), leaves the signature store untouched.
            If signatureForm.ShowDialog(Me) <> DialogResult.OK OrElse signatureForm.SignaturePng Is Nothing Then
                Return
            End If

            Try
                ' The saved file's name, not the typed name, becomes the signature's Name, so any
                ' adjustment SignatureStore makes when saving is reflected.
                Dim savedPath = SignatureStore.Save(signatureForm.SignatureName, signatureForm.SignaturePng)
                createdSignature = New SavedSignature() With {
                    .Name = IO.Path.GetFileNameWithoutExtension(savedPath),
                    .FilePath = savedPath
                }
            Catch ex As Exception
                MessageBox.Show(Me,
                                Localization.Pick("The signature could not be saved:", "De handtekening kon niet worden bewaard:") & Environment.NewLine & ex.Message,
                                signatureForm.Text,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Return
            End Try
        End Using

        ' Placement runs after the dialog is disposed. It happens only when requested, when the
        ' save succeeded, and when a document is still open.
        If placeAfterwards AndAlso createdSignature IsNot Nothing AndAlso IsDocumentOpen() Then
            StartPlacingSignature(createdSignature)
        End If
    End Sub

    Private Sub StartPlacingSignature(signature As SavedSignature)
        ' EnsureCanEdit is checked last, so it is only consulted when there is a signature and an
        ' open document.
        If signature Is Nothing OrElse Not IsDocumentOpen() OrElse Not EnsureCanEdit("Adding images") Then
            Return
        End If

        Try
            ' The file is read up front into pendingImageData. A missing or unreadable file shows
            ' a warning and leaves the current tool unchanged.
            pendingImageData = IO.File.ReadAllBytes(signature.FilePath)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Localization.Pick("Signature", "Handtekening"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' The 150 by 55 bounds and pendingImageCentered are left for the image tool, which
        ' SetEditorTool switches to next.
        pendingImageMaxWidth = 150
        pendingImageMaxHeight = 55
        pendingImageCentered = True
        SetEditorTool(EditorTool.Image, True)
    End Sub

    Private Sub CreateStampToolButton()
        ' Repeated calls leave the existing button alone. The new button copies the rectangle
        ' tool's size and tab index so it lines up in pnlToolbox.
        If btnToolStamp IsNot Nothing Then
            Exit Sub
        End If
        btnToolStamp = New Button With {
                .Name = "btnToolStamp",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("stamp"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
        AddHandler btnToolStamp.Click, AddressOf btnToolStamp_Click
        pnlToolbox.Controls.Add(btnToolStamp)
    End Sub

    ''' <summary>
    ''' Wires up the stamp feature once during startup: renderer hooks and the
    ''' stamp last chosen for placement, as stored in the settings.
    ''' </summary>
    Private Sub SetupStamps()
        ' The page view reports stamp interaction through these shared delegates, and assigning
        ' them again replaces the earlier handlers.
        PdfPageView.StampSelected = AddressOf OnStampSelected
        PdfPageView.StampOpenRequested = AddressOf OpenStampComment
        PdfPageView.StampDeleteRequested = AddressOf DeleteStamp
        PdfPageView.StampChanged = AddressOf OnStampChanged
        PdfPageView.StampEditRequested = AddressOf EditStamp
        ' Falls back to APPROVED when nothing is stored yet.
        currentStampText = AppSettings.GetString("StampText", "APPROVED")
        Dim storedColor As Integer
        ' SelectStampTool writes the colour as an ARGB integer using the invariant culture. A
        ' missing or unparsable value keeps whatever currentStampColor already holds.
        If Integer.TryParse(AppSettings.GetString("StampColor", ""), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, storedColor) Then
            currentStampColor = Color.FromArgb(storedColor)
        End If
    End Sub

    Private Function CreateStampMenuItems() As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)

        ' Creates one item per preset, each with a rendered preview of its text and colour.
        For Each preset In StampPreset.All
            ' A local copy per iteration gives each click handler its own preset.
            Dim currentPreset = preset
            Dim item As New ToolStripMenuItem(currentPreset.Text, CreateStampPreview(currentPreset.Text, currentPreset.StampColor))
            AddHandler item.Click, Sub()
                                       SelectStampTool(currentPreset.Text, currentPreset.StampColor)
                                   End Sub
            items.Add(item)
        Next

        items.Add(New ToolStripSeparator())
        ' AskCustomStamp gathers a text and a colour, then selects the stamp tool the same way a
        ' preset does.
        items.Add(New ToolStripMenuItem(Localization.Tr("Custom Stamp..."), Nothing, Sub() AskCustomStamp()))
        items.Add(New ToolStripSeparator())
        ' Checked reflects the setting when the menu is built, and the click flips only the stored
        ' value. Because ShowStampChoiceMenu builds a fresh list each time, the next menu shows
        ' the new state.
        Dim showSubtitleItem As New ToolStripMenuItem(Localization.Tr("Show Name and Date on New Stamps")) With {
            .Checked = AppSettings.GetBoolean("StampShowSubtitle", True)
        }
        AddHandler showSubtitleItem.Click, Sub()
                                               ' This only affects stamps placed later, because
                                               ' PlaceStamp copies the setting into ShowSubtitle.
                                               AppSettings.SetBoolean("StampShowSubtitle", Not AppSettings.GetBoolean("StampShowSubtitle", True))
                                           End Sub
        items.Add(showSubtitleItem)

        Return items
    End Function

    Private Sub ShowStampChoiceMenu(owner As Control, location As Point)
        ' Previews are rendered at 144 by 44 pixels and shown at Ui(72) by Ui(22).
        Dim stampMenu As New ContextMenuStrip() With {.ImageScalingSize = New Size(Ui(72), Ui(22))}
        stampMenu.Items.AddRange(CreateStampMenuItems().ToArray())
        AddHandler stampMenu.Closed, AddressOf MainContextMenu_Closed
        stampMenu.Show(owner, location)
    End Sub

    Private Shared Function CreateStampPreview(stampText As String, stampColor As Color) As Bitmap
        ' Draws with an empty subtitle and scale 1 into a 140 by 40 area, inset 2 pixels inside a
        ' transparent 144 by 44 bitmap. The bitmap is handed to the menu item and is not disposed
        ' here.
        Dim preview As New Bitmap(144, 44)
        Using graph As Graphics = Graphics.FromImage(preview)
            graph.Clear(Color.Transparent)
            PdfPageView.DrawStampGraphic(graph, New RectangleF(2, 2, 140, 40), stampText, "", stampColor, 1.0F)
        End Using
        Return preview
    End Function

    Private Sub AskCustomStamp()
        ' InputBox returns an empty string when cancelled, so the whitespace check treats a cancel
        ' like blank input.
        Dim stampText As String = InputBox(Localization.Tr("Text of the stamp:"), Localization.Tr("Custom Stamp"), currentStampText)
        If String.IsNullOrWhiteSpace(stampText) Then Return
        Using colorDialog As New ColorDialog() With {.FullOpen = True, .Color = currentStampColor}
            If colorDialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The text is trimmed and upper-cased in the current culture, so " draft " becomes
            ' "DRAFT". Cancelling the colour dialog discards the text.
            SelectStampTool(stampText.Trim().ToUpper(Globalization.CultureInfo.CurrentCulture), colorDialog.Color)
        End Using
    End Sub

    ''' <summary>
    ''' Presets and custom stamps both end here. Persisting the text and colour lets SetupStamps
    ''' restore them on the next start.
    ''' </summary>
    Private Sub SelectStampTool(stampText As String, stampColor As Color)
        currentStampText = stampText
        currentStampColor = stampColor
        AppSettings.SetString("StampText", stampText)
        AppSettings.SetString("StampColor", stampColor.ToArgb().ToString(Globalization.CultureInfo.InvariantCulture))
        SetEditorTool(EditorTool.Stamp, True)
    End Sub

    ''' <summary>
    ''' Returns the currently selected stamp, or Nothing.
    ''' </summary>
    Private Function GetSelectedStamp() As StampObject
        ' Guid.Empty means no stamp is selected. TryCast yields Nothing when the id belongs to an
        ' object of another type.
        Dim id As Guid = PdfPageView.SelectedStampId
        If id = Guid.Empty OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return Nothing
        End If
        Return TryCast(editorManager.FindObject(id), StampObject)
    End Function

    Private Sub PlaceStamp(pageIndex As Integer, pagePoint As Point)
        If continuousViewer Is Nothing OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return
        End If

        ' pagePoint is in zoomed view pixels, and dividing by the zoom gives page units. The 0.1
        ' floor keeps a zero or tiny zoom from dividing by zero or producing huge values.
        Dim zoom As Single = Math.Max(0.1F, continuousViewer.ZoomFactor)
        ' The subtitle is fixed at placement as the author plus a short date and time in the
        ' current culture. ShowSubtitle copies the menu setting.
        Dim stamp As New StampObject() With {
            .PageIndex = pageIndex,
            .StampText = currentStampText,
            .StampColor = currentStampColor,
            .Subtitle = GetCommentAuthor() & ", " & DateTime.Now.ToString("g", Globalization.CultureInfo.CurrentCulture),
            .ShowSubtitle = AppSettings.GetBoolean("StampShowSubtitle", True)
        }
        stamp.Height = 44
        ' Width grows at 14.5 per character plus 30 and is clamped to 120–360. "APPROVED" gives 8
        ' × 14.5 + 30 = 146, a single letter's 44.5 becomes 120, and 25 characters' 392.5 becomes
        ' 360.
        stamp.Width = Math.Max(120.0F, Math.Min(360.0F, (currentStampText.Length * 14.5F) + 30.0F))

        Dim pageSize As SizeF = pdfRenderer.GetPageSize(pageIndex)
        ' Centres the stamp on the click while keeping it on the page. At zoom 1.5, a click at X
        ' 300 is 200 page units, and subtracting half of 146 gives 127. Min keeps the right edge
        ' inside the page, and Max stops negatives, so a page narrower than the stamp puts it at
        ' 0.
        stamp.X = Math.Max(0, Math.Min(pageSize.Width - stamp.Width, (pagePoint.X / zoom) - (stamp.Width / 2)))
        stamp.Y = Math.Max(0, Math.Min(pageSize.Height - stamp.Height, (pagePoint.Y / zoom) - (stamp.Height / 2)))

        AddStampInternal(stamp)
        GetOrCreateComment(stamp.Id)

        ' The stamp is already added when the command is pushed. Redo calls AddStampInternal,
        ' whose FindObject check keeps the same stamp from being added twice.
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Add stamp"),
                Sub()
                    AddStampInternal(stamp)
                End Sub,
                Sub()
                    RemoveStampInternal(stamp)
                End Sub))
        End If

        ' Returning to the select tool means each stamp tool selection places a single stamp.
        SetEditorTool(EditorTool.Select, True)
    End Sub

    Private Sub AddStampInternal(stamp As StampObject)
        ' The FindObject guard makes adding idempotent, so adding a stamp that is already present
        ' only refreshes the page, title and comments.
        If editorManager.FindObject(stamp.Id) Is Nothing Then
            editorManager.AddObject(stamp)
        End If
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(stamp.PageIndex)
        End If
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub RemoveStampInternal(stamp As StampObject)
        ' Clears the page-view selection first so it no longer points at the object being removed.
        If PdfPageView.SelectedStampId = stamp.Id Then
            PdfPageView.ClearStampSelectionGlobal()
        End If
        editorManager.RemoveObject(stamp.Id)
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(stamp.PageIndex)
        End If
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' Clears every other selection, both the form's fields and the page-view globals, so the stamp
    ''' is the only selection this form tracks.
    ''' </summary>
    Private Sub OnStampSelected(stamp As StampObject)
        selectedInk = Nothing
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        selectedImage = Nothing
        PdfPageView.ClearStickySelectionGlobal()
        PdfPageView.ClearMarkupSelectionGlobal()
        PdfPageView.ClearDimensionSelectionGlobal()
        PdfPageView.ClearMeasureSelectionGlobal()
        If continuousViewer IsNot Nothing Then
            continuousViewer.ClearSelection()
        End If
        ' Makes the stamp's page the current page. When the comments panel is visible, it also
        ' scrolls the panel to the stamp's entry.
        currentPageIndex = stamp.PageIndex
        If commentsPanel IsNot Nothing AndAlso commentsPanel.Visible Then
            commentsPanel.ShowItem(stamp.Id.ToString("N"))
        End If
        ' BeginInvoke queues UpdatePropertiesPanel so it runs after the page view's selection
        ' callback has returned.
        BeginInvoke(New Action(AddressOf UpdatePropertiesPanel))
    End Sub

    Private Sub OpenStampComment(stamp As StampObject)
        If stamp Is Nothing OrElse commentsPanel Is Nothing Then
            Return
        End If
        ' The panel is shown if hidden and refreshed before editing, so the entry exists when
        ' BeginEditText looks it up by id.
        If Not commentsPanel.Visible Then ApplyCommentsVisible(True, True)
        RefreshCommentsPanel()
        commentsPanel.BeginEditText(stamp.Id.ToString("N"))
    End Sub

    Private Sub OnStampChanged(stamp As StampObject, before As StampState)
        ' The page view has already changed the stamp and passes the earlier state. Capturing
        ' "after" here lets undo and redo switch between the two snapshots.
        Dim after As StampState = StampState.Capture(stamp)
        ' If the document cannot be edited, the stamp is rolled back to "before" and nothing is
        ' pushed.
        If Not EnsureCanEdit("Changing stamps") Then
            ApplyStampState(stamp, before)
            Return
        End If
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Change stamp"),
                Sub() ApplyStampState(stamp, after),
                Sub() ApplyStampState(stamp, before)))
        End If
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(stamp.PageIndex)
        End If
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' Undo, redo and the read-only rollback all use this, so it only restores, repaints and
    ''' schedules a comments refresh.
    ''' </summary>
    Private Sub ApplyStampState(stamp As StampObject, state As StampState)
        state.ApplyTo(stamp)
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(stamp.PageIndex)
        End If
        ScheduleCommentsRefresh()
    End Sub

    Private Sub EditStamp(stamp As StampObject)
        If stamp Is Nothing OrElse Not EnsureCanEdit("Changing stamps") Then
            Return
        End If

        ' "before" is captured before the dialog edits the stamp in place. Cancelling returns
        ' untouched, and OK goes through OnStampChanged so the edit is undoable like a drag.
        Dim before As StampState = StampState.Capture(stamp)
        Using editForm As New StampEditForm(stamp, Font)
            If editForm.ShowDialog(Me) <> DialogResult.OK Then Return
            editForm.ApplyTo(stamp)
        End Using
        OnStampChanged(stamp, before)
    End Sub

    Private Sub DeleteStamp(stamp As StampObject)
        If stamp Is Nothing OrElse Not EnsureCanEdit("Deleting stamps") Then
            Return
        End If

        ' Removal happens immediately. The command's redo repeats it, and undo re-adds the same
        ' StampObject with its id and properties.
        RemoveStampInternal(stamp)
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Delete stamp"),
                Sub()
                    RemoveStampInternal(stamp)
                End Sub,
                Sub()
                    AddStampInternal(stamp)
                End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Deletes the currently selected stamp. Returns True if one was selected,
    ''' even if the document turned out to be read-only.
    ''' </summary>
    Private Function TryDeleteSelectedStamp() As Boolean
        Dim stamp = GetSelectedStamp()
        If stamp Is Nothing Then
            Return False
        End If
        DeleteStamp(stamp)
        Return True
    End Function

    Private Function CreateExportStamps() As List(Of PdfExportStamp)
        Dim stamps As New List(Of PdfExportStamp)
        ' Returns an empty list, not Nothing, when no document is loaded.
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return stamps
        End If

        ' Stamps are collected page by page from the editor document. Null text exports as an
        ' empty string, and the subtitle comes from VisibleSubtitle rather than Subtitle.
        For Each page In editorManager.Document.Pages
            For Each stamp In page.Objects.OfType(Of StampObject)()
                stamps.Add(New PdfExportStamp() With {
                    .PageIndex = stamp.PageIndex,
                    .ObjectId = stamp.Id,
                    .X = stamp.X,
                    .Y = stamp.Y,
                    .Width = stamp.Width,
                    .Height = stamp.Height,
                    .StampText = If(stamp.StampText, ""),
                    .Subtitle = stamp.VisibleSubtitle,
                    .StampColor = stamp.StampColor,
                    .Rotation = stamp.Rotation
                })
            Next
        Next

        Return stamps
    End Function

    ''' <summary>
    ''' Besides returning the stamps, this stores a DocumentComment for each one in
    ''' documentComments.
    ''' </summary>
    Private Function CreateImportedStamps(annotationComments As Dictionary(Of String, PdfAnnotationComment)) As List(Of StampObject)
        Dim stamps As New List(Of StampObject)
        If annotationComments Is Nothing Then
            Return stamps
        End If

        ' The Pdfium renderer with an open document is needed to map PDF rectangles; without it
        ' nothing is imported.
        Dim pdfium = TryCast(pdfRenderer, PdfiumRenderer)
        If pdfium Is Nothing OrElse Not pdfium.IsOpen Then
            Return stamps
        End If

        For Each annotation In annotationComments.Values
            ' Only non-internal annotations with subtype Stamp and non-empty stamp metadata JSON
            ' are imported; any other stamp annotation is skipped.
            If annotation.IsInternal OrElse annotation.Subtype <> "Stamp" OrElse String.IsNullOrEmpty(annotation.QuataviaStampJson) Then
                Continue For
            End If
            ' Annotations whose page index is outside the page count are ignored.
            If annotation.PageIndex < 0 OrElse annotation.PageIndex >= pdfium.PageCount Then
                Continue For
            End If

            Dim metadata As StampMetadata = Nothing
            ' Malformed JSON, or JSON that deserializes to null, skips the annotation instead of
            ' failing the whole import.
            Try
                metadata = System.Text.Json.JsonSerializer.Deserialize(Of StampMetadata)(annotation.QuataviaStampJson)
            Catch
                metadata = Nothing
            End Try
            If metadata Is Nothing Then
                Continue For
            End If

            Dim rect As RectangleF
            Try
                ' Converts the PDF rectangle into the page's visual coordinates; if the conversion
                ' throws, this annotation is skipped.
                rect = pdfium.PageRectToVisual(annotation.PageIndex, annotation.PdfRect.Left, annotation.PdfRect.Top, annotation.PdfRect.Right, annotation.PdfRect.Bottom)
            Catch
                Continue For
            End Try

            ' Metadata sizes above 1 win. Otherwise the annotation rectangle's size is used, with
            ' floors of 20 wide and 10 high.
            Dim width As Single = If(metadata.Width > 1, metadata.Width, Math.Max(20.0F, rect.Width))
            Dim height As Single = If(metadata.Height > 1, metadata.Height, Math.Max(10.0F, rect.Height))
            ' Centres the stamp on the annotation rectangle. A rectangle at X 100 with width 50
            ' and a metadata width of 146 gives X = 100 + 25 − 73 = 52.
            Dim stamp As New StampObject() With {
                .PageIndex = annotation.PageIndex,
                .X = rect.X + (rect.Width / 2) - (width / 2),
                .Y = rect.Y + (rect.Height / 2) - (height / 2),
                .Width = width,
                .Height = height,
                .StampText = If(metadata.StampText, ""),
                .Subtitle = If(metadata.Subtitle, ""),
                .ShowSubtitle = metadata.ShowSubtitle,
                .Rotation = metadata.Rotation,
                .StampColor = Color.FromArgb(metadata.StampColor)
            }

            ' The annotation's contents become the comment text. A missing creation date,
            ' DateTime.MinValue, becomes the current time.
            Dim comment As New DocumentComment() With {
                .ObjectId = stamp.Id,
                .Author = annotation.Author,
                .Created = If(annotation.Created = DateTime.MinValue, DateTime.Now, annotation.Created),
                .Modified = DateTime.Now,
                .CommentText = annotation.Contents
            }
            comment.Replies.AddRange(annotation.Replies)
            documentComments(stamp.Id) = comment
            ' The source annotation's key and its related keys go into _pendingMarkupRemovalKeys.
            ' The sticky import below does not do this.
            _pendingMarkupRemovalKeys.Add(annotation.Key)
            _pendingMarkupRemovalKeys.AddRange(annotation.RelatedKeys)
            stamps.Add(stamp)
        Next

        Return stamps
    End Function

    Private Sub CreateStickyToolButton()
        ' Uses the same pattern as CreateStampToolButton: repeated calls leave the existing
        ' button, and the new one copies the rectangle tool's size and tab index.
        If btnToolSticky IsNot Nothing Then
            Exit Sub
        End If
        btnToolSticky = New Button With {
                .Name = "btnToolSticky",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("sticky"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
        AddHandler btnToolSticky.Click, AddressOf btnToolSticky_Click
        pnlToolbox.Controls.Add(btnToolSticky)
    End Sub

    ''' <summary>
    ''' Wires up the sticky note feature once during startup: the renderer hooks.
    ''' </summary>
    Private Sub SetupStickyNotes()
        PdfPageView.StickySelected = AddressOf OnStickySelected
        PdfPageView.StickyOpenRequested = AddressOf OpenStickyComment
        PdfPageView.StickyMoved = AddressOf OnStickyMoved
        PdfPageView.StickyDeleteRequested = AddressOf DeleteSticky
        ' The page view asks for tooltip lines through this function rather than building them
        ' itself.
        PdfPageView.StickyTooltipProvider = Function(sticky) GetStickyTooltip(sticky)
    End Sub

    ''' <summary>
    ''' Builds the tooltip for a sticky note: the author and creation date on the
    ''' first line, then the note text and the number of replies.
    ''' </summary>
    Private Function GetStickyTooltip(sticky As StickyNoteObject) As String()
        Dim comment As DocumentComment = Nothing
        documentComments.TryGetValue(sticky.Id, comment)

        ' The comment's author is used when present, otherwise the current comment author. The
        ' date is appended after four spaces only when a comment exists.
        Dim header As String = If(comment IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(comment.Author), comment.Author, GetCommentAuthor())
        If comment IsNot Nothing Then
            header &= "    " & CommentsPanel.FormatDate(comment.Created)
        End If

        Dim body As String = If(sticky.Text, "")
        ' The reply count follows a blank line, or stands alone when the note has no text. One
        ' reply gives "1 reply", and three give "3 replies".
        If comment IsNot Nothing AndAlso comment.Replies.Count > 0 Then
            body &= (If(body = "", "", Environment.NewLine & Environment.NewLine)) &
                    (If(comment.Replies.Count = 1, Localization.Tr("1 reply"), comment.Replies.Count.ToString() & Localization.Tr(" replies")))
        End If

        ' Returned as two strings, header then body.
        Return New String() {header, body}
    End Function

    Private Function GetSelectedSticky() As StickyNoteObject
        ' Guid.Empty means no note is selected. TryCast yields Nothing for an object of another
        ' type.
        Dim id As Guid = PdfPageView.SelectedStickyId
        If id = Guid.Empty OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return Nothing
        End If
        Return TryCast(editorManager.FindObject(id), StickyNoteObject)
    End Function

    Private Sub PlaceStickyNote(pageIndex As Integer, pagePoint As Point)
        If continuousViewer Is Nothing OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return
        End If

        ' The note's top-left is the click point in page units, clamped only at 0. Unlike stamps,
        ' it is not centred or clamped to the page's far edges.
        Dim zoom As Single = Math.Max(0.1F, continuousViewer.ZoomFactor)
        Dim sticky As New StickyNoteObject() With {
            .PageIndex = pageIndex,
            .X = Math.Max(0, pagePoint.X / zoom),
            .Y = Math.Max(0, pagePoint.Y / zoom)
        }

        AddStickyInternal(sticky)
        GetOrCreateComment(sticky.Id)

        ' As with stamps, the note is already added. Redo relies on AddStickyInternal's FindObject
        ' guard, and undo removes it.
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Add sticky note"),
                Sub()
                    AddStickyInternal(sticky)
                End Sub,
                Sub()
                    RemoveStickyInternal(sticky)
                End Sub))
        End If

        SetEditorTool(EditorTool.Select, True)
        ' After switching back to the select tool, the comment editor opens for the new note so
        ' text can be typed straight away.
        OpenStickyComment(sticky)
    End Sub

    Private Sub AddStickyInternal(sticky As StickyNoteObject)
        ' The FindObject guard makes repeated adds only refresh the page, title and comments.
        If editorManager.FindObject(sticky.Id) Is Nothing Then
            editorManager.AddObject(sticky)
        End If
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(sticky.PageIndex)
        End If
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub RemoveStickyInternal(sticky As StickyNoteObject)
        ' Clears the page-view selection first so it no longer points at the removed note.
        If PdfPageView.SelectedStickyId = sticky.Id Then
            PdfPageView.ClearStickySelectionGlobal()
        End If
        editorManager.RemoveObject(sticky.Id)
        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(sticky.PageIndex)
        End If
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub OnStickySelected(sticky As StickyNoteObject)
        ' Selecting a sticky note deselects everything else.
        selectedInk = Nothing
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        selectedImage = Nothing
        PdfPageView.ClearMarkupSelectionGlobal()
        PdfPageView.ClearStampSelectionGlobal()
        PdfPageView.ClearDimensionSelectionGlobal()
        PdfPageView.ClearMeasureSelectionGlobal()
        If continuousViewer IsNot Nothing Then
            continuousViewer.ClearSelection()
        End If
        ' Makes the note's page current and, when the comments panel is visible, scrolls the panel
        ' to its entry.
        currentPageIndex = sticky.PageIndex
        If commentsPanel IsNot Nothing AndAlso commentsPanel.Visible Then
            commentsPanel.ShowItem(sticky.Id.ToString("N"))
        End If
    End Sub

    Private Sub OpenStickyComment(sticky As StickyNoteObject)
        If sticky Is Nothing OrElse commentsPanel Is Nothing Then
            Return
        End If
        If Not commentsPanel.Visible Then ApplyCommentsVisible(True, True)
        RefreshCommentsPanel()
        ' The list is fresh; a refresh still pending would drop the editor opened below.
        commentsRefreshTimer.Stop()
        commentsPanel.BeginEditText(sticky.Id.ToString("N"))
    End Sub

    Private Sub OnStickyMoved(sticky As StickyNoteObject, oldPosition As PointF, newPosition As PointF)
        ' The page view has already moved the note. If editing is not allowed, the note is put
        ' back at oldPosition and repainted.
        If Not EnsureCanEdit("Moving sticky notes") Then
            sticky.X = oldPosition.X
            sticky.Y = oldPosition.Y
            If continuousViewer IsNot Nothing Then
                continuousViewer.RefreshEditorObjects(sticky.PageIndex)
            End If
            Return
        End If

        ' Both actions set absolute coordinates, so running redo or undo more than once leaves the
        ' same result.
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Move sticky note"),
                Sub()
                    sticky.X = newPosition.X
                    sticky.Y = newPosition.Y
                    If continuousViewer IsNot Nothing Then
                        continuousViewer.RefreshEditorObjects(sticky.PageIndex)
                    End If
                    UpdateFormTitle()
                    ScheduleCommentsRefresh()
                End Sub,
                Sub()
                    sticky.X = oldPosition.X
                    sticky.Y = oldPosition.Y
                    If continuousViewer IsNot Nothing Then
                        continuousViewer.RefreshEditorObjects(sticky.PageIndex)
                    End If
                    UpdateFormTitle()
                    ScheduleCommentsRefresh()
                End Sub))
        End If

        ' Title and comments are refreshed for the move itself, even when there is no undo
        ' manager.
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub DeleteSticky(sticky As StickyNoteObject)
        If sticky Is Nothing OrElse Not EnsureCanEdit("Deleting sticky notes") Then
            Return
        End If

        ' Removal is immediate. Redo repeats it, and undo re-adds the same StickyNoteObject.
        RemoveStickyInternal(sticky)
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Delete sticky note"),
                Sub()
                    RemoveStickyInternal(sticky)
                End Sub,
                Sub()
                    AddStickyInternal(sticky)
                End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Deletes the currently selected sticky note. Returns True if one was selected,
    ''' even if the document turned out to be read-only.
    ''' </summary>
    Private Function TryDeleteSelectedSticky() As Boolean
        Dim sticky = GetSelectedSticky()
        If sticky Is Nothing Then
            Return False
        End If
        DeleteSticky(sticky)
        Return True
    End Function

    Private Function CreateExportStickies() As List(Of PdfExportSticky)
        Dim stickies As New List(Of PdfExportSticky)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return stickies
        End If

        For Each page In editorManager.Document.Pages
            For Each sticky In page.Objects.OfType(Of StickyNoteObject)()
                ' A null icon name exports as Comment, the same default the import applies to a
                ' blank icon name.
                stickies.Add(New PdfExportSticky() With {
                    .PageIndex = sticky.PageIndex,
                    .ObjectId = sticky.Id,
                    .X = sticky.X,
                    .Y = sticky.Y,
                    .Text = If(sticky.Text, ""),
                    .NoteColor = sticky.NoteColor,
                    .IconName = If(sticky.IconName, "Comment")
                })
            Next
        Next

        Return stickies
    End Function

    Private Function CreateImportedStickies(annotationComments As Dictionary(Of String, PdfAnnotationComment)) As List(Of StickyNoteObject)
        Dim stickies As New List(Of StickyNoteObject)
        If annotationComments Is Nothing Then
            Return stickies
        End If

        Dim pdfium = TryCast(pdfRenderer, PdfiumRenderer)
        If pdfium Is Nothing OrElse Not pdfium.IsOpen Then
            Return stickies
        End If

        For Each annotation In annotationComments.Values
            ' Skip internal annotations; only text annotations become sticky notes.
            If annotation.IsInternal OrElse annotation.Subtype <> "Text" Then
                Continue For
            End If
            If annotation.PageIndex < 0 OrElse annotation.PageIndex >= pdfium.PageCount Then
                Continue For
            End If

            Dim rect As RectangleF
            Try
                ' Converts the PDF rectangle to visual coordinates; if the conversion throws, the
                ' annotation is skipped.
                rect = pdfium.PageRectToVisual(annotation.PageIndex, annotation.PdfRect.Left, annotation.PdfRect.Top, annotation.PdfRect.Right, annotation.PdfRect.Bottom)
            Catch
                Continue For
            End Try

            ' Unlike stamps, the note is anchored at the rectangle's top-left, clamped to 0. Its
            ' text stays on the note, so the comment text below is left empty.
            Dim sticky As New StickyNoteObject() With {
                .PageIndex = annotation.PageIndex,
                .X = Math.Max(0, rect.X),
                .Y = Math.Max(0, rect.Y),
                .Text = annotation.Contents,
                .IconName = If(String.IsNullOrWhiteSpace(annotation.IconName), "Comment", annotation.IconName)
            }
            ' An empty colour keeps the StickyNoteObject's own default.
            If Not annotation.NoteColor.IsEmpty Then
                sticky.NoteColor = annotation.NoteColor
            End If

            Dim comment As New DocumentComment() With {
                .ObjectId = sticky.Id,
                .Author = annotation.Author,
                .Created = If(annotation.Created = DateTime.MinValue, DateTime.Now, annotation.Created),
                .Modified = DateTime.Now,
                .CommentText = ""
            }
            comment.Replies.AddRange(annotation.Replies)
            ' Replies are copied into a new comment keyed by the note's id, replacing any entry
            ' already stored under that id.
            documentComments(sticky.Id) = comment
            stickies.Add(sticky)
        Next

        Return stickies
    End Function

End Class
