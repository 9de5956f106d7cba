' Connects the form's licence checks to its editing actions, and manages text markups (highlight,
' underline, strike-out, squiggly) and the default styles for shapes. Edit actions first call
' EnsureCanEdit, which may show a licence dialog and then passes the decision to the document
' security check. The page view reports markup gestures through the delegates wired in
' SetupTextMarkup. Creating, deleting and recoloring a markup goes through AddMarkupInternal or
' RemoveMarkupInternal and pushes a DelegateEditorCommand, whose undo and redo replay those
' internal calls. Imported markup annotations become editor objects, and their keys wait in
' _pendingMarkupRemovalKeys until MarkImportedMarkupsForRemoval hands them to an importer and
' clears the list.
Option Strict On
Option Explicit On

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Implements System.Windows.Forms.IMessageFilter

    ''' <summary>
    ''' The annotation subtypes that import accepts. Contains on a string array compares exactly, so
    ''' a subtype with different casing is skipped.
    ''' </summary>
    Private Shared ReadOnly MarkupSubtypes As String() = {"Highlight", "Underline", "StrikeOut", "Squiggly"}

    ' Stores the chosen language and offers to restart so it takes effect.
    Private Sub ChangeLanguage(ByVal languageCode As String)
        ' Nothing is saved and no prompt appears when the chosen code is already the current
        ' language.
        If languageCode <> Localization.CurrentLanguage Then
            Localization.SaveLanguage(languageCode)
            ' The prompt is written in the target language: "nl" gets the Dutch text and any other
            ' code gets the English text.
            Dim message As String = If(languageCode = "nl",
                "De taal wordt Nederlands na een herstart van Mesurio PDF." & Environment.NewLine & Environment.NewLine & "Nu opnieuw starten?",
                "The language will be English after Mesurio PDF restarts." & Environment.NewLine & Environment.NewLine & "Restart now?")
            If MessageBox.Show(Me, message, "Language / Taal", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' If the user answers No, the saved language still takes effect at the next
                ' launch.
                Application.Restart()
            End If
        End If
    End Sub

    ' Returns True when the licence (and the document security) allows the given edit action.
    Private Function EnsureCanEdit(ByVal actionName As String) As Boolean
        If Not LicenseManager.CanEdit Then
            ShowLicenseDialog(Localization.Tr(actionName) & Localization.Tr(" is not available in view-only mode."))
            ' The licence dialog can change the licence state, so CanEdit is checked again after
            ' it closes. False is returned only when editing is still blocked.
            If Not LicenseManager.CanEdit Then
                Return False
            End If
        End If
        ' A licence that permits editing is not enough. The document's security settings decide
        ' last, using the same action name.
        Return EnsureSecurityAllows(actionName)
    End Function

    ''' <summary>
    ''' Store builds get a message-box flow instead of LicenseForm. Otherwise the form is shown
    ''' modally, and the title is refreshed afterwards because the licence state may have changed
    ''' while it was open.
    ''' </summary>
    Private Sub ShowLicenseDialog(Optional ByVal reason As String = "")
        If StoreLicense.IsStoreVersion Then
            ShowStoreLicenseDialog(reason)
            Return
        End If
        Using dlg As New LicenseForm(reason, Me.Font)
            dlg.ShowDialog(Me)
        End Using
        UpdateFormTitle()
    End Sub

    Private Sub ShowStoreLicenseDialog(ByVal reason As String)
        Dim message As String
        ' The base text follows the licence state: a trial shows the days left, a licensed state
        ' thanks the buyer, and any other state explains view-only mode.
        Select Case LicenseManager.State
            Case LicenseManager.LicenseState.Trial
                message = Localization.Pick("Free trial: ", "Gratis proefperiode: ") & LicenseManager.TrialDaysLeft.ToString() & Localization.Pick(" day(s) left.", " dag(en) over.")
            Case LicenseManager.LicenseState.Licensed
                message = Localization.Pick("Mesurio PDF has been purchased through the Microsoft Store. Thank you!", "Mesurio PDF is gekocht via de Microsoft Store. Bedankt!")
            Case Else
                message = Localization.Pick("The free trial has ended. Mesurio PDF now opens PDF files in view-only mode.", "De gratis proefperiode is voorbij. Mesurio PDF opent PDF-bestanden nu alleen om te bekijken.")
        End Select

        ' A caller's reason, such as "Marking text is not available in view-only mode.", goes
        ' above the state text, separated by a blank line.
        If Not String.IsNullOrWhiteSpace(reason) Then
            message = reason & Environment.NewLine & Environment.NewLine & message
        End If

        ' Licensed users only see an OK box, and no purchase is offered.
        If LicenseManager.State = LicenseManager.LicenseState.Licensed Then
            MessageBox.Show(Me, message, Localization.Pick("Mesurio PDF License", "Mesurio PDF-licentie"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Unlicensed states add a purchase question, and answering Yes starts the store purchase
        ' through BuyInStore.
        If MessageBox.Show(Me, message & Environment.NewLine & Environment.NewLine & Localization.Pick("Buy Mesurio PDF in the Microsoft Store now?", "Mesurio PDF nu kopen in de Microsoft Store?"),
                           Localization.Pick("Mesurio PDF License", "Mesurio PDF-licentie"), MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            BuyInStore()
        End If
    End Sub

    ''' <summary>
    ''' Store builds buy through the store. Other builds open the purchase URL with the shell. They
    ''' fall back to the licence dialog when the URL constant is blank or the launch throws.
    ''' </summary>
    Private Sub OpenBuyLicensePage()
        Const buyLicenseUrl As String = ""
        If StoreLicense.IsStoreVersion Then
            BuyInStore()
            Return
        End If
        If String.IsNullOrWhiteSpace(buyLicenseUrl) Then
            ShowLicenseDialog("")
            Return
        End If
        Try
            ' UseShellExecute must be True for Process.Start to open a URL in the default browser
            ' on .NET Core and later, where it defaults to False.
            Process.Start(New ProcessStartInfo(buyLicenseUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            ShowLicenseDialog("")
        End Try
    End Sub

    ' Adds the highlight / underline / strike-out tool buttons to the toolbox (once).
    Private Sub CreateMarkupToolButton()
        ' btnToolHighlightText acts as the guard for all three buttons, so repeated calls add no
        ' duplicates. The other two buttons are only ever created together with it.
        If btnToolHighlightText Is Nothing Then
            ' Each button copies the rectangle tool button's size and tab index. No Location is
            ' set here, so placement depends on how pnlToolbox arranges its controls.
            btnToolHighlightText = New Button() With {
                .Name = "btnToolHighlightText",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("highlighttext"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex}
            AddHandler btnToolHighlightText.Click, AddressOf SelectHighlightTextTool
            pnlToolbox.Controls.Add(btnToolHighlightText)

            btnToolUnderlineText = New Button() With {
                .Name = "btnToolUnderlineText",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("underlinetext"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex}
            AddHandler btnToolUnderlineText.Click, AddressOf SelectUnderlineTextTool
            pnlToolbox.Controls.Add(btnToolUnderlineText)

            btnToolStrikeText = New Button() With {
                .Name = "btnToolStrikeText",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("striketext"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex}
            AddHandler btnToolStrikeText.Click, AddressOf SelectStrikeTextTool
            pnlToolbox.Controls.Add(btnToolStrikeText)
        End If
    End Sub

    ''' <summary>
    ''' Until this runs, the page view has no handlers for the create, select, open-comment, delete
    ''' and color-change markup gestures.
    ''' </summary>
    Private Sub SetupTextMarkup()
        PdfPageView.MarkupRequested = AddressOf CreateTextMarkup
        PdfPageView.MarkupSelected = AddressOf OnMarkupSelected
        PdfPageView.MarkupOpenRequested = AddressOf OpenMarkupComment
        PdfPageView.MarkupDeleteRequested = AddressOf DeleteMarkup
        PdfPageView.MarkupColorChanged = AddressOf OnMarkupColorChanged
    End Sub

    Private Sub SetMarkupTool(ByVal kind As String)
        ' The markup kind is set only if the tool really switched to text selection and editing is
        ' allowed. Otherwise MarkupOnSelectKind keeps its previous value.
        SetEditorTool(EditorTool.SelectText, True)
        If currentEditorTool = EditorTool.SelectText AndAlso EnsureCanEdit("Marking text") Then
            PdfPageView.MarkupOnSelectKind = kind
            UpdateToolButtons()
            UpdatePropertiesPanel()
        End If
    End Sub

    ' Color used for new markups of the given kind (stored per kind, otherwise the default).
    Private Function GetMarkupToolColor(ByVal kind As String) As Color
        Dim argb As Integer
        ' Colors are stored as the decimal ARGB integer under "MarkupColor.<kind>" by
        ' HandleMarkupColorClick. For example, opaque red is stored as "-65536" and read back
        ' through Color.FromArgb(-65536). A missing or unparsable value falls back to the kind's
        ' default color.
        If Integer.TryParse(AppSettings.GetString("MarkupColor." & kind, ""), argb) Then
            Return Color.FromArgb(argb)
        End If
        Return TextMarkupObject.DefaultColor(kind)
    End Function

    ''' <summary>
    ''' Fills the color row of the properties panel for the selected markup or, if none is selected,
    ''' for the markup tool that is currently set. Returns False without touching the panel when
    ''' neither applies.
    ''' </summary>
    Private Function ShowMarkupProperties() As Boolean
        Dim markup As TextMarkupObject = GetSelectedMarkup()
        Dim title As String
        Dim markupColor As Color
        If markup IsNot Nothing Then
            ' A selected markup is titled with its display name, and the tool is titled with its
            ' action name.
            title = TextMarkupObject.DisplayName(markup.Kind)
            markupColor = markup.MarkupColor
        ElseIf currentEditorTool = EditorTool.SelectText AndAlso PdfPageView.MarkupOnSelectKind <> "" Then
            title = TextMarkupObject.ActionName(PdfPageView.MarkupOnSelectKind)
            markupColor = GetMarkupToolColor(PdfPageView.MarkupOnSelectKind)
        Else
            Return False
        End If

        lblPropertiesTitle.Text = title
        btnLineColor.BackColor = markupColor
        lblLineColor.Visible = True
        btnLineColor.Visible = True
        LayoutLineProperties()
        Return True
    End Function

    ' Shows the palette menu below the color button for the selected markup or the active markup tool.
    Private Function HandleMarkupColorClick() As Boolean
        Dim markup As TextMarkupObject = GetSelectedMarkup()
        Dim kind As String = ""
        If markup Is Nothing Then
            ' With no markup selected, the palette edits the active tool's default color. With no
            ' tool kind set either, no menu is shown.
            If currentEditorTool <> EditorTool.SelectText OrElse PdfPageView.MarkupOnSelectKind = "" Then
                Return False
            End If
            kind = PdfPageView.MarkupOnSelectKind
        End If

        Dim currentColor As Color = If(markup IsNot Nothing, markup.MarkupColor, GetMarkupToolColor(kind))
        ' The target was fixed above. A selected markup is recolored in place, and
        ' OnMarkupColorChanged records undo or reverts the change if editing is blocked. For a
        ' tool, the color is only saved as the new default and shown on the button, with no undo
        ' entry.
        Dim applyColor As Action(Of Color) =
            Sub(newColor As Color)
                If markup IsNot Nothing Then
                    Dim oldColor As Color = markup.MarkupColor
                    markup.MarkupColor = newColor
                    continuousViewer?.RefreshEditorObjects(markup.PageIndex)
                    OnMarkupColorChanged(markup, oldColor, newColor)
                Else
                    AppSettings.SetString("MarkupColor." & kind, newColor.ToArgb().ToString())
                    btnLineColor.BackColor = newColor
                End If
            End Sub
        Dim menu As New ContextMenuStrip()
        ' The swatch bitmaps are collected so they can all be disposed when the menu is disposed.
        Dim swatches As New List(Of Bitmap)()

        For Each entry In TextMarkupObject.Palette
            Dim paletteColor As Color = entry.Item2
            Dim swatch As New Bitmap(16, 16)
            swatches.Add(swatch)
            Dim item As ToolStripMenuItem
            Using g As Graphics = Graphics.FromImage(swatch)
                Using br As New SolidBrush(paletteColor)
                    ' The fill covers pixels 1 to 14. DrawRectangle with width 13 outlines pixels
                    ' 1 to 14, so the gray border sits on the edge of the fill inside the 16x16
                    ' bitmap.
                    g.FillRectangle(br, 1, 1, 14, 14)
                End Using
                g.DrawRectangle(Pens.Gray, 1, 1, 13, 13)
            End Using
            ' Comparing ToArgb values makes a named color such as Color.Red match an equal unnamed
            ' color, which Color equality would not do.
            item = New ToolStripMenuItem(entry.Item1, swatch) With {.Checked = currentColor.ToArgb() = paletteColor.ToArgb()}
            ' paletteColor is declared inside the loop, so each click handler captures its own
            ' color.
            AddHandler item.Click, Sub(s, ev) applyColor(paletteColor)
            menu.Items.Add(item)
        Next

        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(Localization.Tr("More Colors..."), Nothing,
            Sub(s, ev)
                Using dlg As New ColorDialog() With {.Color = currentColor, .FullOpen = True}
                    If dlg.ShowDialog(Me) = DialogResult.OK Then
                        applyColor(dlg.Color)
                    End If
                End Using
            End Sub)
        ' Disposal is posted with BeginInvoke instead of running inside Closed, so the menu
        ' finishes closing first. The Disposed handler then frees the swatch bitmaps.
        AddHandler menu.Closed, Sub(s, ev) BeginInvoke(New Action(AddressOf menu.Dispose))
        AddHandler menu.Disposed, Sub(s, ev) swatches.ForEach(Sub(b) b.Dispose())
        ' The menu opens at the bottom-left corner of the color button.
        menu.Show(btnLineColor, New Point(0, btnLineColor.Height))
        Return True
    End Function

    Private Function GetSelectedMarkup() As TextMarkupObject
        Dim id As Guid = PdfPageView.SelectedMarkupId
        ' Guid.Empty means no markup is selected. If the selected id belongs to a different object
        ' type, TryCast also yields Nothing.
        If id = Guid.Empty OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return Nothing
        End If
        Return TryCast(editorManager.FindObject(id), TextMarkupObject)
    End Function

    ' Creates a text markup (highlight / underline / strike-out) over the selected text.
    Private Sub CreateTextMarkup(ByVal pageIndex As Integer, ByVal rects As List(Of RectangleF), ByVal markedText As String, ByVal kind As String)
        Dim markup As TextMarkupObject
        ' Every guard must pass: an open editor document, at least one rectangle, and permission
        ' to edit. Otherwise the gesture is silently dropped.
        If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing AndAlso rects IsNot Nothing AndAlso rects.Count <> 0 AndAlso EnsureCanEdit("Marking text") Then
            markup = New TextMarkupObject() With {
                .PageIndex = pageIndex,
                .Kind = kind,
                .MarkupColor = GetMarkupToolColor(kind),
                .MarkedText = If(markedText, "")}
            markup.Rects.AddRange(rects)
            markup.UpdateBounds()
            AddMarkupInternal(markup)
            GetOrCreateComment(markup.Id)
            If undoRedoManager IsNot Nothing Then
                ' Undo and redo reuse this same markup instance, so its Id, and the comment keyed
                ' by that Id, stay the same through any number of undo cycles.
                undoRedoManager.Push(New DelegateEditorCommand(
                    Localization.Pick("Add " & TextMarkupObject.DisplayName(kind).ToLowerInvariant(), TextMarkupObject.DisplayName(kind) & " toevoegen"),
                    Sub() AddMarkupInternal(markup),
                    Sub() RemoveMarkupInternal(markup)))
            End If
        End If
    End Sub

    Private Sub AddMarkupInternal(ByVal markup As TextMarkupObject)
        ' This check makes repeated adds of the same instance harmless, as happens when redo or
        ' undo-of-delete replays this call.
        If editorManager.FindObject(markup.Id) Is Nothing Then
            editorManager.AddObject(markup)
        End If
        continuousViewer?.RefreshEditorObjects(markup.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub RemoveMarkupInternal(ByVal markup As TextMarkupObject)
        ' The selection is cleared first so the page view does not keep the id of an object that
        ' is no longer in the document.
        If PdfPageView.SelectedMarkupId = markup.Id Then
            PdfPageView.ClearMarkupSelectionGlobal()
        End If
        editorManager.RemoveObject(markup.Id)
        continuousViewer?.RefreshEditorObjects(markup.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub OnMarkupSelected(ByVal markup As TextMarkupObject)
        ' Selecting a markup clears every other kind of selection, both the form fields and the
        ' page view's global selections, so only one object is selected at a time.
        selectedInk = Nothing
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        selectedImage = Nothing
        PdfPageView.ClearStickySelectionGlobal()
        PdfPageView.ClearStampSelectionGlobal()
        PdfPageView.ClearDimensionSelectionGlobal()
        PdfPageView.ClearMeasureSelectionGlobal()
        continuousViewer?.ClearSelection()
        currentPageIndex = markup.PageIndex
        If commentsPanel IsNot Nothing AndAlso commentsPanel.Visible Then
            ' Comment items are keyed by the Id formatted as "N" (32 hex digits, no hyphens), the
            ' same key used by OpenMarkupComment.
            commentsPanel.ShowItem(markup.Id.ToString("N"))
        End If
        ' The panel update is posted, so it runs after the page view finishes handling the
        ' selection.
        BeginInvoke(New Action(AddressOf UpdatePropertiesPanel))
    End Sub

    Private Sub OpenMarkupComment(ByVal markup As TextMarkupObject)
        If markup IsNot Nothing AndAlso commentsPanel IsNot Nothing Then
            If Not commentsPanel.Visible Then
                ApplyCommentsVisible(True, True)
            End If
            ' The panel is refreshed before editing so that it already contains the item for a
            ' markup created a moment ago.
            RefreshCommentsPanel()
            commentsPanel.BeginEditText(markup.Id.ToString("N"))
        End If
    End Sub

    ''' <summary>
    ''' Runs after the markup already has newColor. If editing is blocked, the old color is put
    ''' back. Otherwise an undo command is recorded that switches between the two colors and
    ''' refreshes the page and panel.
    ''' </summary>
    Private Sub OnMarkupColorChanged(ByVal markup As TextMarkupObject, ByVal oldColor As Color, ByVal newColor As Color)
        If Not EnsureCanEdit("Changing colors") Then
            markup.MarkupColor = oldColor
            continuousViewer?.RefreshEditorObjects(markup.PageIndex)
            Return
        End If
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(
                Localization.Tr("Change color"),
                Sub()
                    markup.MarkupColor = newColor
                    continuousViewer?.RefreshEditorObjects(markup.PageIndex)
                    UpdatePropertiesPanel()
                End Sub,
                Sub()
                    markup.MarkupColor = oldColor
                    continuousViewer?.RefreshEditorObjects(markup.PageIndex)
                    UpdatePropertiesPanel()
                End Sub))
        End If
        UpdateFormTitle()
        UpdatePropertiesPanel()
    End Sub

    Private Sub DeleteMarkup(ByVal markup As TextMarkupObject)
        If markup IsNot Nothing AndAlso EnsureCanEdit("Deleting markings") Then
            ' The markup is removed first and then the command is pushed. Undo re-adds the same
            ' instance, which restores its comment link by Id.
            RemoveMarkupInternal(markup)
            If undoRedoManager IsNot Nothing Then
                undoRedoManager.Push(New DelegateEditorCommand(
                    Localization.Pick("Delete " & TextMarkupObject.DisplayName(markup.Kind).ToLowerInvariant(), TextMarkupObject.DisplayName(markup.Kind) & " verwijderen"),
                    Sub() RemoveMarkupInternal(markup),
                    Sub() AddMarkupInternal(markup)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True whenever a markup is selected, even if DeleteMarkup declines because editing is
    ''' not allowed.
    ''' </summary>
    Private Function TryDeleteSelectedMarkup() As Boolean
        Dim markup As TextMarkupObject = GetSelectedMarkup()
        If markup Is Nothing Then
            Return False
        End If
        DeleteMarkup(markup)
        Return True
    End Function

    ' Collects the editor's text markups so the exporter can write them as PDF annotations.
    Private Function CreateExportTextMarkups() As List(Of PdfExportTextMarkup)
        Dim result As New List(Of PdfExportTextMarkup)()
        ' Returns an empty list rather than Nothing, so callers can always iterate the result.
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return result
        End If
        For Each page As EditorPage In editorManager.Document.Pages
            ' Only TextMarkupObject instances are exported. PageIndex comes from the markup
            ' itself, and the rectangles are copied into the export object's own list.
            For Each markup As TextMarkupObject In page.Objects.OfType(Of TextMarkupObject)()
                Dim exportMarkup As New PdfExportTextMarkup() With {
                    .PageIndex = markup.PageIndex,
                    .ObjectId = markup.Id,
                    .Kind = markup.Kind,
                    .MarkupColor = markup.MarkupColor}
                exportMarkup.Rects.AddRange(markup.Rects)
                result.Add(exportMarkup)
            Next
        Next
        Return result
    End Function

    ' Turns the markup annotations read from the source file into editor markups
    ' (with their comments and replies) and remembers their keys, so the originals
    ' can be removed when the file is exported again.
    Private Function CreateImportedMarkups(ByVal annotationComments As Dictionary(Of String, PdfAnnotationComment)) As List(Of TextMarkupObject)
        Dim result As New List(Of TextMarkupObject)()
        If annotationComments Is Nothing Then
            Return result
        End If
        Dim pr = TryCast(pdfRenderer, PdfiumRenderer)
        ' Coordinate conversion needs an open Pdfium renderer. With any other renderer, or when no
        ' file is open, nothing is imported.
        If pr Is Nothing OrElse Not pr.IsOpen Then
            Return result
        End If

        For Each annot As PdfAnnotationComment In annotationComments.Values
            ' Internal annotations, unsupported subtypes and page indexes outside 0 to PageCount-1
            ' are skipped.
            If Not annot.IsInternal AndAlso MarkupSubtypes.Contains(annot.Subtype) AndAlso annot.PageIndex >= 0 AndAlso annot.PageIndex < pr.PageCount Then
                Dim markup As New TextMarkupObject() With {
                    .PageIndex = annot.PageIndex,
                    .Kind = annot.Subtype,
                    .MarkupColor = If(annot.NoteColor.IsEmpty, TextMarkupObject.DefaultColor(annot.Subtype), annot.NoteColor)}
                Dim quads As List(Of Single) = annot.QuadPoints
                Dim comment As DocumentComment

                ' QuadPoints come in groups of 8 floats (four x,y corners). Each quad becomes its
                ' bounding box; for example, 10,20, 50,20, 10,8, 50,8 gives PageRectToVisual(page,
                ' 10, 8, 50, 20). Leftover values are ignored, so with 18 floats only q=0 and q=8
                ' run.
                If quads IsNot Nothing AndAlso quads.Count >= 8 Then
                    For q As Integer = 0 To quads.Count - 8 Step 8
                        Dim xs As Single() = {quads(q), quads(q + 2), quads(q + 4), quads(q + 6)}
                        Dim ys As Single() = {quads(q + 1), quads(q + 3), quads(q + 5), quads(q + 7)}
                        Try
                            Dim visualRect As RectangleF = pr.PageRectToVisual(annot.PageIndex, xs.Min(), ys.Min(), xs.Max(), ys.Max())
                            ' Boxes of 0.1 or less in either dimension are dropped. A quad whose
                            ' conversion throws is skipped without affecting the others.
                            If visualRect.Width > 0.1F AndAlso visualRect.Height > 0.1F Then
                                markup.Rects.Add(visualRect)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' If no quad was usable, the annotation's own rectangle is used instead, provided
                ' it has positive width.
                If markup.Rects.Count = 0 Then
                    If annot.PdfRect.Width > 0.0F Then
                        Try
                            markup.Rects.Add(pr.PageRectToVisual(annot.PageIndex, annot.PdfRect.Left, annot.PdfRect.Top, annot.PdfRect.Right, annot.PdfRect.Bottom))
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' An annotation with no usable geometry is skipped entirely. It gets no comment,
                ' and its key is not queued, so it is never marked for removal.
                If markup.Rects.Count <> 0 Then
                    markup.UpdateBounds()
                    comment = New DocumentComment() With {
                        .ObjectId = markup.Id,
                        .Author = annot.Author,
                        .Created = If(annot.Created = Date.MinValue, Date.Now, annot.Created),
                        .Modified = Date.Now,
                        .CommentText = annot.Contents}
                    comment.Replies.AddRange(annot.Replies)
                    ' Assigning by index replaces any comment already stored under this Id.
                    documentComments(markup.Id) = comment
                    ' The annotation's own key and its related keys are queued. They reach an
                    ' importer only when MarkImportedMarkupsForRemoval is called.
                    _pendingMarkupRemovalKeys.Add(annot.Key)
                    _pendingMarkupRemovalKeys.AddRange(annot.RelatedKeys)
                    result.Add(markup)
                End If
            End If
        Next
        Return result
    End Function

    Private Sub MarkImportedMarkupsForRemoval(ByVal importer As PdfAnnotationImporter)
        If importer IsNot Nothing Then
            For Each key As String In _pendingMarkupRemovalKeys
                importer.ExtraAnnotationsToRemove.Add(key)
            Next
        End If
        ' The queue is cleared even when importer is Nothing, so in that case the queued keys are
        ' discarded.
        _pendingMarkupRemovalKeys.Clear()
    End Sub

    ' A circle is drawn as an ellipse with the circle style; the rectangle settings are restored afterwards.
    Private Sub OnCircleDrawn(ByVal pageIndex As Integer, ByVal corner1 As PointF, ByVal corner2 As PointF)
        ' The circle style is read with Load, separately from the ellipse defaults that
        ' ShapeSettingName selects.
        Dim style As CircleStyle = CircleStyle.Load()
        Dim savedIsEllipse As Boolean = currentShapeIsEllipse
        Dim savedColor As Color = currentRectangleColor
        Dim savedWidth As Single = currentRectangleWidth
        Dim savedFillColor As Color = currentRectangleFillColor
        Dim savedFillEnabled As Boolean = currentRectangleFillEnabled
        Dim savedFillOpacity As Integer = currentRectangleFillOpacity
        ' Try/Finally restores the user's rectangle or ellipse settings even if the draw handler
        ' throws.
        Try
            currentShapeIsEllipse = True
            currentRectangleColor = style.LineColorValue
            currentRectangleWidth = style.LineWidth
            currentRectangleFillColor = style.FillColorValue
            currentRectangleFillEnabled = style.FillEnabled
            currentRectangleFillOpacity = style.FillOpacity
            ' The rectangle completion handler reads the current* fields, so it builds an ellipse
            ' with the circle style.
            ContinuousViewer_RectangleDrawCompleted(pageIndex, corner1, corner2)
        Finally
            currentShapeIsEllipse = savedIsEllipse
            currentRectangleColor = savedColor
            currentRectangleWidth = savedWidth
            currentRectangleFillColor = savedFillColor
            currentRectangleFillEnabled = savedFillEnabled
            currentRectangleFillOpacity = savedFillOpacity
        End Try
        UpdateFormTitle()
    End Sub

    ''' <summary>
    ''' Each shape kind has its own settings key, so rectangle and ellipse defaults are stored
    ''' separately.
    ''' </summary>
    Private Function ShapeSettingName(ByVal isEllipse As Boolean) As String
        If Not isEllipse Then
            Return "RectangleDefaults"
        End If
        Return "EllipseDefaults"
    End Function

    Private Function DefaultShapeStyle() As CircleStyle
        ' Used when nothing is stored: a black outline of width 2, fill off, and a light yellow
        ' fill color with opacity 25 ready for when fill is turned on.
        Return New CircleStyle() With {
            .LineColor = Color.Black.ToArgb(),
            .LineWidth = 2.0F,
            .FillEnabled = False,
            .FillColor = Color.LightYellow.ToArgb(),
            .FillOpacity = 25}
    End Function

    Private Sub LoadShapeDefaults()
        ' Reads the defaults for the current shape kind, so currentShapeIsEllipse must be set
        ' before this is called.
        Dim style As CircleStyle = CircleStyle.LoadFrom(ShapeSettingName(currentShapeIsEllipse), DefaultShapeStyle())
        currentRectangleColor = style.LineColorValue
        currentRectangleWidth = style.LineWidth
        currentRectangleFillColor = style.FillColorValue
        currentRectangleFillEnabled = style.FillEnabled
        currentRectangleFillOpacity = style.FillOpacity
    End Sub

    Private Sub SaveShapeDefaults()
        Dim style As New CircleStyle() With {
            .LineColor = currentRectangleColor.ToArgb(),
            .LineWidth = currentRectangleWidth,
            .FillEnabled = currentRectangleFillEnabled,
            .FillColor = currentRectangleFillColor.ToArgb(),
            .FillOpacity = currentRectangleFillOpacity}
        ' Saves under the key for the current shape kind, leaving the other kind's stored defaults
        ' unchanged.
        style.SaveTo(ShapeSettingName(currentShapeIsEllipse))
    End Sub

    Private Sub ShowShapeSettings(ByVal isEllipse As Boolean)
        Dim settingName As String = ShapeSettingName(isEllipse)
        Dim style As CircleStyle = CircleStyle.LoadFrom(settingName, DefaultShapeStyle())
        Dim title As String = If(isEllipse,
            Localization.Pick("Ellipse Settings (new ellipses)", "Ellipsinstellingen (nieuwe ellipsen)"),
            Localization.Pick("Rectangle Settings (new rectangles)", "Rechthoekinstellingen (nieuwe rechthoeken)"))
        Using dlg As New CircleStyleForm(style, Me.Font, title)
            ' Cancelling leaves the stored settings as they were.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            dlg.ApplyTo(style)
        End Using
        style.SaveTo(settingName)
        ' The active tool reloads the defaults only if it draws the same kind of shape. Otherwise
        ' the new defaults are picked up by the next LoadShapeDefaults.
        If currentEditorTool = EditorTool.Rectangle AndAlso currentShapeIsEllipse = isEllipse Then
            LoadShapeDefaults()
            UpdatePropertiesPanel()
        End If
    End Sub

    ''' <summary>
    ''' Edits the circle style through Load and Save, which are separate from the rectangle and
    ''' ellipse defaults. The Nothing title is passed on to CircleStyleForm unchanged.
    ''' </summary>
    Private Sub ShowCircleSettings()
        Dim style As CircleStyle = CircleStyle.Load()
        Using dlg As New CircleStyleForm(style, Me.Font, Nothing)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            dlg.ApplyTo(style)
        End Using
        style.Save()
    End Sub
End Class
